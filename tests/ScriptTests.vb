Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports Xunit

' The stand-in game is one shared world, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ScriptTests
    Private Const IniFile As String = "scripts/MainCharSwitchGTAVStyle.ini"

    ''' <summary>A new game in a new game folder (or the last one), then the script as the host starts it.</summary>
    Private Shared Function Start(episode As GameEpisode, Optional ini As String = Nothing, Optional sameFolder As Boolean = False) As MainCharSwitchGTAVStyle
        If Not sameFolder Then
            ' Each test gets a fresh random temp folder as the working directory, so the relative
            ' ini path resolves to a file no other test has written; only a restart that passes
            ' sameFolder reads what the previous game saved.
            Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        End If
        If ini IsNot Nothing Then
            Directory.CreateDirectory("scripts")
            ' The ini is given on one line with spaces for line breaks, so "[luis] x=0" becomes
            ' "[luis]", "x=0" on separate lines; for the same reason no key or value may contain a
            ' space, and "car_model= " yields an empty car_model.
            File.WriteAllText(IniFile, ini.Replace(" ", vbLf))
        End If
        ' The game is started before the script is constructed, so the script's constructor
        ' already sees the started world and the episode's player.
        Game.Start(episode)
        Return New MainCharSwitchGTAVStyle
    End Function

    Private Shared Function PedOf(model As String) As Ped
        ' Single throws when no ped or more than one ped has the model, so every lookup also
        ' checks that each character exists exactly once.
        Return World.Objects.OfType(Of Ped).Single(Function(p) p.Model.ToString() = model)
    End Function

    Private Shared ReadOnly Property PlayerPed As Ped
        Get
            Return Game.LocalPlayer.Character
        End Get
    End Property

    Private Shared Sub AssertInGroup(ped As Ped)
        Assert.True(ped.IsMissionCharacter)
        Assert.Contains(ped, Game.LocalPlayer.Group.Members)
    End Sub

    ''' <summary>One mouse move on the hold menu, then the five ticks in which the mouse is ignored.</summary>
    Private Shared Function MoveHighlight(script As Script, dx As Single) As String
        Game.Mouse.Movement = New Drawing.PointF(dx, 0)
        ' Zero to five is six ticks: the one that reads the movement, then the five that ignore
        ' the mouse.
        For i As Integer = 0 To 5
            script.DoTick()
        Next
        Return Game.LastFrame.Single(Function(l) l.StartsWith("sprite")).Split(" "c)(1)
    End Function

    <Fact>
    Public Sub GetWantedLvl_TellsEachLevel()
        Dim script = Start(GameEpisode.GTAIV)
        ' Levels zero to six inclusive; the cast to Short makes both arguments of Assert.Equal the
        ' same type.
        For level As Integer = 0 To 6
            Game.LocalPlayer.WantedLevel = level
            Assert.Equal(CShort(level), script.getWantedLvl())
        Next
    End Sub

    <Fact>
    Public Sub Start_PlacesTheOtherTwoAsFakePedsInTheGroup_AndWritesTheDefaults()
        Dim script = Start(GameEpisode.GTAIV)
        ' In the GTAIV episode the player is Niko, so Luis and Johnny are the two characters
        ' placed in the group.
        For Each model In {"IG_LUIS", "IG_JOHNNYBIKER"}
            AssertInGroup(PedOf(model))
            Assert.StartsWith("walk to", PedOf(model).Task.Current)
        Next
        Assert.Equal("F7", script.Settings.GetValueString("hkTurnIntoLUIS", "HOTKEYS", ""))
        Assert.Equal("Menu", script.Settings.GetValueString("hkShowMenu", "HOTKEYS", ""))
    End Sub

    <Fact>
    Public Sub LoadSettings_ZeroPositionIsKept_LowHealthIs100_EmptyCarIsOnFoot_WantedCruisesFast()
        ' Luis has an all-zero position, negative health and an empty car model; Johnny has a
        ' place, a car, seat 0 and colours.
        Dim script = Start(GameEpisode.GTAIV, "[luis] x=0 y=0 z=0 health=-5 car_model= " &
                           "[johnny] x=500 y=600 z=0 wantedLevel=2 car_model=sultan tVehicleSeat=0 car_color=3 car_colors1=4")
        Dim luis = PedOf("IG_LUIS")
        ' An all-zero saved position still leaves Luis within five units of the player rather than
        ' at the origin.
        Assert.True(luis.Position.DistanceTo(PlayerPed.Position) < 5)
        Assert.Null(luis.CurrentVehicle)
        Dim johnny = PedOf("IG_JOHNNYBIKER")
        Assert.Equal(New Vector3(500, 600, 0), johnny.Position)
        ' Seat value 0 from the ini puts Johnny in the right front seat.
        Assert.Same(johnny, johnny.CurrentVehicle.GetPedOnSeat(VehicleSeat.RightFront))
        Assert.Equal(3, johnny.CurrentVehicle.Color.Index)
        Assert.Equal("cruise in sultan at 40", johnny.Task.Current)
        AssertInGroup(johnny)
        script.DoKey(Keys.F7)
        ' Taking control of Luis, whose saved health was -5, gives the player 100 health.
        Assert.Equal(100, PlayerPed.Health)
    End Sub

    <Fact>
    Public Sub HotkeySwitch_PlayerBecomesTheTarget_LeftCharacterStaysAndIsSaved_MessageLasts150Frames()
        Dim script = Start(GameEpisode.GTAIV)
        Dim luisPlace = PedOf("IG_LUIS").Position
        PlayerPed.Health = 150
        script.DoKey(Keys.F7)
        Assert.Equal("IG_LUIS", PlayerPed.Model.ToString())
        Assert.Equal(luisPlace, PlayerPed.Position)
        Assert.Equal(1.0F, Game.TimeScale)
        Assert.Null(Game.ActiveCamera)
        AssertInGroup(PedOf("IG_NIKO"))
        ' The switch itself writes the player's current health of 150 to the ini.
        Assert.Contains("health=150", File.ReadAllText(IniFile))
        ' The message is still drawn after 150 ticks and is gone on the 151st.
        For i As Integer = 1 To 150
            script.DoTick()
        Next
        Assert.Contains(Game.LastFrame, Function(l) l.StartsWith("text ""You are now Luis"))
        script.DoTick()
        Assert.DoesNotContain(Game.LastFrame, Function(l) l.StartsWith("text"))
    End Sub

    <Fact>
    Public Sub HoldMenuSwitch_FreezesDrawsTheHighlightAndSwitchesOnRelease()
        Dim script = Start(GameEpisode.TLAD)
        Game.HeldKeys.Add(Keys.Menu)
        script.DoTick()
        ' Holding the menu key for one tick sets the time scale to zero; in TLAD Johnny is
        ' highlighted first.
        Assert.Equal(0.0F, Game.TimeScale)
        Assert.Contains("sprite JohnnySel.png at 1158.1 617.1 size 179 179 rotation 0 White", Game.LastFrame)
        ' One swipe left from Johnny highlights Luis, so the slots run Niko, Luis, Johnny from
        ' left to right.
        Assert.Equal("LuisSel.png", MoveHighlight(script, -1))
        Game.HeldKeys.Remove(Keys.Menu)
        script.DoTick()
        Assert.Equal("IG_LUIS", PlayerPed.Model.ToString())
        Assert.Equal(1.0F, Game.TimeScale)
    End Sub

    <Fact>
    Public Sub MenuHighlight_MovesOneSlotASwipe_WithoutWrapping()
        Dim script = Start(GameEpisode.GTAIV)
        Game.HeldKeys.Add(Keys.Menu)
        ' Niko is the leftmost slot, so a left swipe from the GTAIV start still shows Niko.
        Assert.Equal("NikoSel.png", MoveHighlight(script, -1))
        ' A swipe over two ticks moves one slot: the tick after a move ignores the mouse.
        Game.Mouse.Movement = New Drawing.PointF(1, 0)
        script.DoTick()
        Assert.Equal("LuisSel.png", MoveHighlight(script, 1))
        Assert.Equal("JohnnySel.png", MoveHighlight(script, 1))
        ' A third right swipe leaves the highlight on Johnny instead of wrapping to Niko.
        Assert.Equal("JohnnySel.png", MoveHighlight(script, 1))
    End Sub

    <Fact>
    Public Sub Refusals_OwnCharacterInItsEpisode_AlreadyThatCharacter_DeadPlayer()
        ' In TBOGT the player is Luis, so F7 and opening and releasing the menu without a swipe
        ' both leave the same player.
        Dim script = Start(GameEpisode.TBOGT)
        Dim before = PlayerPed
        script.DoKey(Keys.F7)
        Game.HeldKeys.Add(Keys.Menu)
        script.DoTick()
        Game.HeldKeys.Remove(Keys.Menu)
        script.DoTick()
        Assert.Same(before, PlayerPed)
        script.DoKey(Keys.F6)
        before = PlayerPed
        Assert.Equal("IG_NIKO", before.Model.ToString())
        ' F6 again is refused because the player is already Niko; after health drops to zero, F8
        ' is refused too.
        script.DoKey(Keys.F6)
        before.Health = 0
        script.DoKey(Keys.F8)
        Assert.Same(before, PlayerPed)
    End Sub

    <Fact>
    Public Sub ControlBack_TheTargetsTaskGoesOnUntilAMoveKey()
        Dim script = Start(GameEpisode.GTAIV)
        ' F8 switches to Johnny, and his walking task goes on until the crouch game key is
        ' pressed, which clears it to "none".
        script.DoKey(Keys.F8)
        script.DoTick()
        Assert.StartsWith("walk to", PlayerPed.Task.Current)
        Game.PressedGameKeys.Add(GameKey.Crouch)
        script.DoTick()
        Assert.Equal("none", PlayerPed.Task.Current)
    End Sub

    <Fact>
    Public Sub Switch_CarriesClothesWeaponsStateAndCarSeatBothWays()
        Dim script = Start(GameEpisode.GTAIV)
        Dim car = World.CreateVehicle(New Model("sultan"), New Vector3(300, 300, 0))
        PlayerPed.WarpIntoVehicle(car, VehicleSeat.RightFront)
        GTA.Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", PlayerPed, 2, 3, 1)
        PlayerPed.Weapons(Weapon.Rifle_AK47).Ammo = 120
        PlayerPed.Weapons.Current = Weapon.Rifle_AK47
        PlayerPed.Armor = 40
        Game.LocalPlayer.WantedLevel = 3
        ' Niko is left in the car in the same seat, keeps component 2, and cruises at 40 because a
        ' wanted level was set, like wantedLevel=2 in the load test; the wanted level is then zero
        ' for Luis.
        script.DoKey(Keys.F7)
        Dim niko = PedOf("IG_NIKO")
        Assert.Same(niko, car.GetPedOnSeat(VehicleSeat.RightFront))
        Assert.Equal(3, niko.Drawables(2))
        Assert.Equal("cruise in sultan at 40", niko.Task.Current)
        Assert.Equal(0, Game.LocalPlayer.WantedLevel)
        ' Switching back to Niko restores his seat, component and texture, current weapon with its
        ' ammo, armor and wanted level 3.
        script.DoKey(Keys.F6)
        Assert.Equal("PLAYER", PlayerPed.Model.ToString())
        Assert.Same(PlayerPed, car.GetPedOnSeat(VehicleSeat.RightFront))
        Assert.Equal({3, 1}, {PlayerPed.Drawables(2), PlayerPed.Textures(2)})
        Assert.Equal(Weapon.Rifle_AK47, PlayerPed.Weapons.Current)
        Assert.Equal(120, PlayerPed.Weapons(Weapon.Rifle_AK47).Ammo)
        Assert.Equal(40, PlayerPed.Armor)
        Assert.Equal(3, Game.LocalPlayer.WantedLevel)
    End Sub

    <Fact>
    Public Sub Persistence_TheNextStartPlacesTheCharactersWhereTheyWereLeft()
        Dim script = Start(GameEpisode.GTAIV)
        Dim johnnyPlace = PedOf("IG_JOHNNYBIKER").Position
        PlayerPed.Position = New Vector3(300, 400, 0)
        PlayerPed.WarpIntoVehicle(World.CreateVehicle(New Model("banshee"), PlayerPed.Position), VehicleSeat.Driver)
        script.DoKey(Keys.F7)
        ' A restart in the same folder with another episode reads the ini saved by the F7 switch,
        ' placing Niko in the banshee where he was left.
        Start(GameEpisode.TBOGT, sameFolder:=True)
        Dim niko = PedOf("IG_NIKO")
        Assert.Equal(New Vector3(300, 400, 0), niko.Position)
        Assert.Equal("banshee", niko.CurrentVehicle.Model.ToString())
        ' Johnny was never switched, yet his place comes back within 0.001, so the switch saved
        ' him as well.
        Assert.True(johnnyPlace.DistanceTo(PedOf("IG_JOHNNYBIKER").Position) < 0.001)
    End Sub

End Class

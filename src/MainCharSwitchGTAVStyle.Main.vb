Imports System
Imports System.IO
Imports System.Media
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA

Partial Public Class MainCharSwitchGTAVStyle

    Public Sub New()
        AddHandler Tick, AddressOf general_tick
        AddHandler MyBase.KeyDown, AddressOf keyDown
        AddHandler MyBase.KeyUp, AddressOf keyUp
        AddHandler PerFrameDrawing, AddressOf GraphicsEventHandler
        AddHandler ConsoleCommand, AddressOf console_CMD

        ' Enum.Parse takes the key name in any case and throws on a name that is not a Keys
        ' member, so a bad hotkey entry stops the constructor.
        hkTurnIntoNIKO = [Enum].Parse(GetType(Keys), settingsGetString("hkTurnIntoNIKO", "HOTKEYS", "F6"), True)
        hkTurnIntoLUIS = [Enum].Parse(GetType(Keys), settingsGetString("hkTurnIntoLUIS", "HOTKEYS", "F7"), True)
        hkTurnIntoJOHNNY = [Enum].Parse(GetType(Keys), settingsGetString("hkTurnIntoJOHNNY", "HOTKEYS", "F8"), True)
        hkShowMenu = [Enum].Parse(GetType(Keys), settingsGetString("hkShowMenu", "HOTKEYS", "Menu"), True)

        ' The drawing code is laid out for 1680 by 1050.
        bUseCustomRes = settingsGetString("bUseCustomRes", "RESOLUTION", "False")
        custom_width = settingsGetString("custom_width", "RESOLUTION", "1680")
        custom_height = settingsGetString("custom_height", "RESOLUTION", "1050")
        ' The custom size is used only when bUseCustomRes is set; at 1280 by 720, width_Coef is
        ' about 0.762 and height_Coef is about 0.686.
        Dim screen As Size = If(bUseCustomRes, New Size(custom_width, custom_height), Game.Resolution)
        width_Coef = screen.Width / 1680.0
        height_Coef = screen.Height / 1050.0

        ' Each episode dresses the player model as its own character.
        NormalChar = New Model("PLAYER")
        Niko = New Model("IG_NIKO")
        Luis = New Model("IG_LUIS")
        Johnny = New Model("IG_JOHNNYBIKER")
        NikoInfo = New TPlayerInfo With {.mModel = Niko}
        LuisInfo = New TPlayerInfo With {.mModel = Luis}
        JohnnyInfo = New TPlayerInfo With {.mModel = Johnny}
        ' The starting character follows the episode: Luis in TBOGT, Johnny in TLAD and Niko in
        ' any other episode.
        If Game.CurrentEpisode = GameEpisode.TBOGT Then
            lastUsedPlayerInfo = LuisInfo
        ElseIf Game.CurrentEpisode = GameEpisode.TLAD Then
            lastUsedPlayerInfo = JohnnyInfo
        Else
            lastUsedPlayerInfo = NikoInfo
        End If
        ' The played character's info takes the PLAYER model, so switching back to it sets
        ' Player.Model to PLAYER, while the other two keep their own models.
        lastUsedPlayerInfo.mModel = NormalChar
        bDrawNiko = lastUsedPlayerInfo Is NikoInfo
        bDrawLuis = lastUsedPlayerInfo Is LuisInfo
        bDrawJohnny = lastUsedPlayerInfo Is JohnnyInfo

        ' The played character's fakePed is the player's own ped; each of the others is spawned
        ' with its model at a random point 3 units from the player, and p and playerPos start from
        ' that ped.
        For Each info As TPlayerInfo In {NikoInfo, LuisInfo, JohnnyInfo}
            loadInfoCfg(info, True)
            If info Is lastUsedPlayerInfo Then
                info.fakePed = Player.Character
            Else
                info.fakePed = World.CreatePed(info.mModel, Player.Character.Position.Around(3.0F))
            End If
            info.p = info.fakePed
            info.playerPos = info.fakePed.Position
        Next
        playerGroup = Player.Group
        loadSettingsAux()

        Dim sArtFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "art")
        ' If any file is missing or can't be read, soundSwitch is left as Nothing; bDrawTextures
        ' becomes True only once all three textures have loaded, even if the sound fails after
        ' that.
        Try
            NikoSel = New Texture(Path.Combine(sArtFolder, "NikoSel.png"))
            LuisSel = New Texture(Path.Combine(sArtFolder, "LuisSel.png"))
            JohnnySel = New Texture(Path.Combine(sArtFolder, "JohnnySel.png"))
            bDrawTextures = True
            soundSwitch = New SoundPlayer(Path.Combine(sArtFolder, "switch.wav"))
            soundSwitch.Load()
        Catch
            soundSwitch = Nothing
        End Try
        customCam = New Camera
    End Sub

    ''' <summary>
    ''' Any info that is neither NikoInfo nor LuisInfo gives Johnny, Nothing included.
    ''' </summary>
    Private Function charName(ByVal info As TPlayerInfo) As String
        If info Is NikoInfo Then
            Return "Niko"
        ElseIf info Is LuisInfo Then
            Return "Luis"
        End If
        Return "Johnny"
    End Function

    ''' <summary>
    ''' The flags are tried in the order Niko, Luis, Johnny, and the first true one wins; if none is
    ''' true, nothing changes.
    ''' </summary>
    Private Sub switchChar(ByVal bBecomeNIKO As Boolean, ByVal bBecomeLUIS As Boolean, ByVal bBecomeJOHNNY As Boolean, ByVal bFromMenu As Boolean)
        Dim target As TPlayerInfo
        If bBecomeNIKO Then
            target = NikoInfo
        ElseIf bBecomeLUIS Then
            target = LuisInfo
        ElseIf bBecomeJOHNNY Then
            target = JohnnyInfo
        Else
            Return
        End If
        Dim lastInfo As TPlayerInfo = lastUsedPlayerInfo

        'Capture the played character:
        loadInfoCfg(lastInfo, False)
        lastInfo.p = Player.Character
        lastInfo.getClothesInfo()
        lastInfo.playerPos = Player.Character.Position
        lastInfo.heading = Player.Character.Heading
        ' The radio station is kept only when a car is recorded for this character.
        If Exists(lastInfo.car) Then
            lastInfo.radio = Game.RadioStation
        End If
        ' camEffect is given the target's fake ped position while that ped still exists.
        camEffect(1, target.fakePed.Position)

        'The target takes over from its fake ped:
        target.playerPos = target.fakePed.Position
        target.heading = target.fakePed.Heading
        target.car = target.fakePed.CurrentVehicle
        target.fakePed.Delete()

        Player.Model = target.mModel
        ' A target with a vehicle is warped into its recorded seat and gets its radio station
        ' back; a target on foot is placed where its ped stood.
        If Exists(target.car) Then
            Player.Character.WarpIntoVehicle(target.car, target.tVehicleSeat)
            Game.RadioStation = target.radio
        Else
            Player.Character.Position = target.playerPos
        End If
        Player.Character.Heading = target.heading
        target.p = Player.Character
        target.fakePed = Player.Character
        target.restoreClothesInfo()
        ' Ammo is set for weapon numbers 1 to 47, each taken from gunAmmo at the same number.
        For i As Short = 1 To 47 Step 1
            Player.Character.Weapons(CType(i, Weapon)).Ammo = target.gunAmmo(i)
        Next
        Player.Character.Weapons.Current = target.current_weapon
        Player.Character.Health = target.health
        Player.Character.Armor = target.armor
        Player.WantedLevel = target.wantedLevel

        'The character left behind: a ped can't take the player model, so it gets its own.
        lastInfo.fakePed = World.CreatePed(If(lastInfo Is NikoInfo, Niko, If(lastInfo Is LuisInfo, Luis, Johnny)), lastInfo.playerPos)
        lastInfo.fakePed.Heading = lastInfo.heading
        lastInfo.p = lastInfo.fakePed
        lastInfo.restoreClothesInfo()
        ' The name is passed in lower case, for example luis.
        saveSettings(lastInfo, charName(lastInfo).ToLower())
        loadSettings(lastInfo, charName(lastInfo).ToLower())

        camEffect(2, Player.Character.Position)
        ' The player goes on as the target's ped was going, until a key gives control back.
        If Exists(target.car) Then
            Player.Character.Task.CruiseWithVehicle(target.car, 20.0F, True)
        Else
            Player.Character.Task.GoTo(target.playerPos.Around(500.0F).ToGround(), False)
        End If
        bCancelPlayerTask = True
        lastUsedPlayerInfo = target
        saveSettingsAux()
        msg("You are now " & charName(target), 3000)
    End Sub

End Class

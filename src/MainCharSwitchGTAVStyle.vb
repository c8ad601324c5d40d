' Keeps one saved profile each for the niko, luis and johnny characters and lets the player pick a
' target by hotkey or by a hold-to-open selection menu. Each profile is a TPlayerInfo holding
' position, clothing, weapons, health, wanted level and vehicle, persisted through Settings under
' a section named after the character. loadSettings spawns a car for, gives a driving or walking
' task to, and adds to the player group the fakePed of every profile whose model differs from the
' current player model. keyDown and general_tick work out which character to become and pass flags
' to switchChar. camEffect, blinkScreen and GraphicsEventHandler draw the camera sweep, screen
' tint, on-screen messages and the selection portrait.
Imports System
Imports System.Media
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Partial Public Class MainCharSwitchGTAVStyle
    Inherits Script

    ''' <summary>
    ''' Snapshot of one character, filled either from the live player (loadInfoCfg, getClothesInfo)
    ''' or from Settings (loadSettings), and written back by saveSettings and restoreClothesInfo.
    ''' </summary>
    Private Class TPlayerInfo
        ''' <summary>
        ''' Ped that getClothesInfo reads from and restoreClothesInfo writes to; it must be set
        ''' before either is called.
        ''' </summary>
        Public p As Ped
        Public fakePed As Ped
        Public heading As Double
        ''' <summary>
        ''' loadSettings compares this hash with Player.Model to decide whether the profile belongs
        ''' to someone other than the current player.
        ''' </summary>
        Public mModel As Model
        Public playerPos As Vector3
        ''' <summary>
        ''' Drawable index per component slot; only slots 0, 1, 2, 4, 5, 7 and 9 are captured, and
        ''' the pl_tvar fields below hold the matching texture index.
        ''' </summary>
        Public pl_mvar0 As Short
        Public pl_mvar1 As Short
        Public pl_mvar2 As Short
        Public pl_mvar4 As Short
        Public pl_mvar5 As Short
        Public pl_mvar7 As Short
        Public pl_mvar9 As Short

        Public pl_tvar0 As Short
        Public pl_tvar1 As Short
        Public pl_tvar2 As Short
        Public pl_tvar4 As Short
        Public pl_tvar5 As Short
        Public pl_tvar7 As Short
        Public pl_tvar9 As Short

        ''' <summary>
        ''' Each prop slot is a native pointer that GET_CHAR_PROP_INDEX writes an Integer into.
        ''' </summary>
        Public prop(9) As Native.Pointer
        Public bOnStreet As Boolean = False
        Public car As Vehicle
        ''' <summary>
        ''' Indexed by Weapon enum value; loading, saving and capture all use indices 1 to 47.
        ''' </summary>
        Public gunAmmo(48) As Short
        Public current_weapon As Weapon
        Public tVehicleSeat As VehicleSeat
        Public health As Short
        Public armor As Short
        Public wantedLevel As Short
        Public bIdleTask As Boolean
        Public radio As RadioStation


        ''' <summary>
        ''' Creates the prop pointers up front so getClothesInfo can pass them to the native without
        ''' further allocation.
        ''' </summary>
        Public Sub New()
            p = Nothing
            fakePed = Nothing
            wantedLevel = 0
            bIdleTask = False
            For i As Short = 0 To 8 Step 1
                prop(i) = New Native.Pointer(GetType(Integer))
            Next
        End Sub
        ''' <summary>
        ''' Reads the drawable and texture variation of each tracked slot, then the prop index of
        ''' slots 0 to 8, from p.
        ''' </summary>
        Public Sub getClothesInfo()
            pl_mvar0 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 0)
            pl_mvar1 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 1)
            pl_mvar2 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 2)
            pl_mvar4 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 4)
            pl_mvar5 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 5)
            pl_mvar7 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 7)
            pl_mvar9 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", p, 9)

            pl_tvar0 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 0)
            pl_tvar1 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 1)
            pl_tvar2 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 2)
            pl_tvar4 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 4)
            pl_tvar5 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 5)
            pl_tvar7 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 7)
            pl_tvar9 = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", p, 9)

            For i As Short = 0 To 8 Step 1
                Native.Function.Call("GET_CHAR_PROP_INDEX", p, i, prop(i))
            Next

        End Sub
        ''' <summary>
        ''' Reapplies the stored slot variations and props to p; the values come from an earlier
        ''' getClothesInfo or from loadSettings.
        ''' </summary>
        Public Sub restoreClothesInfo()
            Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 0, pl_mvar0, pl_tvar0)
            Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 1, pl_mvar1, pl_tvar1)
            Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 2, pl_mvar2, pl_tvar2)
            Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 4, pl_mvar4, pl_tvar4)
            Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 5, pl_mvar5, pl_tvar5)
            Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 7, pl_mvar7, pl_tvar7)
            Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", p, 9, pl_mvar9, pl_tvar9)

            For i As Short = 0 To 8 Step 1
                Native.Function.Call("SET_CHAR_PROP_INDEX", p, i, prop(i))
            Next

        End Sub
    End Class


    ''' <summary>
    ''' Timed, single-line message drawn near the bottom of the screen; one shared instance serves
    ''' the whole script.
    ''' </summary>
    Private Class TDisplayMsg

        Private sMsg As String = ""
        ''' <summary>
        ''' Drawing budget that Tick spends 20 per drawn frame, so it counts frames rather than
        ''' milliseconds: 3000 gives 150 frames.
        ''' </summary>
        Private time As Double = 3000.0
        Private timeCount As Double = 0.0
        Private bDisplay As Boolean = False
        Private x As Short

        ''' <summary>
        ''' Replaces any message being shown and restarts its budget.
        ''' </summary>
        Public Sub Display(ByVal sMessage As String, Optional ByVal display_time As Double = 3000.0)
            bDisplay = False
            time = display_time
            timeCount = 0.0
            sMsg = sMessage & "    "
            ' A message that trims to nothing is never drawn, so Display("") hides the current
            ' text.
            bDisplay = sMsg.Trim().Length > 0
            ' Rough centring around x = 840 at 10 units per character: "Hello" trims to length 5,
            ' so x = 840 - 5 / 2 * 10 = 815.
            x = 840 - sMsg.Trim().Length / 2 * 10
        End Sub
        ''' <summary>
        ''' Called once per graphics frame; after the budget runs out it draws nothing until Display
        ''' is called again.
        ''' </summary>
        Public Sub Tick(ByVal e As GraphicsEventArgs)
            If bDisplay Then
                If sMsg.Length > 0 Then
                    If timeCount < time Then
                        timeCount += 20.0
                        MainCharSwitchGTAVStyle.drawTextWithEffect(e, sMsg, x, 950.0)
                    End If
                End If
            End If
        End Sub

    End Class
    ''' <summary>
    ''' Shared so the nested TDisplayMsg and the graphics handler use the same instance.
    ''' </summary>
    Private Shared DisplayMessage As New TDisplayMsg

    Dim bUseCustomRes As Boolean
    Dim custom_height As Short
    Dim custom_width As Short
    ''' <summary>
    ''' Scale factors from the fixed layout coordinates used in drawing calls to the real screen;
    ''' both are shared because drawTextWithEffect is Shared.
    ''' </summary>
    Shared width_Coef As Double
    Shared height_Coef As Double
    Dim NormalChar As Model
    Dim Niko As Model
    Dim Luis As Model
    Dim Johnny As Model
    Dim bCancelAmbientSpeech As Boolean
    Dim myControl As XControls

    Dim bCancelPlayerTask As Boolean
    Dim bScreenFill As Boolean

    'Textures
    Dim NikoSel As Texture
    Dim LuisSel As Texture
    Dim JohnnySel As Texture

    Dim bDrawTextures As Boolean
    Dim bDrawChars As Boolean
    Dim bDrawNiko As Boolean
    Dim bDrawLuis As Boolean
    Dim bDrawJohnny As Boolean

    ''' <summary>
    ''' Cooldown between menu switches: general_tick sets it to 50 and subtracts 10 per tick, so a
    ''' switch can repeat at most every five ticks.
    ''' </summary>
    Dim timeWaitHoldSwitch As Double
    Dim bWasMenuON As Boolean

    Dim soundSwitch As SoundPlayer

    'player info:
    Dim NikoInfo, LuisInfo, JohnnyInfo, lastUsedPlayerInfo As TPlayerInfo
    'Misc Vars
    Dim tmpFakePed As Ped
    ''' <summary>
    ''' Scripted camera that camEffect takes over for the sweep and that blinkScreen moves.
    ''' </summary>
    Dim customCam As Camera
    Dim OH As ObjectsHandler
    Dim playerGroup As Group
    Dim playerFakeModelName As String


    Dim hkTurnIntoNIKO As Keys
    Dim hkTurnIntoLUIS As Keys
    Dim hkTurnIntoJOHNNY As Keys
    Dim hkShowMenu As Keys

    ''' <summary>
    ''' Reads a setting, first writing sDefault if the key is absent. The marker string stands in
    ''' for "missing" because any stored value differs from it. The result is a string that callers
    ''' assign to numeric fields through implicit conversion.
    ''' </summary>
    Private Function settingsGetString(sOption As String, sCategory As String, sDefault As String) As String
        If Settings.GetValueString(sOption, sCategory, "-666.666.666") = "-666.666.666" Then
            Settings.SetValue(sOption, sCategory, sDefault)
        End If
        Return Settings.GetValueString(sOption, sCategory, "")
    End Function

    ''' <summary>
    ''' Fills info from its Settings section. For a profile that is not the current player it also
    ''' creates the car, restores ammo and gives the fakePed a task; for every profile it makes the
    ''' fakePed a respected mission character in playerGroup. info.fakePed and playerGroup must
    ''' already exist.
    ''' </summary>
    Private Sub loadSettings(ByRef info As TPlayerInfo, ByVal name As String)
        ' True when the profile's model is not the current player model, meaning the profile is
        ' represented by its fakePed rather than by the player.
        Dim bChangeModels As Boolean = Not (info.mModel.Hash = Player.Model.Hash)

        Dim tmpVector As Vector3
        tmpVector.X = settingsGetString("x", name, "0")
        tmpVector.Y = settingsGetString("y", name, "0")
        tmpVector.Z = settingsGetString("z", name, "0")
        ' An all-zero saved position is treated as "nothing saved", so any position already in
        ' info is kept.
        If tmpVector <> Vector3.Zero Then
            info.playerPos = tmpVector
        End If
        info.heading = settingsGetString("heading", name, "0")
        info.wantedLevel = settingsGetString("wantedLevel", name, "0")
        info.health = settingsGetString("health", name, "0")
        ' A zero or negative saved health would spawn a dead character, so it becomes 100.
        If info.health <= 0 Then
            info.health = 100
        End If
        info.armor = settingsGetString("armor", name, "0")
        info.current_weapon = settingsGetString("current_weapon", name, "0")
        Dim sCarHash As String = settingsGetString("car_model", name, "")
        info.tVehicleSeat = settingsGetString("tVehicleSeat", name, "0")

        If bChangeModels Then
            If sCarHash <> "" Then
                'Load Car:
                Dim tmpCarModel As Model = Helper.StringToModel(sCarHash, "dukes")
                ' Retries vehicle creation every 100 ms until the vehicle exists, so this call
                ' blocks until the game produces one.
                While Not Exists(info.car)
                    info.car = World.CreateVehicle(tmpCarModel, info.playerPos.ToGround())
                    Wait(100)
                End While
                info.car.Color = CType(CInt(settingsGetString("car_color", name, "")), ColorIndex)
                info.car.SpecularColor = CType(CInt(settingsGetString("car_colors1", name, "")), ColorIndex)
                If bChangeModels Then
                    info.fakePed.WarpIntoVehicle(info.car, info.tVehicleSeat)
                    info.car.EngineRunning = True
                End If
            End If
        End If
        info.radio = settingsGetString("radio", name, "0")

        'clothes:
        info.pl_mvar0 = settingsGetString("pl_mvar0", name, "0")
        info.pl_mvar1 = settingsGetString("pl_mvar1", name, "0")
        info.pl_mvar2 = settingsGetString("pl_mvar2", name, "0")

        info.pl_mvar4 = settingsGetString("pl_mvar4", name, "0")
        info.pl_mvar5 = settingsGetString("pl_mvar5", name, "0")
        info.pl_mvar7 = settingsGetString("pl_mvar7", name, "0")
        info.pl_mvar9 = settingsGetString("pl_mvar9", name, "0")

        info.pl_tvar0 = settingsGetString("pl_tvar0", name, "0")
        info.pl_tvar1 = settingsGetString("pl_tvar1", name, "0")
        info.pl_tvar2 = settingsGetString("pl_tvar2", name, "0")

        info.pl_tvar4 = settingsGetString("pl_tvar4", name, "0")
        info.pl_tvar5 = settingsGetString("pl_tvar5", name, "0")
        info.pl_tvar7 = settingsGetString("pl_tvar7", name, "0")
        info.pl_tvar9 = settingsGetString("pl_tvar9", name, "0")

        Dim i As Short

        ' Saved ammo is read only for profiles represented by a fakePed.
        If bChangeModels Then
            For i = 1 To 47 Step 1
                info.gunAmmo(i) = settingsGetString("weapon_ammo_" & i, name, "0")
            Next
        End If

        If bChangeModels Then
            info.fakePed.Heading = info.heading
            ' A wanted character drives at 40 with the car or runs toward a point around its saved
            ' position; otherwise it drives at 20 or walks.
            If info.wantedLevel > 0 Then
                If Exists(info.car) Then
                    info.fakePed.Task.CruiseWithVehicle(info.car, 40.0F, False)
                Else
                    info.fakePed.Position = info.playerPos.ToGround()
                    info.fakePed.Task.RunTo(info.playerPos.Around(500.0F).ToGround(), False)
                End If
            Else
                If Exists(info.car) Then
                    info.fakePed.Task.CruiseWithVehicle(info.car, 20.0F, True)
                Else
                    info.fakePed.Position = info.playerPos.ToGround()
                    info.fakePed.Task.GoTo(info.playerPos.Around(500.0F).ToGround(), False)
                End If
            End If
        End If
        'Update player group:
        info.bIdleTask = True
        ' These steps run for every profile, including the one matching the current player.
        info.fakePed.BecomeMissionCharacter()
        info.fakePed.ChangeRelationship(RelationshipGroup.Player, Relationship.Respect)
        playerGroup.AddMember(info.fakePed, True)
    End Sub

    ''' <summary>
    ''' Writes every field that loadSettings reads back, under the same key names; Settings.Save is
    ''' left to the caller.
    ''' </summary>
    Private Sub saveSettings(ByVal info As TPlayerInfo, ByVal name As String)
        Settings.SetValue("x", name, info.playerPos.X)
        Settings.SetValue("y", name, info.playerPos.Y)
        Settings.SetValue("z", name, info.playerPos.Z)
        Settings.SetValue("heading", name, info.fakePed.Heading)
        Settings.SetValue("wantedLevel", name, info.wantedLevel)
        Settings.SetValue("health", name, info.health)
        Settings.SetValue("armor", name, info.armor)
        Settings.SetValue("current_weapon", name, info.current_weapon)
        If Exists(info.car) Then
            Settings.SetValue("car_model", name, info.car.Model.Hash)
            Settings.SetValue("car_color", name, info.car.Color.Index)
            Settings.SetValue("car_colors1", name, info.car.SpecularColor.Index)
        Else
            ' An empty car_model makes loadSettings skip car creation for this profile.
            Settings.SetValue("car_model", name, "")
        End If
        Settings.SetValue("radio", name, info.radio)
        Settings.SetValue("tVehicleSeat", name, info.tVehicleSeat)

        'clothes: 
        Settings.SetValue("pl_mvar0", name, info.pl_mvar0)
        Settings.SetValue("pl_mvar1", name, info.pl_mvar1)
        Settings.SetValue("pl_mvar2", name, info.pl_mvar2)

        Settings.SetValue("pl_mvar4", name, info.pl_mvar4)
        Settings.SetValue("pl_mvar5", name, info.pl_mvar5)
        Settings.SetValue("pl_mvar7", name, info.pl_mvar7)
        Settings.SetValue("pl_mvar9", name, info.pl_mvar9)

        Settings.SetValue("pl_tvar0", name, info.pl_tvar0)
        Settings.SetValue("pl_tvar1", name, info.pl_tvar1)
        Settings.SetValue("pl_tvar2", name, info.pl_tvar2)

        Settings.SetValue("pl_tvar4", name, info.pl_tvar4)
        Settings.SetValue("pl_tvar5", name, info.pl_tvar5)
        Settings.SetValue("pl_tvar7", name, info.pl_tvar7)
        Settings.SetValue("pl_tvar9", name, info.pl_tvar9)

        For i As Short = 1 To 47 Step 1
            Settings.SetValue("weapon_ammo_" & i, name, info.gunAmmo(i))
        Next
    End Sub

    ''' <summary>
    ''' Loads the three profiles in a fixed order, then drops the car reference of the profile tied
    ''' to the running episode: niko in GTAIV, luis in TBOGT, johnny in TLAD.
    ''' </summary>
    Private Sub loadSettingsAux()
        loadSettings(NikoInfo, "niko")
        loadSettings(LuisInfo, "luis")
        loadSettings(JohnnyInfo, "johnny")

        If Game.CurrentEpisode = GameEpisode.GTAIV Then
            NikoInfo.car = Nothing
        ElseIf Game.CurrentEpisode = GameEpisode.TBOGT Then
            LuisInfo.car = Nothing
        ElseIf Game.CurrentEpisode = GameEpisode.TLAD Then
            JohnnyInfo.car = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Stores all three profiles and then writes them to disk with a single Settings.Save.
    ''' </summary>
    Private Sub saveSettingsAux()
        saveSettings(NikoInfo, "niko")
        saveSettings(LuisInfo, "luis")
        saveSettings(JohnnyInfo, "johnny")

        Settings.Save()
    End Sub
    ''' <summary>
    ''' Converts the native "greater than" test into a level by asking from the top down. For
    ''' example, at level 3 the checks for &gt;5, &gt;4 and &gt;3 fail and &gt;2 succeeds, so 3 is
    ''' returned.
    ''' </summary>
    Public Function getWantedLvl() As Short
        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 5) Then
            Return 6 'wanted max level
        End If
        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 4) Then
            Return 5 '5
        End If
        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 3) Then
            Return 4 '4
        End If
        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 2) Then
            Return 3 '3
        End If
        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 1) Then
            Return 2 '2
        End If
        If Native.Function.Call(Of Boolean)("IS_WANTED_LEVEL_GREATER", Player, 0) Then
            Return 1 '1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' With bInitialSet False, copies the live player's vehicle, seat, ammo, weapon, health, armor
    ''' and wanted level into tmpInfo. With True, sets a fresh loadout of 50 Desert Eagle rounds,
    ''' full health, no armor and no wanted level, leaving car and seat as they were.
    ''' </summary>
    Private Sub loadInfoCfg(ByRef tmpInfo As TPlayerInfo, bInitialSet As Boolean)
        If Not bInitialSet Then

            tmpInfo.car = Player.Character.CurrentVehicle
            If Exists(tmpInfo.car) Then
                ' Seats are tested front to back, and a player sitting anywhere else is recorded
                ' as Driver.
                If tmpInfo.car.GetPedOnSeat(VehicleSeat.Driver) = Player.Character Then
                    tmpInfo.tVehicleSeat = VehicleSeat.Driver
                ElseIf tmpInfo.car.GetPedOnSeat(VehicleSeat.RightFront) = Player.Character Then
                    tmpInfo.tVehicleSeat = VehicleSeat.RightFront
                ElseIf tmpInfo.car.GetPedOnSeat(VehicleSeat.LeftRear) = Player.Character Then
                    tmpInfo.tVehicleSeat = VehicleSeat.LeftRear
                ElseIf tmpInfo.car.GetPedOnSeat(VehicleSeat.RightRear) = Player.Character Then
                    tmpInfo.tVehicleSeat = VehicleSeat.RightRear
                Else
                    tmpInfo.tVehicleSeat = VehicleSeat.Driver
                End If
            End If

            ' Ammo is captured by casting each index 1 to 47 to Weapon, the same indexing used by
            ' loadSettings and saveSettings.
            For i As Short = 1 To 47 Step 1
                tmpInfo.gunAmmo(i) = Player.Character.Weapons(CType(i, Weapon)).Ammo
            Next
            tmpInfo.current_weapon = Player.Character.Weapons.Current
            tmpInfo.health = Player.Character.Health
            tmpInfo.armor = Player.Character.Armor
            tmpInfo.wantedLevel = getWantedLvl()
        Else
            'Initial Config:
            tmpInfo.gunAmmo(Weapon.Handgun_DesertEagle) = 50
            tmpInfo.current_weapon = Weapon.Handgun_DesertEagle
            tmpInfo.health = 100
            tmpInfo.armor = 0
            tmpInfo.wantedLevel = 0
        End If
    End Sub
    ''' <summary>
    ''' Routes a message and its frame budget to the shared DisplayMessage.
    ''' </summary>
    Private Overloads Sub msg(ByVal smsg As String, ByVal time As Integer)
        DisplayMessage.Display(smsg, time)
    End Sub

    ''' <summary>
    ''' Hotkey path: the three flags go to switchChar with False as the last argument, while the
    ''' menu path in general_tick passes True.
    ''' </summary>
    Private Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)

        If e.Key = hkTurnIntoNIKO OrElse e.Key = hkTurnIntoLUIS OrElse e.Key = hkTurnIntoJOHNNY Then
            ' A dead player cannot switch.
            If Player.Character.Health <= 0 Then
                Return
            End If
            ' A flag is set only when its key was pressed, the player is not already that model,
            ' and, in that character's own episode, the player is not NormalChar. For example, in
            ' TLAD as NormalChar the johnny key yields False.
            Dim bBecomeNIKO As Boolean = (e.Key = hkTurnIntoNIKO AndAlso Player.Model.Hash <> Niko.Hash AndAlso (Game.CurrentEpisode <> GameEpisode.GTAIV OrElse (Game.CurrentEpisode = GameEpisode.GTAIV AndAlso Player.Model.Hash <> NormalChar)))
            Dim bBecomeLUIS As Boolean = (e.Key = hkTurnIntoLUIS AndAlso Player.Model.Hash <> Luis.Hash AndAlso (Game.CurrentEpisode <> GameEpisode.TBOGT OrElse (Game.CurrentEpisode = GameEpisode.TBOGT AndAlso Player.Model.Hash <> NormalChar)))
            Dim bBecomeJOHNNY As Boolean = (e.Key = hkTurnIntoJOHNNY AndAlso Player.Model.Hash <> Johnny.Hash AndAlso (Game.CurrentEpisode <> GameEpisode.TLAD OrElse (Game.CurrentEpisode = GameEpisode.TLAD AndAlso Player.Model.Hash <> NormalChar)))
            switchChar(bBecomeNIKO, bBecomeLUIS, bBecomeJOHNNY, False)
        End If

    End Sub

    'variaveis auxiliares para fazer o blink de acordo com a animaçao que o programa tem
    Private Sub blinkScreen(zAmount As Double)
        ' Plays a click at the camera, fades in a white full-screen overlay over seven frames,
        ' then shifts the camera height by zAmount. A positive amount raises it and a negative one
        ' lowers it.
        Dim tmpPos = customCam.Position
        Native.Function.Call("PLAY_SOUND_FROM_POSITION", -1, "radio_click", customCam.Position.X, customCam.Position.Y, customCam.Position.Z)
        Wait(0)
        For j As Short = 1 To 7 Step 1
            ' Alpha rises by 25 per frame from (1 + 2) * 25 = 75 to (7 + 2) * 25 = 225.
            Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, 255, 255, 255, (j + 2) * 25)
            Wait(0)
        Next
        ' The new height is based on the position read before the fade, so camera moves made
        ' during the fade are overwritten.
        tmpPos.Z += zAmount
        customCam.Position = tmpPos
    End Sub

    'Typo 1 = fazer "fade" ao core de cima, typo 2 = faze "fade" ao core de baixo até ao target.
    Private Sub camEffect(ByVal effectType As Short, ByVal finalPos As Vector3)

        ' Only 1 selects the upward sweep; any other value runs the descent, and finalPos is used
        ' only there. The upward branch returns with the game frozen, the tint on and customCam
        ' active, and only the descent branch undoes all three.
        Const CAM_EFFECT_UP = 1
        Game.TimeScale = 0.0
        Dim intStep As Double = 0.0
        Dim tmpPos As Vector3
        Dim speed As Double

        If effectType = CAM_EFFECT_UP Then
            speed = 0.5
            Player.Character.Task.ClearAll()
            ' If the default camera cannot be read, the exception is discarded and customCam keeps
            ' its previous settings.
            Try
                customCam.Position = Game.DefaultCamera.Position
                customCam.Direction = Game.DefaultCamera.Direction
                customCam.FOV = Game.DefaultCamera.FOV
            Catch
            End Try
            customCam.Activate()
            tmpPos = Player.Character.Position + Vector3.WorldUp * 7.0F

            ' Moves 0.5 units per step toward a point 7 units above the player, always facing the
            ' player, until within 1 unit.
            While customCam.Position.DistanceTo(tmpPos) > 1.0F
                customCam.Position += Vector3.Normalize(tmpPos - customCam.Position) * 0.5F
                customCam.Direction = Vector3.Normalize(Player.Character.Position - customCam.Position)
                waitEx(5)
            End While

            bScreenFill = True
            Dim camDirection As Vector3 = customCam.Direction
            Dim camTmpPos As Vector3 = customCam.Position
            ' Z of -10 against a small horizontal part points the camera almost straight down.
            camDirection.Z = -10
            customCam.Direction = camDirection
            ' Each pass blinks up by 40, 80 and then 120, for 240 in total, then drifts up a
            ' further 1.0 in 20 steps of 0.05, about 10 ms each.
            For i As Short = 1 To 3 Step 1
                blinkScreen(i * 40)
                tmpPos = customCam.Position
                intStep = 200.0
                Native.Function.Call("SET_TIMECYCLE_MODIFIER", "cabaret")

                While intStep > 0.0

                    intStep -= 10.0
                    tmpPos.Z += 0.05
                    customCam.Position = tmpPos
                    waitEx(10)
                End While
            Next

        Else

            ' Descent: the camera flies horizontally toward finalPos while the game runs, then
            ' drops in three blinks onto the player.
            Dim lastDistance = 500000.0
            Dim directToTarget As Vector3 = Vector3.Normalize(finalPos - customCam.Position)
            ' Zeroing Z before the loop means the flight changes height only through the clamp
            ' below.
            directToTarget.Z = 0.0
            speed = 5.0
            Dim playerPos As Vector3 = Player.Character.Position

            Game.TimeScale = 1.0


            ' Stops within 5 units, measured in 2D, of the player's starting position, or as soon
            ' as the distance stops shrinking, which catches overshoot as speed grows.
            While customCam.Position.DistanceTo2D(playerPos) > 5.0F AndAlso lastDistance > customCam.Position.DistanceTo2D(playerPos)
                lastDistance = customCam.Position.DistanceTo2D(playerPos)
                customCam.Position += directToTarget * speed

                Wait(10)
                ' Keeps the camera within 120 units of the target height, correcting by one unit
                ' per step.
                If customCam.Position.Z + 120.0F < finalPos.Z Then
                    customCam.Position += Vector3.WorldUp
                ElseIf customCam.Position.Z - 120.0F > finalPos.Z Then
                    customCam.Position += Vector3.WorldDown
                End If
                ' Speed grows 0.8 per step: 5, 5.8, 6.6 and so on, so long flights get faster.
                speed += 0.8
                Native.Function.Call("SET_TIMECYCLE_MODIFIER", "cabaret")
            End While

            ' Snaps to exactly 120 units above finalPos at the current X and Y before the drop.
            tmpPos = finalPos + Vector3.WorldUp * 120.0F
            tmpPos.X = customCam.Position.X
            tmpPos.Y = customCam.Position.Y

            customCam.Position = tmpPos
            Game.TimeScale = 0.0
            For i As Short = 1 To 3 Step 1
                ' Each blink halves the remaining height above the player. With a 120 gap the
                ' first drop is 60, and the following 1.0 drift leaves 59, so the next drop is
                ' 29.5.
                blinkScreen(Math.Abs((customCam.Position.Z - Player.Character.Position.Z)) * -0.5)
                tmpPos = Player.Character.Position
                tmpPos.Z = customCam.Position.Z
                intStep = 200.0
                Native.Function.Call("SET_TIMECYCLE_MODIFIER", "cabaret")

                While intStep > 0.0

                    intStep -= 10.0
                    tmpPos.Z -= 0.05
                    customCam.Position = tmpPos
                    waitEx(10)
                End While
            Next
            ' Restores the normal game speed, the tint and the gameplay camera that the upward
            ' branch left changed.
            Game.TimeScale = 1.0
            bScreenFill = False
            customCam.Deactivate()
        End If
    End Sub

    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)

    End Sub

    ''' <summary>
    ''' Per-tick handler for two jobs: ending a scripted player task on input, and running the
    ''' hold-to-open character menu.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As EventArgs)
        If bCancelPlayerTask Then
            ' Any move, crouch, attack, sprint or cover input ends the pending player task once
            ' and clears the flag.
            If Game.isGameKeyPressed(GameKey.MoveForward) OrElse Game.isGameKeyPressed(GameKey.MoveBackward) OrElse Game.isGameKeyPressed(GameKey.MoveLeft) OrElse Game.isGameKeyPressed(GameKey.MoveRight) OrElse Game.isGameKeyPressed(GameKey.Crouch) OrElse Game.isGameKeyPressed(GameKey.Attack) OrElse Game.isGameKeyPressed(GameKey.Sprint) OrElse Game.isGameKeyPressed(GameKey.SeekCover) Then
                bCancelPlayerTask = False
                Player.Character.Task.ClearAll()
            End If
        End If

        ' While the menu key is held the game is frozen and horizontal mouse movement moves the
        ' selection.
        If Game.isKeyPressed(hkShowMenu) Then
            bWasMenuON = True
            Game.TimeScale = 0
            bDrawChars = True
            ' Selection moves only after the cooldown reaches zero; while it is counting down,
            ' mouse movement is ignored.
            If timeWaitHoldSwitch <= 0 Then
                Dim T_mouseX As Double = Game.Mouse.Movement.X
                ' Right moves niko to luis to johnny and left the reverse, with no wrap at either
                ' end; the dead zone of ±0.001 filters out jitter.
                If T_mouseX > 0.001 Then
                    If bDrawNiko Then
                        bDrawNiko = False
                        bDrawLuis = True
                        bDrawJohnny = False
                        If soundSwitch IsNot Nothing Then
                            soundSwitch.Play()
                        End If
                    ElseIf bDrawLuis Then
                        bDrawNiko = False
                        bDrawLuis = False
                        bDrawJohnny = True
                        If soundSwitch IsNot Nothing Then
                            soundSwitch.Play()
                        End If
                    End If
                    ' The cooldown restarts on any qualifying mouse move, even at an end of the
                    ' list where nothing changed.
                    timeWaitHoldSwitch = 50.0
                ElseIf T_mouseX < -0.001 Then
                    If bDrawLuis Then
                        bDrawNiko = True
                        bDrawLuis = False
                        bDrawJohnny = False
                        If soundSwitch IsNot Nothing Then
                            soundSwitch.Play()
                        End If
                    ElseIf bDrawJohnny Then
                        bDrawNiko = False
                        bDrawLuis = True
                        bDrawJohnny = False
                        If soundSwitch IsNot Nothing Then
                            soundSwitch.Play()
                        End If
                    End If
                    timeWaitHoldSwitch = 50.0
                End If
            Else
                timeWaitHoldSwitch -= 10.0
            End If

        ElseIf bWasMenuON Then
            ' The first tick after the key is released unfreezes the game and acts on the current
            ' selection.
            bWasMenuON = False
            Game.TimeScale = 1
            bDrawChars = False
            ' Same eligibility rules as the hotkeys, but driven by the highlighted portrait.
            Dim bBecomeNIKO As Boolean = (bDrawNiko AndAlso Player.Model.Hash <> Niko.Hash AndAlso (Game.CurrentEpisode <> GameEpisode.GTAIV OrElse (Game.CurrentEpisode = GameEpisode.GTAIV AndAlso Player.Model.Hash <> NormalChar)))
            Dim bBecomeLUIS As Boolean = (bDrawLuis AndAlso Player.Model.Hash <> Luis.Hash AndAlso (Game.CurrentEpisode <> GameEpisode.TBOGT OrElse (Game.CurrentEpisode = GameEpisode.TBOGT AndAlso Player.Model.Hash <> NormalChar)))
            Dim bBecomeJOHNNY As Boolean = (bDrawJohnny AndAlso Player.Model.Hash <> Johnny.Hash AndAlso (Game.CurrentEpisode <> GameEpisode.TLAD OrElse (Game.CurrentEpisode = GameEpisode.TLAD AndAlso Player.Model.Hash <> NormalChar)))
            switchChar(bBecomeNIKO, bBecomeLUIS, bBecomeJOHNNY, True)
        End If

    End Sub

    Private Sub console_CMD(ByVal sender As Object, ByVal e As ConsoleEventArgs)

    End Sub

    ''' <summary>
    ''' 25 / FPS * 10 with FPS capped at 50: 60 FPS gives 25 / 50 * 10 = 5, and 25 FPS gives 10.
    ''' </summary>
    Private Function intervalFix()
        Dim tFps As Double = Game.FPS
        If tFps > 50 Then
            tFps = 50
        End If
        Return (25.0 / tFps) * 10
    End Function
    ''' <summary>
    ''' Inverse scaling, FPS / 25 * 10 with the same cap: 50 FPS gives 20, and 25 FPS gives 10.
    ''' </summary>
    Private Function WaitIntervalFix()
        Dim tFps As Double = Game.FPS
        If tFps > 50 Then
            tFps = 50
        End If
        Return (tFps / 25.0) * 10
    End Function
    'Textures:
    Private Sub drawSpriteAux(e As GraphicsEventArgs, tex As Texture, x As Double, y As Double, w As Double, h As Double, rot As Double, col As Color, Optional square As Boolean = False)
        ' The square form scales both sides by width_Coef so the sprite keeps equal on-screen
        ' width and height; the other form scales w separately on each axis.
        If square Then
            e.Graphics.DrawSprite(tex, x * width_Coef, y * height_Coef, w * width_Coef, h * width_Coef, rot, col)
        Else
            e.Graphics.DrawSprite(tex, x * width_Coef, y * height_Coef, w * width_Coef, w * height_Coef, rot, col)
        End If
    End Sub

    ''' <summary>
    ''' Runs every frame: advances the message, draws the tint during camera effects, and draws the
    ''' selected portrait while the menu is open.
    ''' </summary>
    Private Sub GraphicsEventHandler(sender As Object, e As GTA.GraphicsEventArgs)
        DisplayMessage.Tick(e)
        If bScreenFill Then
            ' Passes the screen centre and full size, covering the screen with a translucent teal
            ' layer.
            e.Graphics.DrawRectangle(CSng(Math.Round(Game.Resolution.Width / 2)), CSng(Math.Round(Game.Resolution.Height / 2)), Game.Resolution.Width, Game.Resolution.Height, Color.FromArgb(75, 0, 100, 100))
        End If
        If bDrawTextures Then
            If bDrawChars Then
                If bDrawNiko Then
                    ' Johnny is drawn whenever neither the niko nor the luis flag is set.
                    drawSpriteAux(e, NikoSel, 1520, 900, 235, 235, 0, Color.White, True)
                ElseIf bDrawLuis Then
                    drawSpriteAux(e, LuisSel, 1520, 900, 235, 235, 0, Color.White, True)
                Else
                    drawSpriteAux(e, JohnnySel, 1520, 900, 235, 235, 0, Color.White, True)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Shared so TDisplayMsg can call it without an instance; the message position is scaled by the
    ''' shared coefficients.
    ''' </summary>
    Public Shared Sub drawTextWithEffect(e As GraphicsEventArgs, text As String, x As Double, y As Double)
        ' Dark backdrop bar centred at x = 840, 1680 wide, placed 11 units below y.
        e.Graphics.DrawRectangle(840.0 * width_Coef, (y + 11.0) * height_Coef, 1680.0 * width_Coef, 29.0 * height_Coef, Color.FromArgb(100, 0, 0, 0))
        ' Shadow copy first, offset by 2, so the light green text drawn next sits on top.
        e.Graphics.DrawText(text, (x + 2.0) * width_Coef, (y + 2.0) * height_Coef, Color.Green)
        e.Graphics.DrawText(text, x * width_Coef, y * height_Coef, Color.LightGreen)
    End Sub

    ''' <summary>
    ''' Waits until at least time milliseconds of DateTime.Now have passed, in 10 ms Wait steps, so
    ''' the delay is measured in real time whatever Game.TimeScale is.
    ''' </summary>
    Private Sub waitEx(ByVal time As Short)
        Dim begin_time As DateTime = Now
        Dim elapsedSpan As TimeSpan = Now.Subtract(begin_time)
        ' Overshoot can reach one Wait step; a time of 5 still waits at least one 10 ms step.
        While elapsedSpan.TotalMilliseconds < time
            Wait(10)
            elapsedSpan = Now.Subtract(begin_time)
        End While
    End Sub

End Class

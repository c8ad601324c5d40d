' The host's part: creates the script as the host does, then plays the game's side from typed
' lines on standard input (see README.md for the commands).
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA

Module Program
    Sub Main(args As String())
        ' The episode comes from the first argument, matched by enum name in any case, and is
        ' GTAIV when no argument is given; Game.Start must run before the script is created,
        ' because its constructor reads the episode and the player's ped.
        Game.Start(If(args.Length > 0, [Enum].Parse(GetType(GameEpisode), args(0), True), GameEpisode.GTAIV))
        Dim script As Script = Activator.CreateInstance(GetType(MainCharSwitchGTAVStyle))
        Dim line As String = Console.ReadLine()
        ' Input ends at the end of the stream or at a line that reads quit once trimmed.
        While line IsNot Nothing AndAlso line.Trim() <> "quit"
            Dim words As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Try
                ' A bad command throws, for example one with a missing word or a name that is not
                ' in its enum; the message is printed and the loop goes on reading.
                If words.Length > 0 Then Run(script, words)
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
            line = Console.ReadLine()
        End While
    End Sub

    Private Sub Run(script As Script, w As String())
        ' This is read again for each command, because Player.Character can change between
        ' commands.
        Dim ped As Ped = Game.LocalPlayer.Character
        Select Case w(0)
            Case "key"
                ' A key press raises KeyDown and then KeyUp at once, while hold keeps the key in
                ' HeldKeys, where isKeyPressed sees it, until release.
                script.DoKey(ParseKey(w(1)))
            Case "hold"
                Game.HeldKeys.Add(ParseKey(w(1)))
            Case "release"
                Game.HeldKeys.Remove(ParseKey(w(1)))
            Case "gamekey"
                ' Game keys and mouse movement count for the next tick only, because DoTick clears
                ' them after it raises Tick.
                Game.PressedGameKeys.Add([Enum].Parse(GetType(GameKey), w(1), True))
            Case "mouse"
                Game.Mouse.Movement = New PointF(Single.Parse(w(1)), 0)
            Case "tick"
                ' For example, tick 5 runs five ticks, each of which draws a frame; tick on its
                ' own runs one.
                For i As Integer = 1 To If(w.Length > 1, Integer.Parse(w(1)), 1)
                    script.DoTick()
                Next
            Case "frame"
                Game.LastFrame.ForEach(AddressOf Console.WriteLine)
            Case "state"
                Dim camera As Camera = If(Game.ActiveCamera, Game.DefaultCamera)
                Console.WriteLine("episode {0}, time scale {1}, camera at {2} {3}", Game.CurrentEpisode, Game.TimeScale, camera.Position, If(Game.ActiveCamera Is Nothing, "inactive", "active"))
                Console.WriteLine("player, wanted level {0}: {1}", Game.LocalPlayer.WantedLevel, ped)
                For Each o As HandleObject In World.Objects
                    If o IsNot ped Then Console.WriteLine(If(TypeOf o Is Ped, "ped ", "vehicle ") & o.ToString())
                Next
            Case "goto"
                ped.Position = New Vector3(Single.Parse(w(1)), Single.Parse(w(2)), Single.Parse(w(3)))
            Case "car"
                ' The model is given by name, for example car sultan; the new vehicle appears at
                ' the ped, with the ped as its driver.
                ped.WarpIntoVehicle(World.CreateVehicle(New Model(w(1)), ped.Position), VehicleSeat.Driver)
            Case "health"
                ped.Health = Integer.Parse(w(1))
            Case "armor"
                ped.Armor = Integer.Parse(w(1))
            Case "wanted"
                Game.LocalPlayer.WantedLevel = Integer.Parse(w(1))
            Case "ammo"
                ' For example, ammo SMG_Uzi 120 makes that weapon current and gives it 120 rounds.
                ped.Weapons.Current = [Enum].Parse(GetType(Weapon), w(1), True)
                ped.Weapons(ped.Weapons.Current).Ammo = Integer.Parse(w(2))
            Case "outfit"
                GTA.Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", ped, Integer.Parse(w(1)), Integer.Parse(w(2)), Integer.Parse(w(3)))
            Case Else
                Console.WriteLine("unknown command: " & w(0))
        End Select
    End Sub

    Private Function ParseKey(name As String) As Keys
        Return [Enum].Parse(GetType(Keys), name, True)
    End Function
End Module

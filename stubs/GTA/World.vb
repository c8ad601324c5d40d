' Stand-in for the game (see README.md): a small in-memory world on flat ground at height 0,
' with the player, peds, vehicles, cameras and the game's state that the script reads and sets.
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms

Namespace GTA

    Public NotInheritable Class Game
        Public Shared Property TimeScale As Single = 1
        Public Shared Property CurrentEpisode As GameEpisode
        ''' <summary>
        ''' FPS is fixed at 50 in this stub, whereas the library reports the game's measured frame
        ''' rate.
        ''' </summary>
        Public Shared Property FPS As Single = 50
        ''' <summary>
        ''' Resolution is fixed at 1280 by 720 in this stub, whereas the library reports the game's
        ''' screen size, which the script uses to scale its drawing when no custom size is set.
        ''' </summary>
        Public Shared Property Resolution As Size = New Size(1280, 720)
        Public Shared Property RadioStation As RadioStation
        Public Shared LocalPlayer As Player
        Public Shared ActiveCamera As Camera
        Public Shared ReadOnly HeldKeys As New HashSet(Of Keys)
        ''' <summary>Game keys pressed during the next tick; the host clears them after it.</summary>
        Public Shared ReadOnly PressedGameKeys As New HashSet(Of GameKey)
        ''' <summary>The draw list of the frame being drawn, and of the last frame drawn.</summary>
        Public Shared DrawList, LastFrame As New List(Of String)

        Public NotInheritable Class Mouse
            Public Shared Movement As PointF
        End Class

        ''' <summary>A new game of the episode: the player alone on foot, nothing else in the world.</summary>
        Public Shared Sub Start(episode As GameEpisode)
            CurrentEpisode = episode
            TimeScale = 1
            ActiveCamera = Nothing
            HeldKeys.Clear()
            PressedGameKeys.Clear()
            World.Objects.Clear()
            LocalPlayer = New Player With {.Character = World.CreatePed(New Model("PLAYER"), New Vector3(100, 100, 0))}
        End Sub

        Public Shared Function isKeyPressed(key As Keys) As Boolean
            Return HeldKeys.Contains(key)
        End Function

        Public Shared Function isGameKeyPressed(key As GameKey) As Boolean
            Return PressedGameKeys.Contains(key)
        End Function

        ''' <summary>A camera 5 units behind the player and 2 above, looking the way the player faces.</summary>
        Public Shared ReadOnly Property DefaultCamera As Camera
            Get
                Dim ped As Ped = LocalPlayer.Character
                Dim facing As New Vector3(-Math.Sin(ped.Heading * Math.PI / 180), Math.Cos(ped.Heading * Math.PI / 180), 0)
                Return New Camera With {.Position = ped.Position - facing * 5 + Vector3.WorldUp * 2, .Direction = facing}
            End Get
        End Property

        Friend Shared Sub Draw(format As String, ParamArray args As Object())
            For i As Integer = 0 To args.Length - 1
                If TypeOf args(i) Is Single OrElse TypeOf args(i) Is Double Then args(i) = Math.Round(CDbl(args(i)), 1)
            Next
            DrawList.Add(String.Format(CultureInfo.InvariantCulture, format, args))
        End Sub
    End Class

    Public NotInheritable Class World
        Public Shared ReadOnly Objects As New List(Of HandleObject)

        Public Shared Function CreatePed(model As Model, position As Vector3) As Ped
            Dim ped As New Ped With {.Model = model, .Position = position}
            Objects.Add(ped)
            Return ped
        End Function

        Public Shared Function CreateVehicle(model As Model, position As Vector3) As Vehicle
            Dim vehicle As New Vehicle With {.Model = model, .Position = position}
            Objects.Add(vehicle)
            Return vehicle
        End Function
    End Class

    Public Class Player
        Public Property Character As Ped
        Public ReadOnly Group As New Group
        Public Property WantedLevel As Integer

        ''' <summary>
        ''' Setting it puts a new ped of that model where the old one stood, out of any vehicle, with
        ''' default clothes and no weapons, as the game does.
        ''' </summary>
        Public Property Model As Model
            Get
                Return Character.Model
            End Get
            Set(value As Model)
                Dim old As Ped = Character
                Character = World.CreatePed(value, old.Position)
                Character.Heading = old.Heading
                old.Delete()
            End Set
        End Property
    End Class

    Public Class Group
        Public ReadOnly Members As New List(Of Ped)
        Public Sub AddMember(ped As Ped, neverLeave As Boolean)
            If Not Members.Contains(ped) Then Members.Add(ped)
        End Sub
    End Class

    Public MustInherit Class HandleObject
        Public Property Model As Model
        Public Overridable Property Position As Vector3
        Public Property Heading As Single
        Public Property Exists As Boolean = True
    End Class

    Public Class Ped
        Inherits HandleObject
        Public Property Health As Integer = 100
        Public Property Armor As Integer
        Public ReadOnly Weapons As New WeaponCollection
        Public ReadOnly Task As New PedTasks
        ''' <summary>Drawable and texture variation of components 0 to 9, prop index of slots 0 to 8.</summary>
        Public ReadOnly Drawables(9), Textures(9), Props(8) As Integer
        Public Property IsMissionCharacter As Boolean
        Private seatedIn As Vehicle
        Private seat As VehicleSeat

        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                Return seatedIn
            End Get
        End Property

        ''' <summary>In a vehicle, the vehicle's; setting it takes the ped out.</summary>
        Public Overrides Property Position As Vector3
            Get
                Return If(seatedIn Is Nothing, MyBase.Position, seatedIn.Position)
            End Get
            Set(value As Vector3)
                LeaveVehicle()
                MyBase.Position = value
            End Set
        End Property

        ''' <summary>Whoever sat in that seat is put out beside the vehicle.</summary>
        Public Sub WarpIntoVehicle(vehicle As Vehicle, seat As VehicleSeat)
            LeaveVehicle()
            Dim occupant As Ped = vehicle.GetPedOnSeat(seat)
            If occupant IsNot Nothing Then occupant.LeaveVehicle()
            vehicle.Seats(seat) = Me
            seatedIn = vehicle
            Me.seat = seat
        End Sub

        Private Sub LeaveVehicle()
            If seatedIn Is Nothing Then Return
            MyBase.Position = seatedIn.Position
            seatedIn.Seats.Remove(seat)
            seatedIn = Nothing
        End Sub

        Public Sub BecomeMissionCharacter()
            IsMissionCharacter = True
        End Sub

        Public Sub ChangeRelationship(group As RelationshipGroup, relationship As Relationship)
            ' The stand-in's peds do not act on one another.
        End Sub

        Public Sub Delete()
            LeaveVehicle()
            Exists = False
            World.Objects.Remove(Me)
        End Sub

        Public Shared Operator =(a As Ped, b As Ped) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(a As Ped, b As Ped) As Boolean
            Return a IsNot b
        End Operator

        Public Overrides Function ToString() As String
            Dim clothes As String = String.Join(" ", Enumerable.Range(0, 10).Select(Function(i) i & ":" & Drawables(i) & "/" & Textures(i)))
            Return String.Format(CultureInfo.InvariantCulture, "{0} at {1} heading {2:0.#} health {3} armor {4} weapon {5} ammo {6} vehicle {7} clothes {8} props {9} task {10}{11}{12}",
                Model, Position, Heading, Health, Armor, Weapons.Current, Weapons(Weapons.Current).Ammo,
                If(seatedIn Is Nothing, "none", seatedIn.Model.ToString() & " seat " & seat.ToString()), clothes, String.Join(",", Props), Task.Current,
                If(IsMissionCharacter, ", mission character", ""), If(Game.LocalPlayer.Group.Members.Contains(Me), ", in the player's group", ""))
        End Function
    End Class

    Public Class PedTasks
        Public Property Current As String = "none"

        Public Sub ClearAll()
            Current = "none"
        End Sub

        Public Sub [GoTo](position As Vector3, ignorePaths As Boolean)
            Current = "walk to " & position.ToString()
        End Sub

        Public Sub RunTo(position As Vector3, ignorePaths As Boolean)
            Current = "run to " & position.ToString()
        End Sub

        Public Sub CruiseWithVehicle(vehicle As Vehicle, speed As Single, obeyTrafficLaws As Boolean)
            Current = String.Format(CultureInfo.InvariantCulture, "cruise in {0} at {1}{2}", vehicle.Model, speed, If(obeyTrafficLaws, " obeying traffic", ""))
        End Sub
    End Class

    Public Class WeaponCollection
        Private ReadOnly slots As New Dictionary(Of Weapon, WeaponSlot)
        Public Property Current As Weapon

        Default Public ReadOnly Property Item(weapon As Weapon) As WeaponSlot
            Get
                If Not slots.ContainsKey(weapon) Then slots(weapon) = New WeaponSlot
                Return slots(weapon)
            End Get
        End Property
    End Class

    Public Class WeaponSlot
        Public Property Ammo As Integer
    End Class

    Public Class Vehicle
        Inherits HandleObject
        Public Property Color As ColorIndex
        Public Property SpecularColor As ColorIndex
        Public Property EngineRunning As Boolean
        Friend ReadOnly Seats As New Dictionary(Of VehicleSeat, Ped)

        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Dim ped As Ped = Nothing
            Seats.TryGetValue(seat, ped)
            Return ped
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "{0} at {1} heading {2:0.#} colors {3}/{4} engine {5}",
                Model, Position, Heading, Color.Index, SpecularColor.Index, If(EngineRunning, "on", "off"))
        End Function
    End Class

    Public Structure ColorIndex
        Public ReadOnly Index As Integer
        Public Sub New(index As Integer)
            Me.Index = index
        End Sub
        Public Shared Widening Operator CType(index As Integer) As ColorIndex
            Return New ColorIndex(index)
        End Operator
    End Structure

    Public Class Camera
        Public Property Position As Vector3
        Public Property Direction As Vector3
        Public Property FOV As Single = 45

        Public Sub Activate()
            Game.ActiveCamera = Me
        End Sub

        Public Sub Deactivate()
            If Game.ActiveCamera Is Me Then Game.ActiveCamera = Nothing
        End Sub
    End Class

    Public Structure Model
        Private Shared ReadOnly names As New Dictionary(Of Integer, String)
        Public ReadOnly Hash As Integer

        ''' <summary>The vehicles of the stand-in world, named so that a saved hash prints by its name.</summary>
        Shared Sub New()
            For Each name As String In {"dukes", "sultan", "banshee", "infernus", "pmp600", "faggio", "hexer", "buffalo"}
                Dim model As New Model(name)
            Next
        End Sub

        Public Sub New(hash As Integer)
            Me.Hash = hash
        End Sub

        ''' <summary>The game's hash of a name: Jenkins' one-at-a-time hash of it in lower case.</summary>
        Public Sub New(name As String)
            Dim h As UInteger
            For Each c As Char In name.ToLowerInvariant()
                h += AscW(c)
                h += h << 10
                h = h Xor (h >> 6)
            Next
            h += h << 3
            h = h Xor (h >> 11)
            h += h << 15
            Hash = CInt(h)
            names(Hash) = name
        End Sub

        Public Shared Widening Operator CType(hash As Integer) As Model
            Return New Model(hash)
        End Operator

        Public Shared Operator =(a As Model, b As Model) As Boolean
            Return a.Hash = b.Hash
        End Operator

        Public Shared Operator <>(a As Model, b As Model) As Boolean
            Return a.Hash <> b.Hash
        End Operator

        Public Overrides Function ToString() As String
            Return If(names.ContainsKey(Hash), names(Hash), Hash.ToString())
        End Function
    End Structure

    Public Structure Vector3
        Private Shared ReadOnly random As New Random
        Public X, Y, Z As Single
        Public Shared ReadOnly Zero As New Vector3(0, 0, 0)
        Public Shared ReadOnly WorldUp As New Vector3(0, 0, 1)
        Public Shared ReadOnly WorldDown As New Vector3(0, 0, -1)

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property Length As Single
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        Public Shared Function Normalize(v As Vector3) As Vector3
            Return v * (1 / v.Length)
        End Function

        Public Function DistanceTo(v As Vector3) As Single
            Return (v - Me).Length
        End Function

        Public Function DistanceTo2D(v As Vector3) As Single
            Return New Vector3(v.X - X, v.Y - Y, 0).Length
        End Function

        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, 0)
        End Function

        ''' <summary>A random point at that distance on the same height.</summary>
        Public Function Around(distance As Single) As Vector3
            Dim angle As Double = random.NextDouble() * 2 * Math.PI
            Return Me + New Vector3(Math.Cos(angle) * distance, Math.Sin(angle) * distance, 0)
        End Function

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(v As Vector3, f As Single) As Vector3
            Return New Vector3(v.X * f, v.Y * f, v.Z * f)
        End Operator

        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure

    Public Enum GameEpisode
        GTAIV = 0
        TLAD = 1
        TBOGT = 2
    End Enum

    Public Enum GameKey
        MoveForward
        MoveBackward
        MoveLeft
        MoveRight
        Attack
        Sprint
        Crouch
        SeekCover
    End Enum

    Public Enum VehicleSeat
        Driver = -1
        RightFront = 0
        LeftRear = 1
        RightRear = 2
    End Enum

    Public Enum Weapon
        Unarmed = 0
        Handgun_Glock = 7
        Handgun_DesertEagle = 9
        Shotgun_Basic = 10
        SMG_Uzi = 12
        Rifle_AK47 = 14
    End Enum

    Public Enum RadioStation
        None = -1
    End Enum

    Public Enum RelationshipGroup
        Player = 0
    End Enum

    Public Enum Relationship
        Respect = 1
    End Enum

End Namespace

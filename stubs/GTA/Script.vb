' Stand-in for the game's .NET scripting host (see README.md): the Script base class with its
' settings file, its events and what the host's loop calls to raise them, and the drawing calls.
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms

Namespace GTA

    Public MustInherit Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown(sender As Object, e As KeyEventArgs)
        Public Event KeyUp(sender As Object, e As KeyEventArgs)
        Public Event PerFrameDrawing(sender As Object, e As GraphicsEventArgs)
        Public Event ConsoleCommand(sender As Object, e As ConsoleEventArgs)

        ''' <summary>scripts\ClassName.ini under the current folder, as the game folder holds it.</summary>
        Public ReadOnly Settings As New SettingsFile(Path.Combine("scripts", Me.GetType().Name & ".ini"))

        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        Public Shared Function Exists(o As HandleObject) As Boolean
            Return o IsNot Nothing AndAlso o.Exists
        End Function

        ''' <summary>The script pauses for ms while the game draws a frame.</summary>
        Public Sub Wait(ms As Integer)
            DrawFrame()
            Threading.Thread.Sleep(ms)
        End Sub

        ' The host's loop:
        Public Sub DoTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
            Game.PressedGameKeys.Clear()
            Game.Mouse.Movement = PointF.Empty
            DrawFrame()
        End Sub

        ''' <summary>
        ''' In this stub, one call raises KeyDown and then KeyUp at once for the same key, so a
        ''' handler never sees a key held across ticks. The game's host raises KeyUp only when the
        ''' key is actually released.
        ''' </summary>
        Public Sub DoKey(key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
            RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub

        Public Sub DrawFrame()
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs)
            Game.LastFrame = Game.DrawList
            Game.DrawList = New List(Of String)
        End Sub
    End Class

    ''' <summary>An INI file: [category] headers and name=value lines; enums are kept as their numbers.</summary>
    Public Class SettingsFile
        Private ReadOnly file As String
        Private ReadOnly data As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Public Sub New(file As String)
            Me.file = file
            If Not IO.File.Exists(file) Then Return
            Dim category As String = ""
            For Each line As String In IO.File.ReadAllLines(file)
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    category = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") Then
                    SetValue(line.Substring(0, line.IndexOf("=")).Trim(), category, line.Substring(line.IndexOf("=") + 1).Trim())
                End If
            Next
        End Sub

        Public Function GetValueString(name As String, category As String, defaultValue As String) As String
            Dim values As Dictionary(Of String, String) = Nothing
            Dim value As String = Nothing
            If data.TryGetValue(category, values) AndAlso values.TryGetValue(name, value) Then Return value
            Return defaultValue
        End Function

        Public Sub SetValue(name As String, category As String, value As Object)
            If Not data.ContainsKey(category) Then data(category) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If TypeOf value Is [Enum] Then value = Convert.ToInt64(value)
            data(category)(name) = Convert.ToString(value, CultureInfo.InvariantCulture)
        End Sub

        Public Sub Save()
            Dim lines As New List(Of String)
            For Each category In data
                lines.Add("[" & category.Key & "]")
                For Each value In category.Value
                    lines.Add(value.Key & "=" & value.Value)
                Next
            Next
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(file)))
            IO.File.WriteAllLines(file, lines)
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys
        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As New Graphics
    End Class

    ''' <summary>Each call is written into the frame's draw list, in screen units, as text.</summary>
    Public Class Graphics
        Public Sub DrawSprite(texture As Texture, x As Single, y As Single, width As Single, height As Single, rotation As Single, color As Color)
            Game.Draw("sprite {0} at {1} {2} size {3} {4} rotation {5} {6}", texture.Name, x, y, width, height, rotation, color.Name)
        End Sub
        Public Sub DrawRectangle(x As Single, y As Single, width As Single, height As Single, color As Color)
            Game.Draw("rectangle at {0} {1} size {2} {3} {4}", x, y, width, height, color.Name)
        End Sub
        Public Sub DrawText(text As String, x As Single, y As Single, color As Color)
            Game.Draw("text ""{0}"" at {1} {2} {3}", text, x, y, color.Name)
        End Sub
    End Class

    Public Class Texture
        Public ReadOnly Name As String
        Public ReadOnly Data As Byte()
        Public Sub New(file As String)
            Data = IO.File.ReadAllBytes(file)
            Name = Path.GetFileName(file)
        End Sub
    End Class

End Namespace

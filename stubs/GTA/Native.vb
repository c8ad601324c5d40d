' Stand-in for the game's natives (see README.md): each native that the script names acts on the
' stand-in world; an unknown name throws.
Namespace GTA.Native

    ''' <summary>A value that a native writes into.</summary>
    Public Class Pointer
        Public Value As Object
        Public Sub New(type As Type)
            Value = Activator.CreateInstance(type)
        End Sub
    End Class

    Public NotInheritable Class [Function]
        Public Shared Sub [Call](name As String, ParamArray args As Object())
            Invoke(name, args)
        End Sub

        Public Shared Function [Call](Of T)(name As String, ParamArray args As Object()) As T
            Return CType(Invoke(name, args), T)
        End Function

        Private Shared Function Invoke(name As String, args As Object()) As Object
            Select Case name
                Case "GET_CHAR_DRAWABLE_VARIATION"
                    Return DirectCast(args(0), Ped).Drawables(args(1))
                Case "GET_CHAR_TEXTURE_VARIATION"
                    Return DirectCast(args(0), Ped).Textures(args(1))
                Case "SET_CHAR_COMPONENT_VARIATION"
                    DirectCast(args(0), Ped).Drawables(args(1)) = args(2)
                    DirectCast(args(0), Ped).Textures(args(1)) = args(3)
                Case "GET_CHAR_PROP_INDEX"
                    DirectCast(args(2), Pointer).Value = DirectCast(args(0), Ped).Props(args(1))
                Case "SET_CHAR_PROP_INDEX"
                    ' A pointer given here stands for the value it holds.
                    DirectCast(args(0), Ped).Props(args(1)) = If(TypeOf args(2) Is Pointer, DirectCast(args(2), Pointer).Value, args(2))
                Case "IS_WANTED_LEVEL_GREATER"
                    Return DirectCast(args(0), Player).WantedLevel > args(1)
                Case "DRAW_RECT"
                    Game.Draw("rect at {0} {1} size {2} {3} color {4} {5} {6} alpha {7}", args)
                Case "PLAY_SOUND_FROM_POSITION", "SET_TIMECYCLE_MODIFIER"
                    ' The stand-in plays no sound and has no picture to tint.
                Case Else
                    Throw New ArgumentException("unknown native " & name)
            End Select
            Return Nothing
        End Function
    End Class

End Namespace

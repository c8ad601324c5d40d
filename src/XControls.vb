''' <summary>
''' The script's controls helper; the script keeps a field of this type and calls no member of it.
''' </summary>
Public Class XControls
End Class

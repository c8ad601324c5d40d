''' <summary>
''' The script's objects helper; the script keeps a field of this type and calls no member of it.
''' </summary>
Public Class ObjectsHandler
End Class

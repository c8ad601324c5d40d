Imports GTA

Public Class Helper
    ''' <summary>
    ''' A saved model hash or a model name gives that model; an empty text gives sDefault.
    ''' </summary>
    Public Shared Function StringToModel(ByVal sModel As String, ByVal sDefault As String) As Model
        Dim hash As Integer
        If Integer.TryParse(sModel, hash) Then
            Return New Model(hash)
        ElseIf sModel.Trim() <> "" Then
            Return New Model(sModel.Trim())
        End If
        Return New Model(sDefault)
    End Function
End Class

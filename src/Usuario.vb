''' <summary>
''' User returned by the service's consulta_usuario: company code, login, password and user type.
''' </summary>
Public Class Usuario
    Public Property cde As String
    Public Property lo As String
    Public Property se As String
    Public Property tpu As String
End Class

''' <summary>
''' Company and user logged in to the web service, handed from FrmLogin to FrmPrincipal and to
''' every post. Senha holds the password already in Base64, as the service expects it.
''' </summary>
Public Class EmpresaClass
    Public Property Codigo As String
    Public Property Usuario As String
    Public Property Senha As String
    Public Property EnderecoWS As String
    Public Property TipoUsuario As String
    Public Property EnviaSaldo As Boolean
End Class

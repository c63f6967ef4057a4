Imports System.Reflection
Imports FirebirdSql.Data.Isql
Imports Newtonsoft.Json.Linq

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every test starts from: a fresh ERP database (stubs/erp/schema.sql), McBancoFB.ini beside
''' the running exe pointing at it and at the web-service stand-in, the stand-in's data emptied, a
''' working folder holding logs/, and the message boxes closed as they open.
''' </summary>
Module Ambiente
    Public Const EnderecoWS As String = "http://localhost:8086/ws/mobile/"
    Public ReadOnly PastaWS As String = Path.Combine(Path.GetTempPath(), "integracao_mobile_ws")
    Public Mensagens As New List(Of String)
    Public conFB As String
    Dim wsIniciado As Boolean
    Dim WithEvents Relogio As Timer

    Sub PreparaAmbiente()
        MyProject.Forms.FrmLogin = Nothing
        MyProject.Forms.FrmPrincipal = Nothing
        Dim banco As String = Path.Combine(Path.GetTempPath(), "im_" & Guid.NewGuid().ToString("N") & ".fdb")
        conFB = "User=SYSDBA;Password=masterkey;Database=" & banco & ";DataSource=localhost;Port=3050;Dialect=3;"
        FbConnection.CreateDatabase(conFB & "Charset=NONE;")
        Using cn As New FbConnection(conFB)
            cn.Open()
            Dim script As New FbScript(File.ReadAllText(Path.Combine(Application.StartupPath, "schema.sql")))
            script.Parse()
            Dim lote As New FbBatchExecution(cn)
            lote.AppendSqlStatements(script)
            lote.Execute()
        End Using
        File.WriteAllLines(Path.Combine(Application.StartupPath, "McBancoFB.ini"), {"HOST=localhost", "LOCAL=" & banco, "TIPO=LOCAL", "USUARIO=SYSDBA", "SENHA=masterkey", "URLWS=" & EnderecoWS})
        If Not wsIniciado Then
            WsMobile.WsMobile.Inicia(EnderecoWS, PastaWS)
            wsIniciado = True
        End If
        For Each d As String In Directory.GetDirectories(PastaWS)
            Directory.Delete(d, True)
        Next
        File.Delete(Path.Combine(PastaWS, "pedidos.json"))
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "im_" & Guid.NewGuid().ToString("N"))).FullName
        Directory.CreateDirectory("logs")
        ' A quit that Application.Exit posted in an earlier test is taken here, or it would close
        ' this test's first message box.
        Application.DoEvents()
        Mensagens.Clear()
        ' MessageBox.Show blocks under Mono: a timer on the test's own thread closes each box and
        ' keeps its text.
        If Relogio IsNot Nothing Then Relogio.Dispose()
        Relogio = New Timer With {.Interval = 50}
        Relogio.Start()
    End Sub

    Private Sub Relogio_Tick(sender As Object, e As EventArgs) Handles Relogio.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType().Name = "MessageBoxForm" Then
                Mensagens.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                f.Close()
            End If
        Next
    End Sub

    ''' <summary>Runs SQL on the test's ERP database; the first column of the first row, if any.</summary>
    Function Sql(comando As String) As Object
        Using cn As New FbConnection(conFB)
            cn.Open()
            Return New FbCommand(comando, cn).ExecuteScalar()
        End Using
    End Function

    ''' <summary>The login window as the program opens it, with user and password typed and Acessar pressed.</summary>
    Sub Entra(usuario As String, senha As String)
        Dim login As FrmLogin = MyProject.Forms.FrmLogin
        login.Show()
        login.txtUsuario.Text = usuario
        login.txtsenha.Text = senha
        login.cmdAcessar.PerformClick()
    End Sub

    ''' <summary>Rows the stand-in service keeps for company 1 under a table name, or Nothing.</summary>
    Function Recebidos(tabela As String) As JArray
        Dim arquivo As String = Path.Combine(PastaWS, "1", tabela & ".json")
        If Not File.Exists(arquivo) Then Return Nothing
        Return JArray.Parse(File.ReadAllText(arquivo))
    End Function
End Module

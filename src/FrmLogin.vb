Imports System.IO
Imports System.Data.OleDb
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Public Class FrmLogin
    ''' <summary>
    ''' Filled only by FrmLogin_Load from the ini lines starting with HOST, LOCA, TIPO, USUARIO and
    ''' SENHA, and then combined into conFB; they are not read anywhere else.
    ''' </summary>
    Dim dbhost As String
    Dim dbLocal As String
    Dim dbtipo As String
    Dim dbusuario As String
    Dim dbsenha As String
    Dim conFB As String
    ''' <summary>
    ''' Default web service address, used unless the ini file has a line starting with URLW. The
    ''' login request is posted to whichever value is set when cmdAcessar is clicked.
    ''' </summary>
    Dim enderecows As String = "https://mobile-ws.example/ws/mobile/"
    ''' <summary>
    ''' Shared between FrmLogin_Load, which fills it from the local user table, and
    ''' cmdAcessar_Click, which overwrites it from the server reply and hands it to FrmPrincipal.
    ''' </summary>
    Dim Empresa As New EmpresaClass
    Private Sub FrmLogin_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim inifile As String = Application.StartupPath & "\McBancoFB.ini"
        If File.Exists(inifile) Then
            Dim sr As New StreamReader(inifile)
            Dim strline As String = sr.ReadLine
            ' In Visual Basic a string compared with Nothing is treated as empty, so a blank line
            ' ends the loop just as end of file does, and any lines after it are ignored.
            Do While strline <> Nothing
                If strline.StartsWith("HOST") Then
                    dbhost = strline.Substring(5)
                ElseIf strline.StartsWith("LOCA") Then
                    dbLocal = strline.Substring(6)
                ElseIf strline.StartsWith("TIPO") Then
                    dbtipo = strline.Substring(5)
                ElseIf strline.StartsWith("URLW") Then
                    enderecows = strline.Substring(6)
                ElseIf strline.StartsWith("USUARIO") Then
                    dbusuario = strline.Substring(8)
                ElseIf strline.StartsWith("SENHA") Then
                    dbsenha = strline.Substring(6)
                End If
                strline = sr.ReadLine

            Loop
            sr.Close()
            ' Only the exact value "LOCAL" forces localhost. Any other value, including a missing
            ' TIPO line, uses dbhost. Port 3050 and dialect 3 are fixed in both strings.
            If dbtipo = "LOCAL" Then
                conFB = "User=" & dbusuario & ";Password=" & dbsenha & ";Database=" & dbLocal & ";DataSource=localhost;Port=3050;Dialect=3;"
            Else
                conFB = "User=" & dbusuario & ";Password=" & dbsenha & ";Database=" & dbLocal & ";DataSource=" & dbhost & ";Port=3050;Dialect=3;"
            End If
        Else
            MessageBox.Show("Nao foi localizado o arquivo de configuração de base de dados", "ABC Integração", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Returning here skips VerificaBanco and the user lookup, so conFB stays unset and
            ' both text boxes stay empty.
            Exit Sub
        End If
        ' Must run before the SELECT below, because it creates MOBILE_TBL_USUARIO_WS when that
        ' table is missing.
        VerificaBanco()
        'Carrega banco de dados
        Dim cn As New FirebirdSql.Data.FirebirdClient.FbConnection(conFB)
        cn.Open()
        Dim sql As String = " SELECT * FROM MOBILE_TBL_USUARIO_WS "

        Dim cmd As New FirebirdSql.Data.FirebirdClient.FbCommand(sql, cn)
        Dim dr As FirebirdSql.Data.FirebirdClient.FbDataReader
        Try
            dr = cmd.ExecuteReader

            ' Only the first row is read. On an empty table Read returns False, so reading
            ' COD_EMPRESA throws, the empty Catch swallows it, and the user must type both fields.
            dr.Read()
            Empresa.Codigo = dr("COD_EMPRESA")
            Empresa.Usuario = dr("USUARIO")
            ' The table holds the plain server value (see cmdAcessar_Click), so it is
            ' Base64-encoded here to match the form that cmdAcessar_Click sends.
            Dim bytes = Encoding.UTF8.GetBytes(dr("SENHA"))
            Empresa.Senha = Convert.ToBase64String(bytes)
            Empresa.EnderecoWS = enderecows
            ' This exact mask is the signal cmdAcessar_Click uses to keep the stored Empresa.Senha
            ' instead of re-encoding the text box.
            txtsenha.Text = "*******"
            txtUsuario.Text = Empresa.Usuario
        Catch ex As Exception

        End Try
        cn.Close()
       
    End Sub
    ''' <summary>
    ''' Brings the database schema up to date by checking the system tables for each object and
    ''' running the matching ScriptsAtualizar script only when the count is 0. UPD_MC03PRO is the
    ''' exception and runs on every call.
    ''' </summary>
    Sub VerificaBanco()
        Dim scripts As New ScriptsAtualizar
        Dim existetab As Boolean = False
        Dim fb As FirebirdSql.Data.FirebirdClient.FbConnection
        fb = New FirebirdSql.Data.FirebirdClient.FbConnection(conFB)
        fb.Open()
        Dim cmd As FirebirdSql.Data.FirebirdClient.FbCommand
        cmd = New FirebirdSql.Data.FirebirdClient.FbCommand("select count(rdb$relation_name) CONTADOR from rdb$relations where rdb$relation_name ='MOBILE_TBL_ATUALIZA_PED'", fb)

        Dim dr As FirebirdSql.Data.FirebirdClient.FbDataReader = cmd.ExecuteReader
        dr.Read()

        ' A count of 0 means the table does not exist yet. The generator, table and trigger
        ' scripts then run in that order on the same connection.
        If dr("CONTADOR") = 0 Then
            cmd = New FirebirdSql.Data.FirebirdClient.FbCommand(scripts.CRT_GEN_ATUALIZA, fb)
            cmd.ExecuteNonQuery()
            cmd = New FirebirdSql.Data.FirebirdClient.FbCommand(scripts.CRT_TBL_ATUALIZA, fb)
            cmd.ExecuteNonQuery()
            cmd = New FirebirdSql.Data.FirebirdClient.FbCommand(scripts.CRT_TGR_ATUALIZA, fb)
            cmd.ExecuteNonQuery()
        End If

        Dim cmd_campo As FirebirdSql.Data.FirebirdClient.FbCommand
        ' The field name is matched in any table, because no relation name is filtered. A column
        ' with this name anywhere in the database counts as present.
        cmd_campo = New FirebirdSql.Data.FirebirdClient.FbCommand("select count(*) CONTADOR from rdb$relation_fields where RDB$FIELD_NAME ='AN130_PEDIDO_PALM'", fb)

        Dim dr_campo As FirebirdSql.Data.FirebirdClient.FbDataReader = cmd_campo.ExecuteReader
        dr_campo.Read()

        If dr_campo("CONTADOR") = 0 Then
            cmd = New FirebirdSql.Data.FirebirdClient.FbCommand(scripts.ATL_MC130_PREVENDA, fb)
            cmd.ExecuteNonQuery()
        End If
        'atualiza tabela produto
        cmd = New FirebirdSql.Data.FirebirdClient.FbCommand(scripts.UPD_MC03PRO, fb)
        cmd.ExecuteNonQuery()

        'Cria tabela usuario_ws
        cmd = New FirebirdSql.Data.FirebirdClient.FbCommand("select count(rdb$relation_name) CONTADOR from rdb$relations where rdb$relation_name ='MOBILE_TBL_USUARIO_WS'", fb)

        Dim dr_usuario As FirebirdSql.Data.FirebirdClient.FbDataReader = cmd.ExecuteReader
        dr_usuario.Read()

        If dr_usuario("CONTADOR") = 0 Then
            cmd = New FirebirdSql.Data.FirebirdClient.FbCommand(scripts.CRT_TBL_USUARIO_WS, fb)
            cmd.ExecuteNonQuery()
        End If

        ' This is the same any-table field check as above, used for the column that ATL_MC04REP
        ' adds.
        cmd = New FirebirdSql.Data.FirebirdClient.FbCommand("select count(*) CONTADOR from rdb$relation_fields where RDB$FIELD_NAME ='AC04_TIPO_PRECO'", fb)

        Dim dr_camp As FirebirdSql.Data.FirebirdClient.FbDataReader = cmd.ExecuteReader
        dr_camp.Read()

        If dr_camp("CONTADOR") = 0 Then
            cmd = New FirebirdSql.Data.FirebirdClient.FbCommand(scripts.ATL_MC04REP, fb)
            cmd.ExecuteNonQuery()
        End If
        fb.Close()
    End Sub

    Private Sub CmdCancelar_Click(sender As Object, e As EventArgs) Handles CmdCancelar.Click
        Application.Exit()
    End Sub

    Private Sub cmdAcessar_Click(sender As Object, e As EventArgs) Handles cmdAcessar.Click
       
        If txtUsuario.Text = "" Or txtsenha.Text = "" Then
            MessageBox.Show("O Campo de senha e/ou Usuario não podem estar vazios", "ABC Integração Mobile", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        Else
        End If
        ' Example: typing "abc" gives the UTF-8 bytes 61 62 63, which become "YWJj". If the mask
        ' is left unchanged, the value loaded in FrmLogin_Load is reused.
        If txtsenha.Text <> "*******" Then
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(txtsenha.Text)
            Empresa.Senha = Convert.ToBase64String(bytes)
        End If
        Empresa.Usuario = txtUsuario.Text
        Empresa.EnderecoWS = enderecows

        Dim _httpRequest As System.Net.HttpWebRequest
        Dim _httpResponse As System.Net.WebResponse

        ' UrlEncode is needed because Base64 output can contain '+', '/' and '=', which would
        ' otherwise break the form-encoded body.
        Dim str As String = "usuario=" & System.Net.WebUtility.UrlEncode(Empresa.Usuario)
        str = str & "&senha=" & System.Net.WebUtility.UrlEncode(Empresa.Senha)
        str = str & "&funcao=consulta_usuario"
        _httpRequest = System.Net.WebRequest.CreateHttp(enderecows)
        _httpRequest.Method = "POST"
        _httpRequest.ContentType = "application/x-www-form-urlencoded"
        ' ContentLength must equal the number of bytes written below, so it is taken from the same
        ' UTF-8 encoding of str.
        _httpRequest.ContentLength = System.Text.Encoding.UTF8.GetBytes(str).Length
        Dim _byteData As Byte() = System.Text.Encoding.UTF8.GetBytes(str)
        Try
            Dim _reqStream As IO.Stream = _httpRequest.GetRequestStream()
            _reqStream.Write(_byteData, 0, _byteData.Length)
            _reqStream.Close()
        Catch ex As Exception
            ' A failure to connect or send the request closes the whole application rather than
            ' returning to the form.
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "ABC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Sub
        End Try

        Try
            _httpResponse = _httpRequest.GetResponse()
            Dim _reader As New System.IO.StreamReader(_httpResponse.GetResponseStream())
            Dim JSONRESULT As String = _reader.ReadToEnd()
            _reader.Close()


            ' Any reply containing "cn" is deserialized as a Usuario. Any other reply is shown
            ' verbatim as the error text.
            If JSONRESULT.Contains("cn") Then ' Verifica se realmente trata-se de Json

                Dim usuario As Usuario = JsonConvert.DeserializeObject(Of Usuario)(JSONRESULT)
                Dim cn_local As New FirebirdSql.Data.FirebirdClient.FbConnection(conFB)
                cn_local.Open()
                Dim strsql As String
                ' Deleting every row before the insert keeps at most one user row, which is the
                ' one FrmLogin_Load reads on the next start.
                strsql = "DELETE FROM MOBILE_TBL_USUARIO_WS "
                Dim cmd_local As New FirebirdSql.Data.FirebirdClient.FbCommand(strsql, cn_local)
                cmd_local.ExecuteNonQuery()

                strsql = "INSERT INTO MOBILE_TBL_USUARIO_WS(COD_EMPRESA,USUARIO,SENHA,TP_USUARIO)VALUES(@COD_EMPRESA,@USUARIO,@SENHA,@TP_USUARIO)"
                Empresa.Codigo = usuario.cde
                Empresa.Usuario = usuario.lo
                Empresa.TipoUsuario = usuario.tpu
                ' Empresa.Senha gets the encoded value, while the row stores the raw usuario.se.
                ' FrmLogin_Load encodes it again, so both paths produce the same form.
                Dim bytes = System.Text.Encoding.UTF8.GetBytes(usuario.se)
                Empresa.Senha = Convert.ToBase64String(bytes)
                cmd_local = New FirebirdSql.Data.FirebirdClient.FbCommand(strsql, cn_local)
                cmd_local.Parameters.AddWithValue("@COD_EMPRESA", usuario.cde)
                cmd_local.Parameters.AddWithValue("@USUARIO", usuario.lo)
                cmd_local.Parameters.AddWithValue("@SENHA", usuario.se)
                cmd_local.Parameters.AddWithValue("@TP_USUARIO", usuario.tpu)
                cmd_local.ExecuteNonQuery()
                cn_local.Close()
                ' Both values are set on FrmPrincipal before Show so that the main form opens with
                ' the connection and logged-in user. The login form is hidden, not closed.
                FrmPrincipal.conFB = conFB
                FrmPrincipal.Empresa = Empresa
                FrmPrincipal.Show()
                Me.Hide()

            Else

                MessageBox.Show(JSONRESULT, "ABC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If




        Catch ex As Exception

            ' Errors from the response, the JSON parsing or the local database are reported here,
            ' and the login form stays open for another attempt.
            MessageBox.Show(ex.Message, "ABC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub


    Private Sub txtsenha_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtsenha.KeyPress
        ' Pressing Enter in the password box runs the same path as clicking cmdAcessar, including
        ' its empty-field check.
        If e.KeyChar = Chr(Keys.Enter) Then
            cmdAcessar.PerformClick()
        End If
    End Sub
End Class

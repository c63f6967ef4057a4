' Synchronizes a local Firebird database with a remote web service at Empresa.EnderecoWS. Every
' server call builds an application/x-www-form-urlencoded body with the company's user, password
' and code, plus a "funcao" name that selects the server operation, and POSTs it with
' HttpWebRequest. The upload methods add a "json" field built by a Funcoes.gera* helper from the
' connection string in conFB. EnviaDados runs the uploads in a fixed sequence and can clear the
' server data first, while CarregaPedidos downloads orders into the database. Both button handlers
' first check the credentials with Funcoes.TestaUsuario, so Empresa and conFB must hold values
' before either button is clicked.
Imports FirebirdSql.Data.FirebirdClient
Imports System.Text
Imports Newtonsoft.Json

Public Class FrmPrincipal
    ''' <summary>
    ''' Shared state read by nearly every method: credentials, company code, service URL and user
    ''' type, which the code compares against "vf" and "co". It is public so the code that creates
    ''' the form can fill it before the form loads.
    ''' </summary>
    Public Empresa As New EmpresaClass
    ''' <summary>
    ''' Firebird connection string, passed to every Funcoes generator and used by CarregaPedidos for
    ''' its own connection. The form never assigns it, so it must be set from outside before any
    ''' sync runs.
    ''' </summary>
    Public conFB As String

    ''' <summary>
    ''' The button stays disabled for the whole download, which runs on the UI thread, so a second
    ''' click cannot start an overlapping run before CarregaPedidos returns.
    ''' </summary>
    Private Sub btnBaixaPedidos_Click(sender As Object, e As EventArgs) Handles btnBaixaPedidos.Click
        btnBaixaPedidos.Enabled = False
        ' Cleared so that the history CarregaPedidos saves at the end holds only this run's
        ' messages.
        txtResultado.Text = ""
        ' The check passes only on the exact string "ok". Any other result skips the download
        ' without a message here.
        If Funcoes.TestaUsuario(Empresa) = "ok" Then
            CarregaPedidos()
        End If
        btnBaixaPedidos.Enabled = True
    End Sub
    Private Function CadastraCondicoes()
        Dim post_Data As String = "usuario=" & System.Net.WebUtility.UrlEncode(Empresa.Usuario)
        post_Data += "&senha=" & System.Net.WebUtility.UrlEncode(Empresa.Senha)
        post_Data += "&cod_empresa=" & Empresa.Codigo
        post_Data += "&funcao=" & "cadastra_formas_pagamento"
        ' Every value is URL-encoded, so the server decodes the JSON exactly as geraCondicoes
        ' returns it.
        post_Data += "&json=" & System.Net.WebUtility.UrlEncode(Funcoes.geraCondicoes(conFB, Empresa.Codigo))
        Dim post_Stream As Byte() = Encoding.UTF8.GetBytes(post_Data)
        ' Each upload method from here on has no declared return type, so it returns Object: "ok"
        ' once the server has replied, or Nothing if the connection fails. No caller in this form
        ' reads the result.
        Dim post_Request As System.Net.HttpWebRequest
        Dim post_Response As System.Net.WebResponse
        post_Request = System.Net.WebRequest.CreateHttp(Empresa.EnderecoWS)
        post_Request.Method = "POST"
        post_Request.ContentType = "application/x-www-form-urlencoded"
        ' This must be the UTF-8 byte count, not post_Data.Length. Empresa.Codigo is not
        ' URL-encoded, so a character such as "ç" in it would count as 1 character but 2 bytes.
        post_Request.ContentLength = Encoding.UTF8.GetBytes(post_Data).Length
        ' Only opening and writing the request stream are guarded, and this is where a failure to
        ' reach the server shows up. A failure in GetResponse further down is not caught here.
        Try
            Dim post_ReqStream As IO.Stream = post_Request.GetRequestStream()
            post_ReqStream.Write(post_Stream, 0, post_Stream.Length)
            post_ReqStream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "CYNOVIA Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Application.Exit only asks the application to close and then returns, so Exit
            ' Function is still needed to keep GetResponse from running on a request whose body
            ' was never written.
            Application.Exit()
            Exit Function
        End Try
        ' GetResponse completes the request and waits for the server's reply. The reply body is
        ' never read, so the reply text has no effect on the "ok" returned.
        post_Response = post_Request.GetResponse
        Dim post_respStream As IO.StreamReader = New IO.StreamReader(post_Response.GetResponseStream)
        post_respStream.Close()
        ' Abort ends the request and releases its connection once the reply has been received.
        post_Request.Abort()
        Return "ok"
    End Function
    ''' <summary>
    ''' Uploads the JSON from geraDuplicatas under "cadastra_duplicatas", using the same request,
    ''' failure and return handling as CadastraCondicoes.
    ''' </summary>
    Private Function CadastraDuplicatas()
        Dim post_Data As String = "usuario=" & System.Net.WebUtility.UrlEncode(Empresa.Usuario)
        post_Data += "&senha=" & System.Net.WebUtility.UrlEncode(Empresa.Senha)
        post_Data += "&cod_empresa=" & Empresa.Codigo
        post_Data += "&funcao=" & "cadastra_duplicatas"
        post_Data += "&json=" & System.Net.WebUtility.UrlEncode(Funcoes.geraDuplicatas(conFB, Empresa.Codigo))
        Dim post_Stream As Byte() = Encoding.UTF8.GetBytes(post_Data)
        Dim post_Request As System.Net.HttpWebRequest
        Dim post_Response As System.Net.WebResponse
        post_Request = System.Net.WebRequest.CreateHttp(Empresa.EnderecoWS)
        post_Request.Method = "POST"
        post_Request.ContentType = "application/x-www-form-urlencoded"
        post_Request.ContentLength = Encoding.UTF8.GetBytes(post_Data).Length
        Try
            Dim post_ReqStream As IO.Stream = post_Request.GetRequestStream()
            post_ReqStream.Write(post_Stream, 0, post_Stream.Length)
            post_ReqStream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "CYNOVIA Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Function
        End Try
        post_Response = post_Request.GetResponse
        Dim post_respStream As IO.StreamReader = New IO.StreamReader(post_Response.GetResponseStream)
        post_respStream.Close()
        post_Request.Abort()
        Return "ok"
    End Function
    ''' <summary>
    ''' Uploads the JSON from geraRotas under "cadastra_rotas", using the same pattern as the other
    ''' uploads.
    ''' </summary>
    Private Function CadastraRotas()
        Dim post_Data As String = "usuario=" & System.Net.WebUtility.UrlEncode(Empresa.Usuario)
        post_Data += "&senha=" & System.Net.WebUtility.UrlEncode(Empresa.Senha)
        post_Data += "&cod_empresa=" & Empresa.Codigo
        post_Data += "&funcao=" & "cadastra_rotas"
        post_Data += "&json=" & System.Net.WebUtility.UrlEncode(Funcoes.geraRotas(conFB, Empresa.Codigo))
        Dim post_Stream As Byte() = Encoding.UTF8.GetBytes(post_Data)
        Dim post_Request As System.Net.HttpWebRequest
        Dim post_Response As System.Net.WebResponse
        post_Request = System.Net.WebRequest.CreateHttp(Empresa.EnderecoWS)
        post_Request.Method = "POST"
        post_Request.ContentType = "application/x-www-form-urlencoded"
        post_Request.ContentLength = Encoding.UTF8.GetBytes(post_Data).Length
        Try
            Dim post_ReqStream As IO.Stream = post_Request.GetRequestStream()
            post_ReqStream.Write(post_Stream, 0, post_Stream.Length)
            post_ReqStream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "CYNOVIA Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Function
        End Try
        post_Response = post_Request.GetResponse
        Dim post_respStream As IO.StreamReader = New IO.StreamReader(post_Response.GetResponseStream)
        post_respStream.Close()
        post_Request.Abort()
        Return "ok"
    End Function
    ''' <summary>
    ''' Unlike the other uploads, this one reads the server's reply. Any reply that is not exactly
    ''' "ok" is shown to the user, but the method still returns "ok", so EnviaDados goes on with the
    ''' next step.
    ''' </summary>
    Private Function CadastraVendedores()
        Dim post_Data As String = "usuario=" & System.Net.WebUtility.UrlEncode(Empresa.Usuario)
        post_Data += "&senha=" & System.Net.WebUtility.UrlEncode(Empresa.Senha)
        post_Data += "&cod_empresa=" & Empresa.Codigo
        post_Data += "&funcao=" & "cadastra_vendedor"
        post_Data += "&json=" & System.Net.WebUtility.UrlEncode(Funcoes.geraVendedores(conFB, Empresa.Codigo))
        Dim post_Stream As Byte() = Encoding.UTF8.GetBytes(post_Data)
        Dim post_Request As System.Net.HttpWebRequest
        Dim post_Response As System.Net.WebResponse
        post_Request = System.Net.WebRequest.CreateHttp(Empresa.EnderecoWS)
        post_Request.Method = "POST"
        post_Request.ContentType = "application/x-www-form-urlencoded"
        post_Request.ContentLength = Encoding.UTF8.GetBytes(post_Data).Length
        Try
            Dim post_ReqStream As IO.Stream = post_Request.GetRequestStream()
            post_ReqStream.Write(post_Stream, 0, post_Stream.Length)
            post_ReqStream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "CYNOVIA Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Function
        End Try
        post_Response = post_Request.GetResponse
        Dim post_respStream As IO.StreamReader = New IO.StreamReader(post_Response.GetResponseStream)
        Dim verifica As String = post_respStream.ReadToEnd()
        ' The comparison is exact and case-sensitive, so a reply of "OK" or "ok" followed by a
        ' newline is also shown as a message.
        If verifica <> "ok" Then
            MessageBox.Show(verifica)
        End If
        post_respStream.Close()
        post_Request.Abort()
        Return "ok"
    End Function
    ''' <summary>
    ''' Uploads unit records under "cadastra_un". The response is closed directly instead of through
    ''' a StreamReader, and the return behaviour is the same as the other uploads.
    ''' </summary>
    Private Function CadastraUn()
        Dim post_Data As String = "usuario=" & System.Net.WebUtility.UrlEncode(Empresa.Usuario)
        post_Data += "&senha=" & System.Net.WebUtility.UrlEncode(Empresa.Senha)
        post_Data += "&cod_empresa=" & Empresa.Codigo
        post_Data += "&funcao=" & "cadastra_un"
        post_Data += "&json=" & System.Net.WebUtility.UrlEncode(Funcoes.geraUnidades(conFB, Empresa.Codigo))
        Dim post_Stream As Byte() = Encoding.UTF8.GetBytes(post_Data)
        Dim post_Request As System.Net.HttpWebRequest
        Dim post_Response As System.Net.WebResponse
        post_Request = System.Net.WebRequest.CreateHttp(Empresa.EnderecoWS)
        post_Request.Method = "POST"
        post_Request.ContentType = "application/x-www-form-urlencoded"
        post_Request.ContentLength = Encoding.UTF8.GetBytes(post_Data).Length
        Try
            Dim post_ReqStream As IO.Stream = post_Request.GetRequestStream()
            post_ReqStream.Write(post_Stream, 0, post_Stream.Length)
            post_ReqStream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "CYNOVIA Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Function
        End Try
        post_Response = post_Request.GetResponse
        post_Response.Close()
        post_Request.Abort()
        Return "ok"
    End Function
    ''' <summary>
    ''' Uploads groups under "cadastra_grupo". The reply is read to the end before closing, but its
    ''' content does not change the result.
    ''' </summary>
    Private Function CadastraGrupos()
        Dim post_Data As String = "usuario=" & System.Net.WebUtility.UrlEncode(Empresa.Usuario)
        post_Data += "&senha=" & System.Net.WebUtility.UrlEncode(Empresa.Senha)
        post_Data += "&cod_empresa=" & Empresa.Codigo
        post_Data += "&funcao=" & "cadastra_grupo"
        post_Data += "&json=" & System.Net.WebUtility.UrlEncode(Funcoes.geraGrupos(conFB, Empresa.Codigo))
        Dim post_Stream As Byte() = Encoding.UTF8.GetBytes(post_Data)
        Dim post_Request As System.Net.HttpWebRequest
        Dim post_Response As System.Net.WebResponse
        post_Request = System.Net.WebRequest.CreateHttp(Empresa.EnderecoWS)
        post_Request.Method = "POST"
        post_Request.ContentType = "application/x-www-form-urlencoded"
        post_Request.ContentLength = Encoding.UTF8.GetBytes(post_Data).Length
        Try
            Dim post_ReqStream As IO.Stream = post_Request.GetRequestStream()
            post_ReqStream.Write(post_Stream, 0, post_Stream.Length)
            post_ReqStream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "CYNOVIA Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Function
        End Try
        post_Response = post_Request.GetResponse
        Dim post_respStream As IO.StreamReader = New IO.StreamReader(post_Response.GetResponseStream)
        Dim status As String = post_respStream.ReadToEnd()
        post_respStream.Close()
        post_Request.Abort()
        Return "ok"
    End Function
    ''' <summary>
    ''' Declared Boolean, unlike the others. It returns True once the server has replied. On a
    ''' connection failure, Exit Function returns the default value, False.
    ''' </summary>
    Private Function CadastraSubGrupo() As Boolean
        Dim post_Data As String = "usuario=" & System.Net.WebUtility.UrlEncode(Empresa.Usuario)
        post_Data += "&senha=" & System.Net.WebUtility.UrlEncode(Empresa.Senha)
        post_Data += "&cod_empresa=" & Empresa.Codigo
        post_Data += "&funcao=" & "cadastra_subgrupo"
        post_Data += "&json=" & System.Net.WebUtility.UrlEncode(Funcoes.geraSubGrupos(conFB, Empresa.Codigo))
        Dim post_Stream As Byte() = Encoding.UTF8.GetBytes(post_Data)
        Dim post_Request As System.Net.HttpWebRequest
        Dim post_Response As System.Net.WebResponse
        post_Request = System.Net.WebRequest.CreateHttp(Empresa.EnderecoWS)
        post_Request.Method = "POST"
        post_Request.ContentType = "application/x-www-form-urlencoded"
        post_Request.ContentLength = Encoding.UTF8.GetBytes(post_Data).Length
        Try
            Dim post_ReqStream As IO.Stream = post_Request.GetRequestStream()
            post_ReqStream.Write(post_Stream, 0, post_Stream.Length)
            post_ReqStream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "CYNOVIA Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Function
        End Try
        post_Response = post_Request.GetResponse
        post_Request.Abort()
        Return True
    End Function

    ''' <summary>
    ''' Runs the uploads in this order: optional server cleanup, sellers, units, groups, subgroups,
    ''' payment terms, duplicates, routes, products and clients. The seller, payment-term,
    ''' duplicate, route and client steps run only for user type "vf". Each step writes its label,
    ''' runs the upload, then writes "OK!" whatever the upload returned.
    ''' </summary>
    Public Function EnviaDados()
        ' A full load first wipes the company's data on the server through LimpaDados. The same
        ' flag is then passed to CadastraProdutos and CadastraClientes.
        If chkCargaCompleta.Checked Then
            LimpaDados()
        End If
        txtStatusEnvio.Text = "Conectando com o Servidor..." & vbNewLine & vbNewLine
        ' Only "vf" users get these extra steps. Any other TipoUsuario value, "co" included, sends
        ' only units, groups, subgroups and products.
        If Empresa.TipoUsuario = "vf" Then
            txtStatusEnvio.Text += "Enviando Vendedores... "
            ' The work runs on the UI thread, so without Refresh the text box would not repaint
            ' until the whole sequence had finished.
            txtStatusEnvio.Refresh()
            CadastraVendedores()
            txtStatusEnvio.Text += "OK!" & vbNewLine
            txtStatusEnvio.Refresh()
        End If
        txtStatusEnvio.Text += "Enviando Cadastro de Unidades... "
        txtStatusEnvio.Refresh()
        CadastraUn()
        txtStatusEnvio.Text += "OK!" & vbNewLine
        txtStatusEnvio.Refresh()
        txtStatusEnvio.Text += "Enviando Grupos... "
        txtStatusEnvio.Refresh()
        CadastraGrupos()
        txtStatusEnvio.Text += "OK!" & vbNewLine
        txtStatusEnvio.Refresh()
        txtStatusEnvio.Text += "Enviando SubGrupos... "
        txtStatusEnvio.Refresh()
        CadastraSubGrupo()
        txtStatusEnvio.Text += "OK!" & vbNewLine
        txtStatusEnvio.Refresh()
        If Empresa.TipoUsuario = "vf" Then
            txtStatusEnvio.Text += "Enviando Condiçoes de pagamento... "
            txtStatusEnvio.Refresh()
            CadastraCondicoes()
            txtStatusEnvio.Text += "OK!" & vbNewLine
            txtStatusEnvio.Refresh()
            txtStatusEnvio.Text += "Enviando Duplicatas... "
            txtStatusEnvio.Refresh()
            CadastraDuplicatas()
            txtStatusEnvio.Text += "OK!" & vbNewLine
            txtStatusEnvio.Refresh()
            txtStatusEnvio.Text += "Enviando Rotas... "
            txtStatusEnvio.Refresh()
            CadastraRotas()
            txtStatusEnvio.Text += "OK!" & vbNewLine
            txtStatusEnvio.Refresh()
        End If
        txtStatusEnvio.Text += "Enviando Cadastro de Produtos... "
        txtStatusEnvio.Refresh()
        ' Products and clients get the company, connection, full-load flag and service URL as
        ' arguments, while the methods above read these values from the form's fields.
        CadastraProdutos(Empresa, conFB, chkCargaCompleta.Checked, Empresa.EnderecoWS)
        txtStatusEnvio.Text += "OK!" & vbNewLine
        txtStatusEnvio.Refresh()
        If Empresa.TipoUsuario = "vf" Then
            txtStatusEnvio.Text += "Enviando Cadastro de Clientes... "
            txtStatusEnvio.Refresh()
            CadastraClientes(Empresa, conFB, chkCargaCompleta.Checked, Empresa.EnderecoWS)
            txtStatusEnvio.Text += "OK!" & vbNewLine & vbNewLine
        End If
        txtStatusEnvio.Text += "Dados Enviados com Sucesso!!!" & vbNewLine
        txtStatusEnvio.Refresh()
        ' Returns True as Object. The step results are not combined, so the result does not show
        ' whether each step succeeded.
        Return True
    End Function
    ''' <summary>
    ''' Works in two phases. First, each local row in MOBILE_TBL_ATUALIZA_PED still marked ENVIADO =
    ''' 'N' has its JSON passed to Atualiza_pedidos with True. Then it asks the server for pending
    ''' orders with "consulta_pedido", saves any it gets with GravaPedido, and reports the saved
    ''' order numbers back through Atualiza_pedidos with False.
    ''' </summary>
    Private Function CarregaPedidos()
        Dim Sql As String = "Select JSON from MOBILE_TBL_ATUALIZA_PED WHERE ENVIADO = 'N'"
        Dim con As New FbConnection(conFB)
        con.Open()
        Dim cmd As New FbCommand(Sql, con)
        Dim reader As FbDataReader = cmd.ExecuteReader()
        ' The reader stays open on this connection while Atualiza_pedidos runs for each row. The
        ' connection is closed only after the last row.
        While reader.Read()
            Atualiza_pedidos(conFB, Empresa, CStr(reader("JSON")), True)
        End While
        con.Close()
        Dim post_Data As String = "usuario=" & System.Net.WebUtility.UrlEncode(Empresa.Usuario)
        post_Data += "&senha=" & System.Net.WebUtility.UrlEncode(Empresa.Senha)
        post_Data += "&cod_empresa=" & Empresa.Codigo
        ' No json field is sent. The server identifies the pending orders from the company code
        ' alone.
        post_Data += "&funcao=" & "consulta_pedido"
        Dim dados As String
        Dim post_Stream As Byte() = Encoding.UTF8.GetBytes(post_Data)
        Dim post_Request As System.Net.HttpWebRequest
        Dim post_Response As System.Net.WebResponse
        post_Request = System.Net.WebRequest.CreateHttp(Empresa.EnderecoWS)
        post_Request.Method = "POST"
        post_Request.ContentType = "application/x-www-form-urlencoded"
        post_Request.ContentLength = Encoding.UTF8.GetBytes(post_Data).Length
        Try
            Dim post_ReqStream As IO.Stream = post_Request.GetRequestStream()
            post_ReqStream.Write(post_Stream, 0, post_Stream.Length)
            post_ReqStream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "CYNOVIA Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Function
        End Try
        post_Response = post_Request.GetResponse
        Dim post_respStream As IO.StreamReader = New IO.StreamReader(post_Response.GetResponseStream)
        dados = post_respStream.ReadToEnd
        post_respStream.Close()
        ' An exact match with the JSON literal null means there is nothing to download. Any other
        ' reply is handed to GravaPedido as order data.
        If dados = "null" Then
            MessageBox.Show("Não Localizado pedidos a serem descarregados!", "CYNOVIA Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtResultado.AppendText("Não Localizado pedidos a serem descarregados!")
        Else
            Dim num_pedidos As String = ""
            ' GravaPedido's result is passed on as-is, so whatever it returns becomes the payload
            ' Atualiza_pedidos receives in its False mode.
            num_pedidos = GravaPedido(conFB, Empresa.Codigo, dados)
            Atualiza_pedidos(conFB, Empresa, num_pedidos, False)
        End If
        ' Runs in both branches, after the "no orders" message or after the orders are saved, so
        ' each completed download leaves a history entry.
        SalvaHistorico(txtResultado.Text)
        Return "ok"
    End Function

    ''' <summary>
    ''' Uses the same guard as the download button: the button is disabled during the run and
    ''' uploads happen only after TestaUsuario returns "ok".
    ''' </summary>
    Private Sub btnEnviaDados_Click(sender As Object, e As EventArgs) Handles btnEnviaDados.Click
        btnEnviaDados.Enabled = False
        If Funcoes.TestaUsuario(Empresa) = "ok" Then
            EnviaDados()
        End If
        btnEnviaDados.Enabled = True
    End Sub
    ''' <summary>
    ''' Sends "limpa_dados" with no json field. EnviaDados calls it only for a full load, before any
    ''' upload, so the steps that follow refill the server from an empty state.
    ''' </summary>
    Private Function LimpaDados()
        Dim post_Data As String = "usuario=" & System.Net.WebUtility.UrlEncode(Empresa.Usuario)
        post_Data += "&senha=" & System.Net.WebUtility.UrlEncode(Empresa.Senha)
        post_Data += "&cod_empresa=" & Empresa.Codigo
        post_Data += "&funcao=" & "limpa_dados"
        Dim post_Stream As Byte() = Encoding.UTF8.GetBytes(post_Data)
        Dim post_Request As System.Net.HttpWebRequest
        Dim post_Response As System.Net.WebResponse
        post_Request = System.Net.WebRequest.CreateHttp(Empresa.EnderecoWS)
        post_Request.Method = "POST"
        post_Request.ContentType = "application/x-www-form-urlencoded"
        post_Request.ContentLength = Encoding.UTF8.GetBytes(post_Data).Length
        Try
            Dim post_ReqStream As IO.Stream = post_Request.GetRequestStream()
            post_ReqStream.Write(post_Stream, 0, post_Stream.Length)
            post_ReqStream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "CYNOVIA Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Function
        End Try
        post_Response = post_Request.GetResponse
        Dim post_respStream As IO.StreamReader = New IO.StreamReader(post_Response.GetResponseStream)
        post_respStream.Close()
        post_Request.Abort()
        Return "ok"
    End Function

    Private Sub FrmPrincipal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' This runs once, when the form loads, so Empresa.TipoUsuario must already be set by then.
        ' For "co" users the receiving tab is removed and cannot come back without reopening the
        ' form.
        If Empresa.TipoUsuario = "co" Then
            TabGeral.TabPages.Remove(tabRecebimento)
        End If
    End Sub


    Private Sub FrmPrincipal_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        ' Closing this form ends the whole application, even when it was opened from another form.
        Application.Exit()
    End Sub

    ''' <summary>
    ''' No action. EnviaDados reads the checkbox state directly when it runs.
    ''' </summary>
    Private Sub chkCargaCompleta_CheckedChanged(sender As Object, e As EventArgs) Handles chkCargaCompleta.CheckedChanged

    End Sub

    Private Sub TabGeral_SelectedIndexChanged(sender As Object, e As EventArgs) Handles TabGeral.SelectedIndexChanged

    End Sub
End Class

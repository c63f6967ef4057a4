' Stand-in for the mobile sales web service that Integracao_mobile posts to (the real service
' can't be had here). It takes the same URL-encoded form posts (usuario, senha in Base64,
' cod_empresa, funcao and json) and answers from the users in usuarios.txt
' (empresa;login;senha;tipo;nome da empresa) and from what it was sent, kept as files in its data
' folder: one folder a company with a file a table and the product and customer versions, and
' pedidos.json, where the phones' orders are written by hand or by a test.
' Usage: WsMobile.exe [prefixo, default http://localhost:8085/ws/mobile/] [pasta de dados]
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module WsMobile
    Dim pasta As String

    Sub Main(args As String())
        Inicia(If(args.Length > 0, args(0), "http://localhost:8085/ws/mobile/"), If(args.Length > 1, args(1), "dados"))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Inicia(prefixo As String, pastaDados As String)
        pasta = pastaDados
        Directory.CreateDirectory(pasta)
        Dim listener As New HttpListener
        listener.Prefixes.Add(prefixo)
        listener.Start()
        Dim atendente As New Threading.Thread(
            Sub()
                Do
                    Dim ctx As HttpListenerContext = listener.GetContext()
                    Dim corpo As String = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
                    Dim resposta As String
                    Try
                        resposta = Responde(corpo)
                    Catch ex As Exception
                        resposta = "Erro: " & ex.Message
                    End Try
                    Dim bytes As Byte() = Encoding.UTF8.GetBytes(resposta)
                    ctx.Response.ContentType = "text/plain; charset=utf-8"
                    ctx.Response.ContentLength64 = bytes.Length
                    ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                    ctx.Response.Close()
                Loop
            End Sub)
        atendente.IsBackground = True
        atendente.Start()
    End Sub

    Function Responde(corpo As String) As String
        Dim campos As New Dictionary(Of String, String)
        For Each par As String In corpo.Split("&"c)
            Dim p As Integer = par.IndexOf("="c)
            If p > 0 Then campos(par.Substring(0, p)) = WebUtility.UrlDecode(par.Substring(p + 1))
        Next
        Dim json As String = If(campos.ContainsKey("json"), campos("json"), "")
        Dim senha As String = ""
        Try
            senha = Encoding.UTF8.GetString(Convert.FromBase64String(campos("senha")))
        Catch
        End Try
        Dim usuario As String() = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "usuarios.txt")).
            Select(Function(l) l.Split(";"c)).
            FirstOrDefault(Function(u) u.Length = 5 AndAlso campos.ContainsKey("usuario") AndAlso u(1) = campos("usuario") AndAlso u(2) = senha)
        If usuario Is Nothing Then Return "Usuario ou senha invalidos"
        Dim empresa As String = Path.Combine(pasta, usuario(0))
        Directory.CreateDirectory(empresa)

        Select Case campos("funcao")
            Case "consulta_usuario"
                Return New JObject(New JProperty("cn", usuario(4)), New JProperty("cde", usuario(0)), New JProperty("lo", usuario(1)),
                                   New JProperty("se", usuario(2)), New JProperty("tpu", usuario(3))).ToString(Formatting.None)
            Case "cadastra_vendedor", "cadastra_un", "cadastra_grupo", "cadastra_subgrupo", "cadastra_formas_pagamento", "cadastra_duplicatas", "cadastra_rotas"
                Dim tabela As JProperty = JObject.Parse(json).Properties().First()
                File.WriteAllText(Path.Combine(empresa, tabela.Name & ".json"), tabela.Value.ToString())
                Return "ok"
            Case "cadastra_produtos2"
                Junta(empresa, JObject.Parse(json), "produtos", "pro", "versao_produtos")
                Return "ok"
            Case "cadastra_cliente2"
                Junta(empresa, JObject.Parse(json), "cliente", "ID", "versao_clientes")
                Return "ok"
            Case "limpa_dados"
                Directory.Delete(empresa, True)
                Return "ok"
            Case "consulta_versao_produtos", "consulta_versao_clientes"
                Dim arquivo As String = Path.Combine(empresa, campos("funcao").Substring(9) & ".json")
                Return If(File.Exists(arquivo), File.ReadAllText(arquivo), "null")
            Case "consulta_pedido"
                Dim pendentes As New JArray(Pedidos().Where(Function(p) CStr(p("cod_empresa")) = usuario(0) AndAlso Not CBool(If(p("recebido"), False))))
                If pendentes.Count = 0 Then Return "null"
                Return New JObject(New JProperty("pedidos", pendentes)).ToString(Formatting.None)
            Case "atualiza_status_pedidos"
                Dim todos As JArray = Pedidos()
                For Each id As JToken In JObject.Parse(json)("pedidosids")
                    For Each p As JToken In todos.Where(Function(x) CStr(x("cod_empresa")) = usuario(0) AndAlso CStr(x("id_ped")) = CStr(id("id_pedido")))
                        p("recebido") = True
                    Next
                Next
                File.WriteAllText(Path.Combine(pasta, "pedidos.json"), New JObject(New JProperty("pedidos", todos)).ToString())
                Return "ok"
        End Select
        Return "Funcao desconhecida: " & campos("funcao")
    End Function

    ' Products and customers arrive in batches: rows are merged by their key (in any case, as the
    ' database's column names come upper-cased), and every load records a new version dated today.
    Sub Junta(empresa As String, recebido As JObject, tabela As String, chave As String, versao As String)
        Dim arquivo As String = Path.Combine(empresa, tabela & ".json")
        Dim linhas As New Dictionary(Of String, JToken)
        Dim guardados As JToken = If(File.Exists(arquivo), JArray.Parse(File.ReadAllText(arquivo)), New JArray)
        For Each l As JToken In guardados.Concat(recebido(tabela))
            linhas(CStr(CType(l, JObject).GetValue(chave, StringComparison.OrdinalIgnoreCase))) = l
        Next
        File.WriteAllText(arquivo, New JArray(linhas.Values).ToString())
        Dim arquivoVersao As String = Path.Combine(empresa, versao & ".json")
        Dim id As Integer = 1
        If File.Exists(arquivoVersao) Then id = CInt(JObject.Parse(File.ReadAllText(arquivoVersao))(versao)(0)("id_versao")) + 1
        Dim linha As New JObject(New JProperty("id_versao", id), New JProperty("dt_versao", Date.Today.ToString("yyyy-MM-dd")))
        File.WriteAllText(arquivoVersao, New JObject(New JProperty(versao, New JArray(linha))).ToString(Formatting.None))
    End Sub

    Function Pedidos() As JArray
        Dim arquivo As String = Path.Combine(pasta, "pedidos.json")
        If Not File.Exists(arquivo) Then Return New JArray
        Return CType(JObject.Parse(File.ReadAllText(arquivo))("pedidos"), JArray)
    End Function
End Module

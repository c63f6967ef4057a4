' Reads customers, products, reference tables and open receivables from a Firebird database, turns
' each row into a name-to-value dictionary, and serializes the lists to JSON wrapped under one key
' such as "cliente" or "produtos". Customer and product loads post that JSON in batches of 1000
' rows as a form field to the web service address, together with the company's user, password and
' code. Before an incremental load, the service is asked for the date of the last load, and only
' rows changed since then are selected. Incoming orders go the other way: they are written to the
' pre-sale tables inside one transaction, and the IDs of what was stored are posted back to the
' service. Progress goes to text boxes on frmprincipal, and each payload is written to a file
' under logs/.
Imports System.Data
Imports System.Globalization
Imports FirebirdSql.Data.FirebirdClient
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports System.Web.Script.Serialization
''' <summary>
''' The module has no fields, so calls share state only through frmprincipal's text boxes, the files
''' under logs/ and the databases.
''' </summary>
Module Funcoes
    ''' <summary>
    ''' Returns "ok" whatever happens, because the Boolean from GeraClientes2 and the TemClientes
    ''' flag are never checked. With no As clause, the return type is Object.
    ''' </summary>
    Public Function CadastraClientes(Empresa As EmpresaClass, conFB As String, CargaCompleta As Boolean, enderecows As String)
        Dim TemClientes As Boolean
        Dim Versao As String = ""
        Dim Data As String = ""

        ' A full load passes the still-empty Data. GeraClientes2 only uses that value when
        ' CargaCompleta is False, so the empty string never reaches a query.
        If CargaCompleta = True Then
            GeraClientes2(conFB, Empresa.Codigo, Data, CargaCompleta, TemClientes, Empresa, enderecows)
        Else
            ' On an incremental load, Data is filled by reference with the last version date known
            ' to the service. When the service reports no earlier load, the call returns False and
            ' nothing is sent.
            If BuscaVersaoClientes(Versao, Data, Empresa, enderecows) Then
                GeraClientes2(conFB, Empresa.Codigo, Data, CargaCompleta, TemClientes, Empresa, enderecows)
            End If
        End If
        Return "ok"
    End Function

    ''' <summary>
    ''' Asks the service for the last customer load. The form body is usuario and senha, both
    ''' URL-encoded, then cod_empresa as it stands and funcao=consulta_versao_clientes. The reply is
    ''' parsed by GeraVersaoClientes, which fills Versao and DataVersao by reference.
    ''' </summary>
    Public Function BuscaVersaoClientes(ByRef Versao As String, ByRef DataVersao As String, Empresa As EmpresaClass, enderecows As String)
        Dim dataPost As String
        Dim postData As String
        dataPost = "usuario=" & WebUtility.UrlEncode(Empresa.Usuario)
        dataPost = dataPost & "&senha=" & WebUtility.UrlEncode(Empresa.Senha)
        dataPost = dataPost & "&cod_empresa=" & Empresa.Codigo
        dataPost = dataPost & "&funcao=consulta_versao_clientes"

        Dim WResp As WebResponse
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(dataPost)
        Dim req As HttpWebRequest

        req = WebRequest.CreateHttp(enderecows)

        req.Method = "POST"

        req.ContentType = "application/x-www-form-urlencoded"

        ' ContentLength must equal the byte count of the UTF-8 body written below. A body with
        ' accented characters has more bytes than characters, so the string length would not
        ' match.
        req.ContentLength = Encoding.UTF8.GetBytes(dataPost).Length

        ' Only opening and writing the request stream are guarded. If the server cannot be
        ' reached, the user is told, the application is asked to exit and the function returns
        ' Nothing. Errors from GetResponse further down go to the caller.
        Try
            Dim stream As Stream = req.GetRequestStream()
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se conectar com o servidor, Por favor verifique a internet e tente mais tarde", "MC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Function
        End Try


        ' The whole reply is read as one string, because the parser needs the full JSON text.
        WResp = req.GetResponse()
        Dim loSr As New IO.StreamReader(WResp.GetResponseStream())
        postData = loSr.ReadToEnd()
        loSr.Close()

        Return GeraVersaoClientes(postData, Versao, DataVersao)

    End Function

    ''' <summary>
    ''' The reply must be JSON that Newtonsoft can read as a DataSet, that is, an object whose
    ''' properties are arrays of row objects. Only the first table is read. The literal text "null"
    ''' means the service has no earlier load; the user is asked to run a full load and the result
    ''' is False.
    ''' </summary>
    Public Function GeraVersaoClientes(jsonVersaoClientes As String, ByRef Versao As String, ByRef [Data] As String) As Boolean

        Dim ds1 As DataSet = JsonConvert.DeserializeObject(Of DataSet)(jsonVersaoClientes)
        If jsonVersaoClientes = "null" Then
            MessageBox.Show("Carga de Clientes nao Localizada, Favor realizar uma CARGA COMPLETA ", "MC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' Each row overwrites both outputs, so with several rows the last one wins. For example,
        ' rows with id_versao 3 and then 4 leave Versao as "4". With no rows, both outputs keep
        ' the values the caller passed in and the result is still True.
        For Each row As DataRow In ds1.Tables(0).Rows
            Versao = row!id_versao.ToString()
            [Data] = row!dt_versao.ToString()
        Next

        Return True
    End Function
    ''' <summary>
    ''' Selects every customer, or only those changed since Dataversao, and sends them to the
    ''' service in batches of 1000. It uses the long column aliases (id_cliente, nome, and so on),
    ''' which become the JSON keys. TemClientes reports whether at least one row was sent.
    ''' </summary>
    Public Function GeraClientes(conFB As String, codempresa As String, Dataversao As String, CargaCompleta As Boolean, ByRef TemClientes As Boolean, Empresa As EmpresaClass, enderecows As String) As Boolean
        TemClientes = False

        ' Every row carries the literal 123 as contato. MC01CODIGO is selected twice, as
        ' id_cliente and as codigo_referencia.
        Dim sql As String = "Select MC01CODIGO as id_cliente, MC01NOME nome, MC01CPF cpf_cnpj,MC01FONE telefone,MC01ENDERECO endereco, MC01_NR numero,MC01BAIRRO bairro,MC01CIDADE cidade,MC01CEP cep,MC01UF uf,123 as contato,MC01CODIGO as codigo_referencia,MC01FANTASIA fantasia,MC01ATIINATIVO as ativo,MC01ROTA as rota,MC01REP as rep from MC01CLIENTE"

        ' The incremental filter compares MC01_DT_ALTERACAO with the version date. The date is
        ' passed as a parameter, not spliced into the SQL text, so its string form is converted by
        ' the provider.
        If CargaCompleta = False Then
            sql = sql & " WHERE MC01_DT_ALTERACAO >= @dataversao"
        End If

        Dim conn As New FbConnection(conFB)
        Dim dataSet As New DataSet
        Dim table As New DataTable
        Dim Json As String
        Dim serializer As New JavaScriptSerializer()
        Dim gListaCliente As New List(Of Dictionary(Of String, Object))
        Dim cliDict As Dictionary(Of String, Object)
        Dim Contador As Integer = 0
        Dim ContadorLote As Integer = 0
        ' The status text is captured once, so each progress update replaces the previous count
        ' instead of piling up counts.
        Dim falaclientes As String = frmprincipal.txtStatusEnvio.Text

        ' The adapter gets the connection string, not conn, so Fill opens and closes its own
        ' connection. conn is opened and closed around it but does not run the query.
        conn.Open()
        Dim da As New FbDataAdapter(sql, conFB)
        If CargaCompleta = False Then
            da.SelectCommand.Parameters.AddWithValue("@dataversao", Dataversao)
        End If
        da.Fill(dataSet, "MC01CLIENTE")
        table = dataSet.Tables("MC01CLIENTE")
        conn.Close()

        'coloca os dados do select em um dicionario


        For Each row As DataRow In table.Rows
            cliDict = New Dictionary(Of String, Object)
            For Each col As DataColumn In table.Columns
                ' Every value is turned into a string with single quotes removed. A database NULL
                ' becomes "", and O'Neil becomes ONeil. The column aliases must stay distinct,
                ' because adding a key twice to the dictionary throws.
                cliDict.Add(col.ColumnName, row(col).ToString().Replace("'", ""))
            Next
            Contador = Contador + 1
            ContadorLote = ContadorLote + 1
            gListaCliente.Add(cliDict)
            ' When the batch reaches 1000 rows it is wrapped as {"cliente":[...]}, logged, posted,
            ' and the batch is emptied. For example, 2500 rows go out as 1000, 1000 and 500, and
            ' the status shows 1000, 2000 and then 2500 sent.
            If ContadorLote = 1000 Then
                TemClientes = True
                Json = "{" & ControlChars.Quote & "cliente" & ControlChars.Quote & ":" & serializer.Serialize(gListaCliente) & "}"

                ' SalvaLog overwrites its file on each call, so geraClientes.txt only keeps the
                ' last batch that was sent.
                SalvaLog("geraClientes.txt", Json, sql)

                'envia via web service 1000 clientes do lote
                EnviaClientes(Empresa, enderecows, Json)
                frmprincipal.txtStatusEnvio.Text = falaclientes & CStr(Contador) + " Enviados "
                frmprincipal.txtStatusEnvio.Refresh()
                'zera o cointador de lote para continuar a carga
                ContadorLote = 0
                gListaCliente.Clear()
            End If
        Next

        ' Sends the remaining rows after the loop. If the row count is an exact multiple of 1000,
        ' or zero, the list is empty here and nothing more is posted.
        If gListaCliente.Count > 0 Then
            'se ainda tem clientes no lote e ja terminou o for joga no ultimo lote as pendentes
            TemClientes = True
            Json = "{" & ControlChars.Quote & "cliente" & ControlChars.Quote & ":" & serializer.Serialize(gListaCliente) & "}"

            SalvaLog("geraClientes.txt", Json, sql)

            'envia via web service os clientes restantes do lote
            EnviaClientes(Empresa, enderecows, Json)
            frmprincipal.txtStatusEnvio.Text = falaclientes & CStr(Contador) + " Enviados "
            frmprincipal.txtStatusEnvio.Refresh()
        End If
        ' TemClientes is only still False when the query returned no rows, so the status then
        ' shows a count of 0.
        If Not (TemClientes) Then
            frmprincipal.txtStatusEnvio.Text = falaclientes & CStr(Contador) + " Enviados "
            frmprincipal.txtStatusEnvio.Refresh()
        End If
        Return True
    End Function
    ''' <summary>
    ''' The version of the customer load that CadastraClientes calls. Compared with GeraClientes it
    ''' uses short aliases (ID, NOM, CPF and so on) as the JSON keys, drops contato and
    ''' codigo_referencia, and adds MC01_ATACADO as ATA. Querying, cleaning, batching and sending
    ''' are the same.
    ''' </summary>
    Public Function GeraClientes2(conFB As String, codempresa As String, Dataversao As String, CargaCompleta As Boolean, ByRef TemClientes As Boolean, Empresa As EmpresaClass, enderecows As String) As Boolean
        TemClientes = False
        ' CPF takes mc01cpf when the upper-cased mc01fisjur is 'S', and mc01cgc in every other
        ' case. For example, 's' gives the CPF column, while 'N' or NULL (NULL never matches the
        ' WHEN) gives mc01cgc.
        Dim sql As String = "Select MC01CODIGO as ID, MC01NOME as NOM, case upper(MC01CLIENTE.mc01fisjur)when 'S' then MC01CLIENTE.mc01cpf ELSE  MC01CLIENTE.mc01cgc end CPF, MC01FONE TEL,MC01ENDERECO EN, MC01_NR NR,MC01BAIRRO BAI,MC01CIDADE CID,MC01CEP CEP,MC01UF UF,MC01FANTASIA FAN,MC01ATIINATIVO as ATI,MC01ROTA as RT,MC01REP as REP,MC01_ATACADO as ATA from MC01CLIENTE"

        If CargaCompleta = False Then
            sql = sql & " WHERE MC01_DT_ALTERACAO >= @dataversao"
        End If

        Dim conn As New FbConnection(conFB)
        Dim dataSet As New DataSet
        Dim table As New DataTable
        Dim Json As String
        Dim serializer As New JavaScriptSerializer()
        Dim gListaCliente As New List(Of Dictionary(Of String, Object))
        Dim cliDict As Dictionary(Of String, Object)
        Dim Contador As Integer = 0
        Dim ContadorLote As Integer = 0
        ' The status text as it was on entry. Each update below is this text plus the running
        ' total, so the counts never stack up.
        Dim falaclientes As String = frmprincipal.txtStatusEnvio.Text

        conn.Open()
        Dim da As New FbDataAdapter(sql, conFB)
        If CargaCompleta = False Then
            da.SelectCommand.Parameters.AddWithValue("@dataversao", Dataversao)
        End If
        ' Fill runs with the connection string given to the adapter. The filter parameter is only
        ' added on an incremental load, matching the WHERE clause added above.
        da.Fill(dataSet, "MC01CLIENTE")
        table = dataSet.Tables("MC01CLIENTE")
        conn.Close()

        'coloca os dados do select em um dicionario


        For Each row As DataRow In table.Rows
            cliDict = New Dictionary(Of String, Object)
            For Each col As DataColumn In table.Columns
                ' Values are stored as strings with single quotes removed, so the service gets
                ' every column, even numeric ones, as JSON strings.
                cliDict.Add(col.ColumnName, row(col).ToString().Replace("'", ""))
            Next
            Contador = Contador + 1
            ContadorLote = ContadorLote + 1
            gListaCliente.Add(cliDict)
            ' Same batching as GeraClientes: 1000 rows per post, each batch logged to the same
            ' file, status updated, then the counter and the list are reset.
            If ContadorLote = 1000 Then
                TemClientes = True
                Json = "{" & ControlChars.Quote & "cliente" & ControlChars.Quote & ":" & serializer.Serialize(gListaCliente) & "}"

                SalvaLog("geraClientes.txt", Json, sql)

                'envia via web service 1000 clientes do lote
                EnviaClientes(Empresa, enderecows, Json)
                frmprincipal.txtStatusEnvio.Text = falaclientes & CStr(Contador) + " Enviados "
                frmprincipal.txtStatusEnvio.Refresh()
                'zera o cointador de lote para continuar a carga
                ContadorLote = 0
                gListaCliente.Clear()
            End If
        Next

        ' The last, partial batch. The status counts show the running total of rows, not the size
        ' of the batch.
        If gListaCliente.Count > 0 Then
            'se ainda tem clientes no lote e ja terminou o for joga no ultimo lote as pendentes
            TemClientes = True
            Json = "{" & ControlChars.Quote & "cliente" & ControlChars.Quote & ":" & serializer.Serialize(gListaCliente) & "}"

            SalvaLog("geraClientes.txt", Json, sql)

            'envia via web service os clientes restantes do lote
            EnviaClientes(Empresa, enderecows, Json)
            frmprincipal.txtStatusEnvio.Text = falaclientes & CStr(Contador) + " Enviados "
            frmprincipal.txtStatusEnvio.Refresh()
        End If
        If Not (TemClientes) Then
            frmprincipal.txtStatusEnvio.Text = falaclientes & CStr(Contador) + " Enviados "
            frmprincipal.txtStatusEnvio.Refresh()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Posts one customer batch with funcao=cadastra_cliente2 and the JSON in the json field. It
    ''' returns True unless the request stream cannot be opened. In that case it returns Nothing
    ''' after asking the application to exit.
    ''' </summary>
    Public Function EnviaClientes(Empresa As EmpresaClass, enderecows As String, Json As String) As Boolean
        Dim Sretorno As String
        Dim dataPost As String
        dataPost = "usuario=" & WebUtility.UrlEncode(Empresa.Usuario)
        dataPost = dataPost & "&senha=" & WebUtility.UrlEncode(Empresa.Senha)
        dataPost = dataPost & "&cod_empresa=" & Empresa.Codigo
        dataPost = dataPost & "&funcao=cadastra_cliente2"

        ' Every value is URL-encoded, so the service receives the JSON as the caller built it.
        dataPost = dataPost & "&json=" & WebUtility.UrlEncode(Json)

        Dim WResp As WebResponse
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(dataPost)
        Dim req As HttpWebRequest

        req = WebRequest.CreateHttp(enderecows)

        req.Method = "POST"

        req.ContentType = "application/x-www-form-urlencoded"

        ' The length is again taken from the UTF-8 bytes of the full body, including the
        ' URL-encoded JSON, so it matches byteArray exactly.
        req.ContentLength = Encoding.UTF8.GetBytes(dataPost).Length

        Try
            Dim stream As Stream = req.GetRequestStream()
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "MC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Function
        End Try

        WResp = req.GetResponse()
        Dim loSr As New IO.StreamReader(WResp.GetResponseStream())
        Sretorno = loSr.ReadToEnd()
        ' Any reply that is not exactly "ok" is shown to the user as the error text. The
        ' comparison is case-sensitive and counts whitespace, so "ok " is also shown. The result
        ' is True either way, so the batch loop goes on.
        If Sretorno <> "ok" Then
            MessageBox.Show(Sretorno)
        End If
        loSr.Close()

        Return True
    End Function
    ''' <summary>
    ''' Same flow as CadastraClientes, but for products through GeraProdutos2. It returns "ok"
    ''' regardless of the outcome.
    ''' </summary>
    Public Function CadastraProdutos(Empresa As EmpresaClass, conFB As String, CargaCompleta As Boolean, enderecows As String)
        Dim Versao As String = ""
        Dim Data As String = ""
        If CargaCompleta = True Then
            GeraProdutos2(conFB, Data, CargaCompleta, Empresa, enderecows)
        Else
            ' Data is filled from the service's last product version. When the service has no
            ' earlier load, nothing is sent.
            If BuscaVersaoProdutos(Versao, Data, Empresa, enderecows) = True Then
                GeraProdutos2(conFB, Data, CargaCompleta, Empresa, enderecows)
            End If
        End If

        Return "ok"
    End Function

    ''' <summary>
    ''' Same request as BuscaVersaoClientes with funcao=consulta_versao_produtos. The reply goes to
    ''' GeraVersaoProdutos.
    ''' </summary>
    Public Function BuscaVersaoProdutos(ByRef Versao As String, ByRef DataVersao As String, Empresa As EmpresaClass, enderecows As String)
        Dim dataPost As String
        Dim postData As String
        dataPost = "usuario=" & WebUtility.UrlEncode(Empresa.Usuario)
        dataPost = dataPost & "&senha=" & WebUtility.UrlEncode(Empresa.Senha)
        dataPost = dataPost & "&cod_empresa=" & Empresa.Codigo
        dataPost = dataPost & "&funcao=consulta_versao_produtos"

        Dim WResp As WebResponse
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(dataPost)
        Dim req As HttpWebRequest

        req = WebRequest.CreateHttp(enderecows)

        req.Method = "POST"

        req.ContentType = "application/x-www-form-urlencoded"

        req.ContentLength = Encoding.UTF8.GetBytes(dataPost).Length

        Try
            Dim stream As Stream = req.GetRequestStream()
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se conectar com o servidor, Por favor verifique a internet e tente mais tarde", "MC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            ' After a connection failure, the function returns Nothing. CadastraProdutos compares
            ' it with True, and Nothing converts to False there, so no products are sent.
            Exit Function
        End Try


        WResp = req.GetResponse()
        Dim loSr As New IO.StreamReader(WResp.GetResponseStream())
        postData = loSr.ReadToEnd()
        loSr.Close()
        Return GeraVersaoProdutos(postData, Versao, DataVersao)
    End Function
    ''' <summary>
    ''' Selects products with their supplier name through a left join on the trimmed supplier code.
    ''' Products without a matching supplier keep a NULL nforn, which is sent as "". Rows are sent
    ''' in batches of 1000 under the key "produtos".
    ''' </summary>
    Public Function GeraProdutos(conFB As String, Dataversao As String, CargaCompleta As Boolean, Empresa As EmpresaClass, enderecows As String) As String
        ' Empresa.Codigo is spliced into the select list, so every row carries the company code as
        ' column emp. Last sale and purchase dates are built as zero-padded year-month-day text,
        ' with month 3 becoming "03"; a NULL date gives NULL and then "".
        Dim sql As String = "Select " & Empresa.Codigo & " as emp,AC03CODI pro, AC03UN un,AC03GRUPO grup,AC03DESC desc,AC03REF REF,AN03PRC1 prc,AN03SLAM sald,AC03SBG sgru,  AN03_PRECO2 preata,AN03PRC2 preprom,AN03_QT_ATACADO qtdata,LPad(extract(year from AD03DTVE),4,'0') ||'-'||LPad(extract(month from AD03DTVE),2,'0') ||'-'||LPad(extract(day from AD03DTVE),2,'0') uvend," & _
                            "AN03CTCO crep,LPad(extract(year from AD03DTCO),4,'0') ||'-'||LPad(extract(month from AD03DTCO),2,'0') ||'-'||LPad(extract(day from AD03DTCO),2,'0') ucomp,AN03QUC qtduco,MC02NOME nforn, AC03CLAS clas,AC03_MARCA marc,AC03LTSN libe,AC03END en,AC03CBR cbar,AC03RFAB rfab " & _
                            "From MC03PRO left join mc02fornec On mc02fornec.mc02codigo = TRIM(mc03pro.ac03cfab)"
        ' An incremental load takes a product if any one of its three dates is on or after the
        ' version date.
        If CargaCompleta = False Then
            sql = sql & " WHERE "
            sql = sql & "AD03DTAP >= @dataversao1 OR AD03DTVE >= @dataversao2 OR AD03DTCO >= @dataversao3"
        End If


        Dim conn As New FbConnection(conFB)
        Dim dataSet As New DataSet
        Dim table As New DataTable
        Dim Json As String
        Dim serializer As New JavaScriptSerializer()
        Dim gListaProduto As New List(Of Dictionary(Of String, Object))
        Dim prodDict As Dictionary(Of String, Object)
        Dim Contador As Integer = 0
        Dim ContadorLote As Integer = 0
        Dim falaprodutos As String = frmprincipal.txtStatusEnvio.Text
        ' retorno stays 0 in this method, so the block at the end always runs and rewrites the
        ' status with the final count.
        Dim retorno As Integer = 0

        conn.Open()
        Dim da As New FbDataAdapter(sql, conFB)
        ' Each of the three placeholders gets its own named parameter, all holding the same date.
        If CargaCompleta = False Then
            da.SelectCommand.Parameters.AddWithValue("@dataversao1", Dataversao)
            da.SelectCommand.Parameters.AddWithValue("@dataversao2", Dataversao)
            da.SelectCommand.Parameters.AddWithValue("@dataversao3", Dataversao)
        End If
        da.Fill(dataSet, "MC03PRO")
        table = dataSet.Tables("MC03PRO")
        conn.Close()

        'coloca os dados do select em um dicionario


        For Each row As DataRow In table.Rows
            prodDict = New Dictionary(Of String, Object)
            For Each col As DataColumn In table.Columns
                ' Same stripping as the newer product routine: quotes and '%' removed, '&' turned
                ' into 'e'.
                prodDict.Add(col.ColumnName, row(col).ToString().Replace("'", "").Replace("%", "").Replace("&", "e"))
            Next
            Contador = Contador + 1
            ContadorLote = ContadorLote + 1
            gListaProduto.Add(prodDict)
            ' When 1000 products have built up, they are wrapped under "produtos", logged to
            ' geraProdutos.txt (overwriting it), posted, and the list is cleared.
            If ContadorLote = 1000 Then

                Json = "{" & ControlChars.Quote & "produtos" & ControlChars.Quote & ":" & serializer.Serialize(gListaProduto) & "}"

                SalvaLog("geraProdutos.txt", Json, sql)

                'envia via web service 1000 produtos do lote
                EnviaProdutos(Empresa, enderecows, Json)
                frmprincipal.txtStatusEnvio.Text = falaprodutos & CStr(Contador) + " Enviados "
                frmprincipal.txtStatusEnvio.Refresh()
                'zera o cointador de lote para continuar a carga
                ContadorLote = 0
                gListaProduto.Clear()
            End If
        Next

        ' The leftover partial batch. Nothing is posted if no rows remain.
        If gListaProduto.Count > 0 Then
            'se ainda tem produtos no lote e ja terminou o for joga no ultimo lote as pendentes

            Json = "{" & ControlChars.Quote & "produtos" & ControlChars.Quote & ":" & serializer.Serialize(gListaProduto) & "}"

            SalvaLog("geraProdutos.txt", Json, sql)

            'envia via web service os produtos restantes do lote
            EnviaProdutos(Empresa, enderecows, Json)
            frmprincipal.txtStatusEnvio.Text = falaprodutos & CStr(Contador) + " Enviados "
            frmprincipal.txtStatusEnvio.Refresh()
        End If
        ' Always true here, so the status always ends with the total count, even when no products
        ' matched.
        If retorno = 0 Then
            frmprincipal.txtStatusEnvio.Text = falaprodutos & CStr(Contador) + " Enviados "
            frmprincipal.txtStatusEnvio.Refresh()
        End If
        Return "ok"
    End Function
    ''' <summary>
    ''' The product load that CadastraProdutos calls. Compared with GeraProdutos it adds the
    ''' promotion flag and date (prom, dtprom) and the wholesale unit (UNATA), and renames sgru to
    ''' sgrup and qtdata to qtdATA. Those aliases are the JSON keys the service receives.
    ''' </summary>
    Public Function GeraProdutos2(conFB As String, Dataversao As String, CargaCompleta As Boolean, Empresa As EmpresaClass, enderecows As String) As String
        Dim sql As String = "Select " & Empresa.Codigo & " as emp,AC03CODI pro, AC03UN un,AC03GRUPO grup,AC03DESC desc,AC03REF REF,AN03PRC1 prc,AN03SLAM sald,AC03SBG sgrup,  AN03PRC2 preprom,Ac03Prom prom, AD03DTPROM dtprom,AN03_PRECO2 preata,AN03_QT_ATACADO qtdATA,AC03_UN2 UNATA," & _
                            "LPad(extract(year from AD03DTVE),4,'0') ||'-'||LPad(extract(month from AD03DTVE),2,'0') ||'-'||LPad(extract(day from AD03DTVE),2,'0') uvend," & _
                            "LPad(extract(year from AD03DTCO),4,'0') ||'-'||LPad(extract(month from AD03DTCO),2,'0') ||'-'||LPad(extract(day from AD03DTCO),2,'0') ucomp," & _
                            "AN03CTCO crep,AN03QUC qtduco,MC02NOME nforn, AC03CLAS clas,AC03_MARCA marc,AC03LTSN libe,AC03END en,AC03CBR cbar,AC03RFAB rfab " & _
                            "From MC03PRO left join mc02fornec On mc02fornec.mc02codigo = TRIM(mc03pro.ac03cfab)"
        ' The WHERE keyword and the filter text below are added only for an incremental load.
        If CargaCompleta = False Then
            sql = sql & " WHERE "
            ' The OR between the three date tests means a product changed by any one of them is
            ' resent.
            sql = sql & "AD03DTAP >= @dataversao1 OR AD03DTVE >= @dataversao2 OR AD03DTCO >= @dataversao3"
        End If


        Dim conn As New FbConnection(conFB)
        Dim dataSet As New DataSet
        Dim table As New DataTable
        Dim Json As String
        Dim serializer As New JavaScriptSerializer()
        Dim gListaProduto As New List(Of Dictionary(Of String, Object))
        Dim prodDict As Dictionary(Of String, Object)
        Dim Contador As Integer = 0
        Dim ContadorLote As Integer = 0
        Dim falaprodutos As String = frmprincipal.txtStatusEnvio.Text
        Dim retorno As Integer = 0

        conn.Open()
        Dim da As New FbDataAdapter(sql, conFB)
        If CargaCompleta = False Then
            ' The three parameter names must match the placeholders in the WHERE text added above.
            ' They are only added on an incremental load.
            da.SelectCommand.Parameters.AddWithValue("@dataversao1", Dataversao)
            da.SelectCommand.Parameters.AddWithValue("@dataversao2", Dataversao)
            da.SelectCommand.Parameters.AddWithValue("@dataversao3", Dataversao)
        End If
        ' The adapter runs with its own connection built from conFB, and the DataTable is named
        ' MC03PRO so the lookup on the next line finds it.
        da.Fill(dataSet, "MC03PRO")
        table = dataSet.Tables("MC03PRO")
        conn.Close()

        'coloca os dados do select em um dicionario


        For Each row As DataRow In table.Rows
            prodDict = New Dictionary(Of String, Object)
            For Each col As DataColumn In table.Columns
                ' '%' is removed and '&' becomes 'e'. For example "A&B 10%" is sent as "AeB 10".
                ' Single quotes are removed as well.
                prodDict.Add(col.ColumnName, row(col).ToString().Replace("'", "").Replace("%", "").Replace("&", "e"))
            Next
            Contador = Contador + 1
            ContadorLote = ContadorLote + 1
            gListaProduto.Add(prodDict)
            ' Batches of 1000. With 1001 products, the first post carries 1000 and the one after
            ' the loop carries 1.
            If ContadorLote = 1000 Then

                Json = "{" & ControlChars.Quote & "produtos" & ControlChars.Quote & ":" & serializer.Serialize(gListaProduto) & "}"

                SalvaLog("geraProdutos.txt", Json, sql)

                'envia via web service 1000 produtos do lote
                EnviaProdutos(Empresa, enderecows, Json)
                frmprincipal.txtStatusEnvio.Text = falaprodutos & CStr(Contador) + " Enviados "
                frmprincipal.txtStatusEnvio.Refresh()
                'zera o cointador de lote para continuar a carga
                ContadorLote = 0
                gListaProduto.Clear()
            End If
        Next

        If gListaProduto.Count > 0 Then
            'se ainda tem produtos no lote e ja terminou o for joga no ultimo lote as pendentes

            Json = "{" & ControlChars.Quote & "produtos" & ControlChars.Quote & ":" & serializer.Serialize(gListaProduto) & "}"

            SalvaLog("geraProdutos.txt", Json, sql)

            'envia via web service os produtos restantes do lote
            EnviaProdutos(Empresa, enderecows, Json)
            frmprincipal.txtStatusEnvio.Text = falaprodutos & CStr(Contador) + " Enviados "
            frmprincipal.txtStatusEnvio.Refresh()
        End If
        ' retorno is never changed in this method, so this status update always runs.
        If retorno = 0 Then
            frmprincipal.txtStatusEnvio.Text = falaprodutos & CStr(Contador) + " Enviados "
            frmprincipal.txtStatusEnvio.Refresh()
        End If
        Return "ok"
    End Function

    ''' <summary>
    ''' Parses the service's reply to the product version request. The literal text "null" is
    ''' checked before parsing and means no earlier load was found, so the result is False.
    ''' </summary>
    Public Function GeraVersaoProdutos(jsonVersaoProdutos As String, ByRef Versao As String, ByRef [Data] As String) As Boolean
        If jsonVersaoProdutos = "null" Then
            MessageBox.Show("Carga de Produtos nao Localizada, Favor realizar uma CARGA COMPLETA ", "MC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        Dim ds1 As DataSet = JsonConvert.DeserializeObject(Of DataSet)(jsonVersaoProdutos)
        ' The last row of the first table sets both outputs. An empty table leaves the caller's
        ' values unchanged and still returns True.
        For Each row As DataRow In ds1.Tables(0).Rows
            Versao = row!id_versao.ToString()
            [Data] = row!dt_versao.ToString()
        Next

        Return True
    End Function

    ''' <summary>
    ''' Posts one product batch with funcao=cadastra_produtos2. The reply is read but not checked,
    ''' so an error reported by the service goes unnoticed and the result is still True.
    ''' </summary>
    Public Function EnviaProdutos(Empresa As EmpresaClass, enderecows As String, Json As String) As Boolean
        Dim Sretorno As String
        Dim dataPost As String
        dataPost = "usuario=" & WebUtility.UrlEncode(Empresa.Usuario)
        dataPost = dataPost & "&senha=" & WebUtility.UrlEncode(Empresa.Senha)
        dataPost = dataPost & "&funcao=cadastra_produtos2"
        dataPost = dataPost & "&cod_empresa=" & Empresa.Codigo
        ' The JSON is URL-encoded so that characters such as & or = inside it do not split the
        ' form fields.
        dataPost = dataPost & "&json=" & WebUtility.UrlEncode(Json)

        Dim WResp As WebResponse
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(dataPost)
        Dim req As HttpWebRequest

        req = WebRequest.CreateHttp(enderecows)

        req.Method = "POST"

        req.ContentType = "application/x-www-form-urlencoded"

        req.ContentLength = Encoding.UTF8.GetBytes(dataPost).Length

        Try
            Dim stream As Stream = req.GetRequestStream()
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "MC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Function
        End Try

        WResp = req.GetResponse()
        Dim loSr As New IO.StreamReader(WResp.GetResponseStream())
        Sretorno = loSr.ReadToEnd()
        ' The reply is read and the reader closed, but the text in Sretorno is not used.
        loSr.Close()

        Return True
    End Function
    ''' <summary>
    ''' Builds the JSON for all tax units under the key "unidade" and returns it without posting.
    ''' The caller sends it. Values keep their database types because nothing converts them to
    ''' strings, and no characters are stripped.
    ''' </summary>
    Public Function geraUnidades(conFB As String, codempresa As String) As String
        Dim sql As String = "Select AC03_UN as ID, AC03_UN UN, AC03_DESCRICAO DESC from MC03_UNIDADE_FISCAL"

        Dim conn As New FbConnection(conFB)
        Dim dataSet As New DataSet
        Dim table As New DataTable
        Dim Json As String
        Dim serializer As New JavaScriptSerializer()
        Dim gListaUnidade As New List(Of Dictionary(Of String, Object))
        Dim uniDict As Dictionary(Of String, Object)
        Dim Contador As Integer = 0


        conn.Open()
        Dim da As New FbDataAdapter(sql, conFB)
        da.Fill(dataSet, "MC03_UNIDADE_FISCAL")
        table = dataSet.Tables("MC03_UNIDADE_FISCAL")
        conn.Close()

        'coloca os dados do select em um dicionario


        For Each row As DataRow In table.Rows
            uniDict = New Dictionary(Of String, Object)
            For Each col As DataColumn In table.Columns
                ' Unlike the customer and product loads, the raw value goes into the dictionary,
                ' so numbers are serialized as JSON numbers and quotes in text are kept.
                uniDict.Add(col.ColumnName, row(col))
            Next
            ' The repaint happens once per row, but the text only changes after the loop.
            frmprincipal.txtStatusEnvio.Refresh()
            Contador = Contador + 1
            gListaUnidade.Add(uniDict)
        Next
        ' The count is appended to whatever the status box already holds, so several calls in a
        ' row add their counts one after another.
        frmprincipal.txtStatusEnvio.Text = frmprincipal.txtStatusEnvio.Text & CStr(Contador) + " Enviadas "
        Json = "{" & ControlChars.Quote & "unidade" & ControlChars.Quote & ":" & serializer.Serialize(gListaUnidade) & "}"

        SalvaLog("geraUnidades.txt", Json, sql)
        Return Json

    End Function

    ''' <summary>
    ''' Same pattern as geraUnidades for product groups: all rows at once under the key "grupo",
    ''' logged to geraGrupos.txt and returned.
    ''' </summary>
    Public Function geraGrupos(conFB As String, codempresa As String) As String
        Dim sql As String = "Select AC12CODIGO as ID, AC12DESC DESC from MC12GRUPO"

        Dim conn As New FbConnection(conFB)
        Dim dataSet As New DataSet
        Dim table As New DataTable
        Dim Json As String
        Dim serializer As New JavaScriptSerializer()
        Dim gListaGrupo As New List(Of Dictionary(Of String, Object))
        Dim gruDict As Dictionary(Of String, Object)
        ' An Integer without an initializer starts at 0 in VB, so the count is correct even though
        ' no start value is given.
        Dim Contador As Integer

        conn.Open()
        Dim da As New FbDataAdapter(sql, conFB)
        da.Fill(dataSet, "MC12GRUPO")
        table = dataSet.Tables("MC12GRUPO")
        conn.Close()

        'coloca os dados do select em um dicionario


        For Each row As DataRow In table.Rows
            gruDict = New Dictionary(Of String, Object)
            For Each col As DataColumn In table.Columns
                gruDict.Add(col.ColumnName, row(col))
            Next
            frmprincipal.txtStatusEnvio.Refresh()
            Contador = Contador + 1
            gListaGrupo.Add(gruDict)

        Next
        frmprincipal.txtStatusEnvio.Text = frmprincipal.txtStatusEnvio.Text & CStr(Contador) + " Enviadas "
        Json = "{" & ControlChars.Quote & "grupo" & ControlChars.Quote & ":" & serializer.Serialize(gListaGrupo) & "}"

        SalvaLog("geraGrupos.txt", Json, sql)

        Return Json

    End Function

    ''' <summary>
    ''' Product subgroups under the key "subgrupo". IDGP carries each subgroup's group code, linking
    ''' it to the groups built by geraGrupos.
    ''' </summary>
    Public Function geraSubGrupos(conFB As String, codempresa As String) As String
        Dim sql As String = "Select AC31CODIGO as ID, AC31CODGRUPO IDGP, AC31DESC DESC from MC31SUBGRUPO"

        Dim conn As New FbConnection(conFB)
        Dim dataSet As New DataSet
        Dim table As New DataTable
        Dim Json As String
        Dim serializer As New JavaScriptSerializer()
        Dim gListaGrupo As New List(Of Dictionary(Of String, Object))
        Dim gruDict As Dictionary(Of String, Object)
        Dim Contador As Integer

        conn.Open()
        Dim da As New FbDataAdapter(sql, conFB)
        da.Fill(dataSet, "MC31SUBGRUPO")
        table = dataSet.Tables("MC31SUBGRUPO")
        conn.Close()

        'coloca os dados do select em um dicionario


        For Each row As DataRow In table.Rows
            gruDict = New Dictionary(Of String, Object)
            For Each col As DataColumn In table.Columns
                gruDict.Add(col.ColumnName, row(col))
            Next
            frmprincipal.txtStatusEnvio.Refresh()
            Contador = Contador + 1
            gListaGrupo.Add(gruDict)

        Next
        frmprincipal.txtStatusEnvio.Text = frmprincipal.txtStatusEnvio.Text & CStr(Contador) + " Enviadas "
        ' The list is named as in geraGrupos, but the root key here is "subgrupo".
        Json = "{" & ControlChars.Quote & "subgrupo" & ControlChars.Quote & ":" & serializer.Serialize(gListaGrupo) & "}"

        SalvaLog("geraSubGrupos.txt", Json, sql)

        Return Json

    End Function


    ''' <summary>
    ''' Payment terms under the key "formas_pagamento", including the AN444_FATOR_VENDA_FACIL value
    ''' as fator, unchanged.
    ''' </summary>
    Public Function geraCondicoes(conFB As String, codempresa As String) As String
        Dim sql As String = "Select AN444_CODIGO id_formas_pagamento, AC444_DESC descricao, AN444_FATOR_VENDA_FACIL fator From MC444_COND_PGTO "

        Dim conn As New FbConnection(conFB)
        Dim dataSet As New DataSet
        Dim table As New DataTable
        Dim Json As String
        Dim serializer As New JavaScriptSerializer()
        Dim gListaCondicoes As New List(Of Dictionary(Of String, Object))
        Dim conDict As Dictionary(Of String, Object)
        Dim Contador As Integer

        conn.Open()
        Dim da As New FbDataAdapter(sql, conFB)
        da.Fill(dataSet, "MC444_COND_PGTO")
        table = dataSet.Tables("MC444_COND_PGTO")
        conn.Close()

        'coloca os dados do select em um dicionario
        For Each row As DataRow In table.Rows
            conDict = New Dictionary(Of String, Object)
            For Each col As DataColumn In table.Columns
                conDict.Add(col.ColumnName, row(col))
            Next
            frmprincipal.txtStatusEnvio.Refresh()
            Contador = Contador + 1
            gListaCondicoes.Add(conDict)
        Next
        frmprincipal.txtStatusEnvio.Text = frmprincipal.txtStatusEnvio.Text & CStr(Contador) + " Enviadas "

        Json = "{" & ControlChars.Quote & "formas_pagamento" & ControlChars.Quote & ":" & serializer.Serialize(gListaCondicoes) & "}"

        SalvaLog("geraCondicoes.txt", Json, sql)

        Return Json

    End Function

    ''' <summary>
    ''' Receivables with status 'N' whose due date is before the database server's CURRENT_DATE.
    ''' Emission and due dates are sent as zero-padded year-month-day text, and the rows go under
    ''' the key "duplicatas".
    ''' </summary>
    Public Function geraDuplicatas(conFB As String, codempresa As String) As String
        Dim sql As String = "SELECT LPad(extract(year from AD09EMISSAO),4,'0') ||'-'||LPad(extract(month from AD09EMISSAO),2,'0') ||'-'||LPad(extract(day from AD09EMISSAO),2,'0') EMI," & vbCrLf &
                            "                             LPad(extract(year from AD09VCTO),4,'0') ||'-'||LPad(extract(month from AD09VCTO),2,'0') ||'-'||LPad(extract(day from AD09VCTO),2,'0') VCTO," & vbCrLf &
                            "                             AN09CLIENTE CLI, AN09VALOR VAL,AC09DUP DUP, AC09FRPGTO FRP,AN09VEND VEND FROM MC09CREC  " & vbCrLf &
                            "                             where AC09SIT = 'N' AND AD09VCTO <  CURRENT_DATE"

        Dim conn As New FbConnection(conFB)
        Dim dataSet As New DataSet
        Dim table As New DataTable
        Dim Json As String
        Dim serializer As New JavaScriptSerializer()
        Dim gListaCondicoes As New List(Of Dictionary(Of String, Object))
        Dim conDict As Dictionary(Of String, Object)
        Dim Contador As Integer

        conn.Open()
        Dim da As New FbDataAdapter(sql, conFB)
        ' The DataTable name has a trailing space, and the lookup on the next line uses the
        ' identical string. Changing one without the other would make Tables(...) return Nothing
        ' and the loop would fail.
        da.Fill(dataSet, "MC09CREC ")
        table = dataSet.Tables("MC09CREC ")
        conn.Close()

        'coloca os dados do select em um dicionario
        For Each row As DataRow In table.Rows
            conDict = New Dictionary(Of String, Object)
            For Each col As DataColumn In table.Columns
                conDict.Add(col.ColumnName, row(col))
            Next
            frmprincipal.txtStatusEnvio.Refresh()
            Contador = Contador + 1
            gListaCondicoes.Add(conDict)
        Next
        ' Status reports the number of overdue receivables read, appended to the existing text.
        frmprincipal.txtStatusEnvio.Text = frmprincipal.txtStatusEnvio.Text & CStr(Contador) + " Enviadas "
        Json = "{" & ControlChars.Quote & "duplicatas" & ControlChars.Quote & ":" & serializer.Serialize(gListaCondicoes) & "}"

        SalvaLog("geraDuplicatas.txt", Json, sql)

        Return Json

    End Function

    ''' <summary>
    ''' Delivery routes under the key "rotas". The codes match the MC01ROTA value sent with each
    ''' customer.
    ''' </summary>
    Public Function geraRotas(conFB As String, codempresa As String) As String
        Dim sql As String = "SELECT AC13CODIGO cod, AC13DESC desc from MC13ROTACARGA "

        Dim conn As New FbConnection(conFB)
        Dim dataSet As New DataSet
        Dim table As New DataTable
        Dim Json As String
        Dim serializer As New JavaScriptSerializer()
        Dim gListaCondicoes As New List(Of Dictionary(Of String, Object))
        Dim conDict As Dictionary(Of String, Object)
        Dim Contador As Integer

        conn.Open()
        Dim da As New FbDataAdapter(sql, conFB)
        ' Again the table name with a trailing space is used the same way for Fill and for the
        ' lookup.
        da.Fill(dataSet, "MC13ROTACARGA ")
        table = dataSet.Tables("MC13ROTACARGA ")
        conn.Close()

        'coloca os dados do select em um dicionario
        For Each row As DataRow In table.Rows
            conDict = New Dictionary(Of String, Object)
            For Each col As DataColumn In table.Columns
                conDict.Add(col.ColumnName, row(col))
            Next
            frmprincipal.txtStatusEnvio.Refresh()
            Contador = Contador + 1
            gListaCondicoes.Add(conDict)
        Next
        frmprincipal.txtStatusEnvio.Text = frmprincipal.txtStatusEnvio.Text & CStr(Contador) + " Enviadas "
        Json = "{" & ControlChars.Quote & "rotas" & ControlChars.Quote & ":" & serializer.Serialize(gListaCondicoes) & "}"

        SalvaLog("geraRotas.txt", Json, sql)

        Return Json

    End Function


    ''' <summary>
    ''' Sales representatives with discount limit, commissions and price type, under the key
    ''' "vendedores". The aliases become the JSON keys.
    ''' </summary>
    Public Function geraVendedores(conFB As String, codempresa As String) As String
        Dim sql As String = "Select AC04CODIGO id_vendedor, AC04NOME nome,AN04LMDESC limite_desconto,AN04CMAV comissao_AV,AN04CMAP comissao_AP,AC04_TIPO_PRECO tp_preco From MC04REP"

        Dim conn As New FbConnection(conFB)
        Dim dataSet As New DataSet
        Dim table As New DataTable
        Dim Json As String
        Dim serializer As New JavaScriptSerializer()
        Dim gListaVendedor As New List(Of Dictionary(Of String, Object))
        Dim venDict As Dictionary(Of String, Object)
        Dim Contador As Integer = 0


        conn.Open()
        Dim da As New FbDataAdapter(sql, conFB)
        da.Fill(dataSet, "MC04REP")
        table = dataSet.Tables("MC04REP")
        conn.Close()

        'coloca os dados do select em um dicionario


        For Each row As DataRow In table.Rows
            venDict = New Dictionary(Of String, Object)
            For Each col As DataColumn In table.Columns
                venDict.Add(col.ColumnName, row(col))
            Next
            frmprincipal.txtStatusEnvio.Refresh()
            Contador = Contador + 1
            gListaVendedor.Add(venDict)
        Next
        ' The count is appended to the status text, not swapped in, in the same way as the other
        ' reference-table builders.
        frmprincipal.txtStatusEnvio.Text = frmprincipal.txtStatusEnvio.Text & CStr(Contador) + " Enviadas "

        Json = "{" & ControlChars.Quote & "vendedores" & ControlChars.Quote & ":" & serializer.Serialize(gListaVendedor) & "}"

        SalvaLog("geraVendedores.txt", Json, sql)

        Return Json

    End Function

    Public Function SalvaLog(nomearquivo As String, json As String, sql As String) As Boolean
        Try
            Using sw As New StreamWriter("logs/" & nomearquivo)
                sw.WriteLine("SQL:")
                sw.WriteLine(sql)
                sw.WriteLine("JSON:")
                sw.WriteLine(json)
            End Using
        Catch
            MessageBox.Show("Nao foi possivel salvar o LOG da Operação!", "MC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Appends a timestamped entry to logs/logRecebimentos.txt. Once the file is over 2,000,000
    ''' bytes, it is copied to a name ending in _BKP_ plus a ddMMyyyyHHmmss stamp, deleted, and the
    ''' entry starts a new file.
    ''' </summary>
    Public Function SalvaHistorico(dados As String) As Boolean
        Dim nome As String = "logs/logRecebimentos.txt"
        Dim arquivonovo As String
        If File.Exists(nome) Then
            ' The writer opens in append mode before the size check. It has to be closed before
            ' the copy and delete, because the file is held open while it exists.
            Dim sw As New StreamWriter(nome, True)
            Dim fi As New FileInfo(nome)
            ' Rotation needs strictly more than 2,000,000 bytes. A file of exactly 2,000,000 bytes
            ' is still appended to.
            If fi.Length > 2000000 Then        'reduzindo o arquivo pra nao ficar muito grande
                sw.Close()
                ' The stamp goes down to the second, so two rotations in the same second produce
                ' the same backup name, and File.Copy with True overwrites the earlier one.
                arquivonovo = nome & "_BKP_" & Now.ToString("ddMMyyyyHHmmss")
                'copia o arquivo pra guardar como historico
                File.Copy(nome, arquivonovo, True)
                'deleta o arquivo de log pq ja esta copiado no historico
                File.Delete(nome)
                'cria um novo, o nome ainda nao existe para continuar gravando
                Try
                    Try
                        Dim sw2 As New StreamWriter(nome, True)
                        sw2.WriteLine("Data:" & Now)
                        sw2.WriteLine(dados)
                        sw2.Close()
                    Catch
                    End Try
                Catch
                End Try
            Else
                sw.WriteLine("Data:" & Now)
                sw.WriteLine(dados)
                sw.Close()
            End If
        Else
            ' When the file does not exist it is created here. Any error, such as a missing logs
            ' folder, is swallowed and the entry is lost.
            Try
                Using sw As New StreamWriter(nome)
                    sw.WriteLine("Data:" & Now)
                    sw.WriteLine(dados)
                    sw.Close()
                End Using
            Catch
            End Try

        End If
        Return True
    End Function


    ''' <summary>
    ''' Takes JSON for a list of orders, stores each one as a pre-sale header with its items, and
    ''' returns {"pedidosids":[...]} listing the company, order, seller and item IDs for
    ''' Atualiza_pedidos to post back. That JSON is also logged to atualizaPedidos.txt.
    ''' </summary>
    Public Function GravaPedido(conFB As String, codempresa As String, jsonPedidos As String) As String
        Dim serializer As New JavaScriptSerializer()
        Using conn As New FbConnection(conFB)
            conn.Open()
            ' One transaction for the whole list: an order or item that fails leaves nothing behind,
            ' so the orders can be received again.
            Dim tr As FbTransaction = conn.BeginTransaction()

            ' The JSON must match PedidoLista: a pedidos list whose entries carry cli, ven, emi,
            ' fmr, id_ped, obsped and an itens list with id_prod, qtd and vun.
            Dim listapedidos As PedidoLista = JsonConvert.DeserializeObject(Of PedidoLista)(jsonPedidos)

            Dim cn As FbCommand
            Dim newID As ClassPedidoID
            Dim listaIDSPedidos As New List(Of ClassPedidoID)
            Dim qtdeitens As Integer = 0
            Dim idpedido As Integer = 0

            For j = 0 To listapedidos.pedidos.Count - 1
                'pega qual o id do proximo pedido
                Dim sqlPedido As String = " select MAX(AN130_PEDIDO) + 1 ID_PEDIDOS from MC130_PREVENDA"

                cn = New FbCommand(sqlPedido, conn, tr)
                Try
                    Dim dr As FbDataReader = cn.ExecuteReader()
                    dr.Read()

                    ' The next number is MAX+1 read inside the same transaction, so each order in
                    ' the loop sees the rows inserted before it. For example, a maximum of 41
                    ' gives 42, then 43. On an empty table MAX is NULL, reading it into an Integer
                    ' throws, and the catch starts at 1.
                    idpedido = dr("ID_PEDIDOS")
                    dr.Close()
                Catch ex As Exception
                    'tava vazio a tabela e gerava uma excess
                    idpedido = 1
                End Try
                ' Reads the stock-deduction setting from the first row of MCCONFIG2000 on every
                ' order. If there is no row, reading a column after a failed Read throws and the
                ' value falls back to "N".
                Dim sqlBaixarEst As String = " SELECT MC_PV_BAIXAR_EST from MCCONFIG2000"
                cn = New FbCommand(sqlBaixarEst, conn, tr)
                Dim BaixarEst As String = ""
                Try
                    Dim dr As FbDataReader = cn.ExecuteReader()
                    dr.Read()
                    BaixarEst = dr("MC_PV_BAIXAR_EST")
                    dr.Close()
                Catch ex As Exception
                    'Se nao tiver o param cadastrado, assume N
                    BaixarEst = "N"
                End Try

                ' The customer's route is looked up so it can be stored in AC130_PLACA of the
                ' pre-sale header.
                Dim sqlRota As String = " SELECT MC01ROTA from MC01CLIENTE WHERE MC01CODIGO = @cliente"
                cn = New FbCommand(sqlRota, conn, tr)
                cn.Parameters.AddWithValue("@cliente", listapedidos.pedidos(j).cli)
                ' rota starts as "N" but becomes "" when the customer has no row or the read fails.
                Dim rota As String = "N"
                Try
                    Dim dr As FbDataReader = cn.ExecuteReader()
                    dr.Read()
                    ' A NULL route cannot be assigned to a String, so it throws and lands in the
                    ' catch, giving "", the same as a missing customer.
                    rota = dr("MC01ROTA")
                    dr.Close()
                Catch ex As Exception
                    rota = ""
                End Try
                ' Apart from the parameters, every header gets the same fixed values: 'N' for
                ' order type, 'S' for product price, 'A' for status, 'D' for price type, an empty
                ' OBS1, 'V' for sale type and 'N' for pre-sale status.
                Dim sqlInsert As String = "INSERT INTO MC130_PREVENDA(AN130_PEDIDO," &
                    "AD130_EMISSAO,AN130_CLIENTE,AN130_VENDEDOR,AC130_FRPGTO,AC130_TIPOPEDIDO," &
                    "AC130_BAIXARESTOQUE,AC130_PRECOPROD,AC130_SIT,AC130_TIPOPRECO,AC130_PLACA," &
                    "AC130_ORIGEM,AC130_OBS1,AC130_TIPOVENDA,AN130_PEDIDO_PALM,AC130_OBS2,AC130_SIT_PREVENDA)" &
                    "VALUES(@pedido,@emissao,@cliente,@vendedor,@frpgto,'N',@baixarest,'S','A','D',@placa,@origem,'','V',@pedidopalm,@obs,'N')"
                cn = New FbCommand(sqlInsert, conn, tr)
                cn.Parameters.AddWithValue("@pedido", idpedido)
                ' emi is parsed with the current culture, and .Date drops any time part, so only
                ' the day is stored.
                cn.Parameters.AddWithValue("@emissao", DateTime.Parse(listapedidos.pedidos(j).emi).Date)
                cn.Parameters.AddWithValue("@cliente", listapedidos.pedidos(j).cli)
                cn.Parameters.AddWithValue("@vendedor", listapedidos.pedidos(j).ven)
                ' Appending "" turns a missing fmr (Nothing) into an empty string, so the
                ' parameter is never null. The same trick is used for obsped and id_prod.
                cn.Parameters.AddWithValue("@frpgto", listapedidos.pedidos(j).fmr & "")
                cn.Parameters.AddWithValue("@baixarest", BaixarEst)
                cn.Parameters.AddWithValue("@placa", rota)
                ' The origin records the order's mobile ID with an "MB:" prefix, so id_ped 15 is
                ' stored as "MB:15". The bare ID goes into AN130_PEDIDO_PALM.
                cn.Parameters.AddWithValue("@origem", "MB:" & listapedidos.pedidos(j).id_ped)
                cn.Parameters.AddWithValue("@pedidopalm", listapedidos.pedidos(j).id_ped)
                cn.Parameters.AddWithValue("@obs", listapedidos.pedidos(j).obsped & "")
                cn.ExecuteNonQuery()

                Dim listaID As New List(Of ItemPedidoID)
                qtdeitens = 0
                For i = 0 To listapedidos.pedidos(j).itens.Count - 1
                    Dim newIDItem As New ItemPedidoID
                    ' Item IDs are collected in order for the reply. A product listed twice in an
                    ' order appears twice.
                    newIDItem.id_item = listapedidos.pedidos(j).itens(i).id_prod
                    listaID.Add(newIDItem)
                    'envia o comando de insert para cada item
                    qtdeitens = qtdeitens + 1
                    sqlInsert = "INSERT INTO MC140_ITEMPREVENDA(AN140_PEDIDO,AC140_PRODUTO,AN140_QTDE,AN140_VALOR,AN140_SAIDA,AN140_RETORNO)" &
                        "VALUES(@pedido,@produto,@qtde,@valor,0,0)"
                    cn = New FbCommand(sqlInsert, conn, tr)
                    cn.Parameters.AddWithValue("@pedido", idpedido)
                    cn.Parameters.AddWithValue("@produto", listapedidos.pedidos(j).itens(i).id_prod & "")
                    ' Quantities and prices may come with a comma or a dot as the decimal
                    ' separator. "2,5" becomes "2.5" and parses as 2.5 in the invariant culture. A
                    ' value with a thousands separator, such as "1.234,5", becomes "1.234.5" and
                    ' throws.
                    cn.Parameters.AddWithValue("@qtde", Decimal.Parse(listapedidos.pedidos(j).itens(i).qtd.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture))
                    cn.Parameters.AddWithValue("@valor", Decimal.Parse(listapedidos.pedidos(j).itens(i).vun.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture))
                    cn.ExecuteNonQuery()
                Next
                'coloca as informaçoes no objeto  para gerar o json
                newID = New ClassPedidoID
                ' The reply entry for the order uses the mobile order ID and seller, not the local
                ' number idpedido, which only appears in the on-screen message.
                newID.cod_empresa = codempresa
                newID.id_pedido = listapedidos.pedidos(j).id_ped
                newID.codigo_vendedor = listapedidos.pedidos(j).ven
                newID.items = listaID
                listaIDSPedidos.Add(newID)
                frmprincipal.txtResultado.AppendText("Pedido numero: " & idpedido & " Recebido com " & qtdeitens & " itens." & vbCrLf)
                frmprincipal.txtResultado.Refresh()
            Next
            ' The commit runs only after every order and item has been inserted. Any exception
            ' before this point leaves the method without committing.
            tr.Commit()
            conn.Close()
            frmprincipal.txtResultado.AppendText("Pedidos Recebidos com Sucesso!")
            frmprincipal.txtResultado.Refresh()
            ' The returned JSON is what Atualiza_pedidos sends to the service, and what gets
            ' stored for a later resend if that post fails.
            Dim retorno = "{" & ControlChars.Quote & "pedidosids" & ControlChars.Quote & ":" & serializer.Serialize(listaIDSPedidos) & "}"
            SalvaLog("atualizaPedidos.txt", retorno, "")
            Return retorno
        End Using

    End Function

    ''' <summary>
    ''' Posts the stored-order IDs with funcao=atualiza_status_pedidos. If the request stream cannot
    ''' be opened, the JSON is saved in MOBILE_TBL_ATUALIZA_PED for a later resend, the user is
    ''' warned, and Nothing is returned without closing the application. Reenvio marks such a
    ''' resend.
    ''' </summary>
    Public Function Atualiza_pedidos(conFB As String, Empresa As EmpresaClass, JsonIDPedidos As String, Reenvio As Boolean)

        Dim req As HttpWebRequest = WebRequest.CreateHttp(Empresa.EnderecoWS)
        Dim conn As New FbConnection(conFB)
        Dim SQLSalvaRetorno As String = ""

        Dim metodoPost As String

        metodoPost = "usuario=" & WebUtility.UrlEncode(Empresa.Usuario)
        metodoPost = metodoPost & "&senha=" & WebUtility.UrlEncode(Empresa.Senha)
        metodoPost = metodoPost & "&cod_empresa=" & Empresa.Codigo
        metodoPost = metodoPost & "&funcao=atualiza_status_pedidos"
        metodoPost = metodoPost & "&json=" & WebUtility.UrlEncode(JsonIDPedidos)

        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(metodoPost)

        req.Method = "POST"

        req.ContentType = "application/x-www-form-urlencoded"

        req.ContentLength = Encoding.UTF8.GetBytes(metodoPost).Length

        Try
            Dim stream As Stream = req.GetRequestStream()
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()
        Catch ex As Exception
            ' Only the JSON column is given, so the other columns of the pending row, such as
            ' ENVIADO, take whatever the table provides.
            SQLSalvaRetorno = "INSERT INTO MOBILE_TBL_ATUALIZA_PED(JSON) VALUES(@json)"
            conn.Open()
            Dim cn As New FbCommand(SQLSalvaRetorno, conn)
            cn.Parameters.AddWithValue("@json", JsonIDPedidos & "")
            cn.ExecuteNonQuery()
            conn.Close()
            MessageBox.Show("Não foi possivel se conecetar com o servidor, Por favor verifique a internet e tente mais tarde", "MC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End Try

        Dim WResp As WebResponse = req.GetResponse()
        Dim loSr As New IO.StreamReader(WResp.GetResponseStream())
        Dim postData As String = loSr.ReadToEnd()
        ' Any reply other than exactly "ok" is shown and the result is False, so pending rows are
        ' not marked as sent.
        If postData <> "ok" Then
            MessageBox.Show(postData)
            loSr.Close()
            req.Abort()
            Return False
        End If
        If Reenvio = True Then
            ' With no WHERE clause, a successful resend marks every row in MOBILE_TBL_ATUALIZA_PED
            ' as sent, not only the one whose JSON was posted.
            SQLSalvaRetorno = "UPDATE MOBILE_TBL_ATUALIZA_PED SET ENVIADO = 'S'"
            conn.Open()
            Dim cn As New FbCommand(SQLSalvaRetorno, conn)
            cn.ExecuteNonQuery()
            conn.Close()
        End If
        loSr.Close()
        ' Abort after reading releases the request's connection. The response has already been
        ' fully consumed at this point.
        req.Abort()
        Return True

    End Function

    ''' <summary>
    ''' Checks the company's credentials with funcao=consulta_usuario. It returns "ok" when the
    ''' reply contains "cn", or otherwise the reply text itself. If reading the response throws, the
    ''' message is shown and retorno stays Nothing.
    ''' </summary>
    Public Function TestaUsuario(Empresa As EmpresaClass)
        Dim retorno As String


        Dim req As HttpWebRequest = WebRequest.CreateHttp(Empresa.EnderecoWS)
        Dim WResp As WebResponse
        Dim metodoPost As String
        metodoPost = "usuario=" & WebUtility.UrlEncode(Empresa.Usuario)
        metodoPost = metodoPost & "&senha=" & WebUtility.UrlEncode(Empresa.Senha)
        metodoPost = metodoPost & "&cod_empresa=" & Empresa.Codigo
        metodoPost = metodoPost & "&funcao=consulta_usuario"

        req.Method = "POST"

        req.ContentType = "application/x-www-form-urlencoded"

        req.ContentLength = Encoding.UTF8.GetBytes(metodoPost).Length

        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(metodoPost)
        Try
            Dim stream As Stream = req.GetRequestStream()
            stream.Write(byteArray, 0, byteArray.Length)
            stream.Close()
        Catch ex As Exception
            MessageBox.Show("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", "MC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Exit Function
        End Try

        Try

            WResp = req.GetResponse()

            Dim loSr As New IO.StreamReader(WResp.GetResponseStream())
            Dim postData As String = loSr.ReadToEnd()
            loSr.Close()

            ' The check is a case-sensitive substring test, so any reply containing "cn" anywhere
            ' counts as success.
            If postData.Contains("cn") Then
                retorno = "ok"
            Else
                MessageBox.Show(postData, "MC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
                retorno = postData
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "MC Integração Venda Facil", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Exit Try jumps to the Return below, so after an error the function returns the unset
            ' retorno.
            Exit Try
        End Try
        Return retorno
    End Function

End Module

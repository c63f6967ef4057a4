Imports Newtonsoft.Json.Linq

Public Class EnvioTeste
    ''' <summary>
    ''' Fills one row in each auxiliary table plus two products and two customers, with quotes,
    ''' '&amp;', '%' and '+' in the values. The 2020 dates keep every product and customer older
    ''' than the version a full load records for today, so an incremental run picks up only rows
    ''' later moved to CURRENT_DATE.
    ''' </summary>
    Sub PreencheErp()
        Sql("INSERT INTO MC04REP (AC04CODIGO, AC04NOME) VALUES ('1', 'VENDEDOR UM')")
        Sql("INSERT INTO MC03_UNIDADE_FISCAL VALUES ('UN', 'UNIDADE & CAIXA 100%')")
        Sql("INSERT INTO MC12GRUPO VALUES ('1', 'BEBIDAS')")
        Sql("INSERT INTO MC31SUBGRUPO VALUES ('1', '1', 'REFRIGERANTES')")
        Sql("INSERT INTO MC444_COND_PGTO VALUES (1, 'A VISTA', 1)")
        Sql("INSERT INTO MC09CREC (AC09DUP, AN09CLIENTE, AD09VCTO, AN09VALOR, AC09SIT) VALUES ('D-1', 1, '2020-02-05', 150, 'N')")
        Sql("INSERT INTO MC13ROTACARGA VALUES ('R1', 'ROTA CENTRO')")
        Sql("INSERT INTO MC03PRO (AC03CODI, AC03DESC, AD03DTAP, AD03DTVE, AD03DTCO) VALUES ('1001', 'O''BRIEN & FILHOS 10%', '2020-01-10', '2020-01-10', '2020-01-10')")
        Sql("INSERT INTO MC03PRO (AC03CODI, AC03DESC, AD03DTAP, AD03DTVE, AD03DTCO) VALUES ('1002', 'AGUA', '2020-01-10', '2020-01-10', '2020-01-10')")
        Sql("INSERT INTO MC01CLIENTE (MC01CODIGO, MC01NOME, MC01_DT_ALTERACAO) VALUES (1, 'MERCADO UM + FILHOS & CIA', '2020-01-10')")
        Sql("INSERT INTO MC01CLIENTE (MC01CODIGO, MC01NOME, MC01_DT_ALTERACAO) VALUES (2, 'MERCADO DOIS', '2020-01-10')")
    End Sub

    ''' <summary>
    ''' Sets the full-load check box and presses the send button; False makes an incremental load.
    ''' </summary>
    Sub Envia(completa As Boolean)
        MyProject.Forms.FrmPrincipal.chkCargaCompleta.Checked = completa
        MyProject.Forms.FrmPrincipal.btnEnviaDados.PerformClick()
    End Sub

    <Fact>
    Sub CargaCompletaEnviaTodasAsTabelas()
        PreparaAmbiente()
        PreencheErp()
        Entra("vendedor", "1234")
        ' A full load with the balance flag set sends every product too.
        MyProject.Forms.FrmPrincipal.Empresa.EnviaSaldo = True
        Envia(True)

        ' PreencheErp put one row in each of these tables, and the stub files each post under the
        ' name of the JSON's first property.
        For Each tabela As String In {"vendedores", "unidade", "grupo", "subgrupo", "formas_pagamento", "duplicatas", "rotas"}
            Assert.Single(Recebidos(tabela))
        Next
        Assert.Equal(2, Recebidos("produtos").Count)
        Assert.Equal(2, Recebidos("cliente").Count)
        ' Product values lose quotes and '%', and '&' becomes 'e'.
        Assert.Equal("OBRIEN e FILHOS 10", CStr(Recebidos("produtos").Where(Function(p) CStr(p("PRO")) = "1001").Single()("DESC")))
        ' The other tables' values and the customers' arrive whole.
        Assert.Equal("UNIDADE & CAIXA 100%", CStr(Recebidos("unidade")(0)("DESC")))
        Assert.Equal("MERCADO UM + FILHOS & CIA", CStr(Recebidos("cliente").Where(Function(c) CStr(c("ID")) = "1").Single()("NOM")))
        Assert.EndsWith("Dados Enviados com Sucesso!!!" & vbNewLine, MyProject.Forms.FrmPrincipal.txtStatusEnvio.Text)
        ' The customer log is written under logs/ in the working folder that PreparaAmbiente made.
        Assert.Contains("MERCADO DOIS", File.ReadAllText("logs/geraClientes.txt"))
        Assert.Empty(Mensagens)
    End Sub

    <Fact>
    Sub CargaIncrementalEnviaSoOQueMudouDesdeAVersao()
        PreparaAmbiente()
        PreencheErp()
        Entra("vendedor", "1234")
        Envia(True)
        ' Removing the stub's merged rows leaves only what the incremental run sends, since Junta
        ' merges new rows with the stored ones.
        File.Delete(Path.Combine(PastaWS, "1", "produtos.json"))
        File.Delete(Path.Combine(PastaWS, "1", "cliente.json"))
        ' Only product 1002 and customer 2 now carry today's date, which is the date of the
        ' version the full load recorded.
        Sql("UPDATE MC03PRO SET AD03DTVE = CURRENT_DATE WHERE AC03CODI = '1002'")
        Sql("UPDATE MC01CLIENTE SET MC01_DT_ALTERACAO = CURRENT_DATE WHERE MC01CODIGO = 2")

        Envia(False)
        Assert.Equal({"1002"}, Recebidos("produtos").Select(Function(p) CStr(p("PRO"))))
        Assert.Equal({"2"}, Recebidos("cliente").Select(Function(c) CStr(c("ID"))))
        ' The version queries give their connections back, so the next run gets through too.
        Envia(False)
        Assert.EndsWith("Dados Enviados com Sucesso!!!" & vbNewLine, MyProject.Forms.FrmPrincipal.txtStatusEnvio.Text)
        Assert.Empty(Mensagens)
    End Sub

    <Fact>
    Sub ServicoForaDoArNoEnvioAvisaEPara()
        PreparaAmbiente()
        PreencheErp()
        Entra("vendedor", "1234")
        ' Nothing listens on port 1, so the post fails.
        MyProject.Forms.FrmPrincipal.Empresa.EnderecoWS = "http://localhost:1/ws/mobile/"
        ' Called directly rather than through the send button.
        MyProject.Forms.FrmPrincipal.EnviaDados()

        Assert.Contains("Não foi possivel se convetar com o servidor, Por favor verifique a internet e tente mais tarde", Mensagens)
    End Sub

    <Fact>
    Sub SemVersaoNoServicoNaoEnviaProdutosNemClientes()
        PreparaAmbiente()
        PreencheErp()
        Entra("vendedor", "1234")
        ' No full load has run, so the stub answers null to both version queries.
        Envia(False)

        Assert.Equal({"Carga de Produtos nao Localizada, Favor realizar uma CARGA COMPLETA ", "Carga de Clientes nao Localizada, Favor realizar uma CARGA COMPLETA "}, Mensagens)
        Assert.Null(Recebidos("produtos"))
        Assert.Null(Recebidos("cliente"))
        ' The other tables are still sent.
        Assert.Single(Recebidos("unidade"))
    End Sub

    <Fact>
    Sub OutroTipoDeUsuarioEnviaSoUnidadesGruposSubgruposEProdutos()
        PreparaAmbiente()
        PreencheErp()
        ' The consulta user's type is co.
        Entra("consulta", "1234")
        Envia(True)

        ' Version files are left out. Sorted, only these four tables reached the stub, so
        ' vendedores, formas_pagamento, duplicatas, rotas and cliente were not sent.
        Assert.Equal({"grupo", "produtos", "subgrupo", "unidade"},
                     Directory.GetFiles(Path.Combine(PastaWS, "1")).Select(Function(f) Path.GetFileNameWithoutExtension(f)).Where(Function(f) Not f.StartsWith("versao")).OrderBy(Function(f) f))
    End Sub

    <Fact>
    Sub MaisDeMilClientesVaoEmLotesEChegamTodos()
        PreparaAmbiente()
        ' A Firebird block inserts customers 1 to 1500, with no other ERP data.
        Sql("EXECUTE BLOCK AS DECLARE i INTEGER = 1; BEGIN WHILE (i <= 1500) DO BEGIN INSERT INTO MC01CLIENTE (MC01CODIGO, MC01NOME) VALUES (:i, 'CLIENTE ' || :i); i = i + 1; END END")
        Entra("vendedor", "1234")
        Envia(True)

        ' Both batches merge by ID at the stub, so all 1500 are there.
        Assert.Equal(1500, Recebidos("cliente").Count)
        ' Each post records a version at the service: 1000 and then 500.
        Assert.Equal(2, CInt(JObject.Parse(File.ReadAllText(Path.Combine(PastaWS, "1", "versao_clientes.json")))("versao_clientes")(0)("id_versao")))
        ' The status line counts the whole total, not a batch.
        Assert.Contains("Enviando Cadastro de Clientes... 1500 Enviados OK!", MyProject.Forms.FrmPrincipal.txtStatusEnvio.Text)
    End Sub
End Class

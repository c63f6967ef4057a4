Imports Newtonsoft.Json.Linq

Public Class RecebimentoTeste
    ''' <summary>
    ''' The quantity 2,5 uses a comma while the unit price uses a dot; the first test expects the
    ''' quantity stored as 2.5.
    ''' </summary>
    Const Pedido57 As String = "{""cod_empresa"":""1"",""id_ped"":57,""cli"":5,""ven"":3,""emi"":""2026-12-10"",""fmr"":""1"",""obsped"":""cedo"",""itens"":[{""id_prod"":""1001"",""qtd"":""2,5"",""vun"":""7.5""},{""id_prod"":""1002"",""qtd"":""1"",""vun"":""20""}]}"
    ''' <summary>
    ''' Has no fmr or obsped, and the first test still expects it saved as pre-sale 43.
    ''' </summary>
    Const Pedido58 As String = "{""cod_empresa"":""1"",""id_ped"":58,""cli"":5,""ven"":3,""emi"":""2026-12-11"",""itens"":[{""id_prod"":""1001"",""qtd"":""3"",""vun"":""7.5""}]}"
    Const NenhumPedido As String = "Não Localizado pedidos a serem descarregados!"

    Sub PedidosNoServico(ParamArray pedidos As String())
        File.WriteAllText(Path.Combine(PastaWS, "pedidos.json"), "{""pedidos"":[" & String.Join(",", pedidos) & "]}")
    End Sub

    Sub Recebe()
        MyProject.Forms.FrmPrincipal.TabGeral.SelectedTab = MyProject.Forms.FrmPrincipal.tabRecebimento
        MyProject.Forms.FrmPrincipal.btnBaixaPedidos.PerformClick()
    End Sub

    <Fact>
    Sub PedidosDoServicoViramPrevendasUmaVezSo()
        PreparaAmbiente()
        ' Route R7 is expected back as AC130_PLACA on order 57's pre-sale.
        Sql("INSERT INTO MC01CLIENTE (MC01CODIGO, MC01ROTA) VALUES (5, 'R7')")
        ' With pre-sale 41 already there, orders 57 and 58 are expected to become 42 and 43.
        Sql("INSERT INTO MC130_PREVENDA (AN130_PEDIDO) VALUES (41)")
        PedidosNoServico(Pedido57, Pedido58)
        Entra("vendedor", "1234")
        Recebe()

        Assert.Equal("MB:57", Sql("select AC130_ORIGEM from MC130_PREVENDA where AN130_PEDIDO = 42 and AN130_PEDIDO_PALM = 57 and AC130_PLACA = 'R7' and AN130_CLIENTE = 5 and AD130_EMISSAO = '2026-12-10'"))
        Assert.Equal("MB:58", Sql("select AC130_ORIGEM from MC130_PREVENDA where AN130_PEDIDO = 43 and AN130_PEDIDO_PALM = 58"))
        Assert.Equal(2.5D, CDec(Sql("select AN140_QTDE from MC140_ITEMPREVENDA where AN140_PEDIDO = 42 and AC140_PRODUTO = '1001'")))
        ' Two items come from order 57 and one from order 58.
        Assert.Equal(3L, CLng(Sql("select count(*) from MC140_ITEMPREVENDA")))
        Assert.Equal("Pedido numero: 42 Recebido com 2 itens." & vbCrLf & "Pedido numero: 43 Recebido com 1 itens." & vbCrLf & "Pedidos Recebidos com Sucesso!",
                     MyProject.Forms.FrmPrincipal.txtResultado.Text)

        ' The service returns them no more: nothing is written, and the history is still saved.
        Recebe()
        Assert.Equal({NenhumPedido}, Mensagens)
        ' Pre-sale 41 from the setup plus 42 and 43.
        Assert.Equal(3L, CLng(Sql("select count(*) from MC130_PREVENDA")))
        Assert.Contains(NenhumPedido, File.ReadAllText("logs/logRecebimentos.txt"))
        ' Every connection the program opened is given back: only this query's own is left.
        FbConnection.ClearAllPools()
        Assert.Equal(1, Sql("select count(*) from mon$attachments where mon$system_flag = 0"))
    End Sub

    <Fact>
    Sub ItemInvalidoNaoDeixaNadaGravadoEOsPedidosFicamNoServico()
        PreparaAmbiente()
        PedidosNoServico(Pedido58, Pedido57.Replace("""qtd"":""1""", """qtd"":""um"""))
        Entra("vendedor", "1234")
        ' Pedido58 comes first and is valid, yet the bad quantity in the second order leaves none
        ' of Pedido58 in the tables below.
        Assert.Throws(Of FormatException)(Sub() Recebe())

        Assert.Equal(0, Sql("select count(*) from MC130_PREVENDA"))
        Assert.Equal(0, Sql("select count(*) from MC140_ITEMPREVENDA"))
        ' Neither order was flagged recebido, so both would be offered again.
        Assert.Equal(2, JObject.Parse(File.ReadAllText(Path.Combine(PastaWS, "pedidos.json")))("pedidos").Count(Function(p) p("recebido") Is Nothing))
    End Sub

    <Fact>
    Sub AtualizacaoQueNaoChegaFicaGuardadaEVaiNoProximoRecebimento()
        PreparaAmbiente()
        PedidosNoServico(Pedido57)
        Entra("vendedor", "1234")
        Dim empresa As EmpresaClass = MyProject.Forms.FrmPrincipal.Empresa
        Dim foraDoAr As New EmpresaClass With {.Codigo = empresa.Codigo, .Usuario = empresa.Usuario, .Senha = empresa.Senha, .EnderecoWS = "http://localhost:1/ws/mobile/"}
        ' With the service unreachable, the update is kept in MOBILE_TBL_ATUALIZA_PED with ENVIADO
        ' = 'N'.
        Funcoes.Atualiza_pedidos(conFB, foraDoAr, "{""pedidosids"":[{""cod_empresa"":""1"",""id_pedido"":""57""}]}", False)
        Assert.Equal("N", Sql("select ENVIADO from MOBILE_TBL_ATUALIZA_PED"))

        Recebe()
        ' The kept update is sent before the orders are asked for, so order 57 is not offered again.
        Assert.Equal("S", Sql("select ENVIADO from MOBILE_TBL_ATUALIZA_PED"))
        Assert.Equal(NenhumPedido, Mensagens.Last())
        Assert.Equal(0L, CLng(Sql("select count(*) from MC130_PREVENDA")))
    End Sub

    <Fact>
    Sub HistoricoAcimaDeDoisMilhoesDeBytesViraBackup()
        PreparaAmbiente()
        ' 2,000,001 single-byte characters, one byte over the limit that the test's name gives.
        File.WriteAllText("logs/logRecebimentos.txt", New String("x"c, 2000001))
        Funcoes.SalvaHistorico("Pedido numero: 1")

        ' The old file moves whole to a backup whose name starts with logRecebimentos.txt_BKP_,
        ' and the new log holds only the new line.
        Assert.Equal(2000001, New FileInfo(Directory.GetFiles("logs", "logRecebimentos.txt_BKP_*").Single()).Length)
        Dim atual As String = File.ReadAllText("logs/logRecebimentos.txt")
        Assert.Contains("Pedido numero: 1", atual)
        Assert.DoesNotContain("x", atual)
    End Sub
End Class

''' <summary>
''' Showing the login window prepares the ERP database. It creates the two mobile tables, adds
''' columns to MC130_PREVENDA and MC04REP, turns an empty AC03CFAB into '0' and installs a numbering
''' trigger. A second showing on the same database does all this again without any message. The
''' second test checks that the database login comes only from McBancoFB.ini.
''' </summary>
Public Class InicioTeste
    <Fact>
    Sub CargaDoLoginPreparaOBancoEPodeSerRepetida()
        PreparaAmbiente()
        ' An empty AC03CFAB, which is read back as '0' below once the login window has loaded.
        Sql("INSERT INTO MC03PRO (AC03CODI, AC03CFAB) VALUES ('1', '')")
        MyProject.Forms.FrmLogin.Show()

        Assert.Equal(2, Sql("select count(*) from rdb$relations where rdb$relation_name in ('MOBILE_TBL_ATUALIZA_PED', 'MOBILE_TBL_USUARIO_WS')"))
        Assert.Equal(1, Sql("select count(*) from rdb$relation_fields where rdb$relation_name = 'MC130_PREVENDA' and rdb$field_name = 'AN130_PEDIDO_PALM'"))
        Assert.Equal(1, Sql("select count(*) from rdb$relation_fields where rdb$relation_name = 'MC04REP' and rdb$field_name = 'AC04_TIPO_PRECO'"))
        Assert.Equal("0", Sql("select AC03CFAB from MC03PRO"))
        ' The trigger numbers the pending status updates from the generator.
        Sql("INSERT INTO MOBILE_TBL_ATUALIZA_PED (JSON) VALUES ('{}')")
        Assert.Equal(1, Sql("select ID from MOBILE_TBL_ATUALIZA_PED"))

        ' A fresh form runs the preparation a second time on the same database.
        MyProject.Forms.FrmLogin = Nothing
        MyProject.Forms.FrmLogin.Show()
        Assert.Empty(Mensagens)
    End Sub

    <Fact>
    Sub ArquivoDeConfiguracaoDaOBancoEOLogin()
        PreparaAmbiente()
        Dim ini As String = Path.Combine(Application.StartupPath, "McBancoFB.ini")
        Dim texto As String = File.ReadAllText(ini)
        File.Delete(ini)
        MyProject.Forms.FrmLogin.Show()
        Assert.Equal({"Nao foi localizado o arquivo de configuração de base de dados"}, Mensagens)
        Assert.True(MyProject.Forms.FrmLogin.Visible)

        ' The database login is the file's: with another password the database is not reached.
        MyProject.Forms.FrmLogin = Nothing
        File.WriteAllText(ini, texto.Replace("SENHA=masterkey", "SENHA=errada"))
        MyProject.Forms.FrmLogin.Show()
        Assert.Equal(0, Sql("select count(*) from rdb$relations where rdb$relation_name = 'MOBILE_TBL_USUARIO_WS'"))
    End Sub
End Class

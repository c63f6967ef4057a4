Public Class LoginTeste
    <Fact>
    Sub LoginGuardaOUsuarioEAbreAPrincipalEOProximoInicioOTraz()
        PreparaAmbiente()
        Entra("vendedor", "1234")

        Assert.True(MyProject.Forms.FrmPrincipal.Visible)
        Assert.Equal("vf", MyProject.Forms.FrmPrincipal.Empresa.TipoUsuario)
        ' Both tabs are shown for a user of type vf, while a co user loses the receiving tab.
        Assert.Equal(2, MyProject.Forms.FrmPrincipal.TabGeral.TabPages.Count)
        Assert.Equal("vendedor", Sql("select USUARIO from MOBILE_TBL_USUARIO_WS where COD_EMPRESA = 1 and SENHA = '1234' and TP_USUARIO = 'vf'"))

        ' The next start fills the user from the saved row and logs in with the saved password.
        MyProject.Forms.FrmLogin = Nothing
        MyProject.Forms.FrmPrincipal = Nothing
        Dim login As FrmLogin = MyProject.Forms.FrmLogin
        login.Show()
        Assert.Equal("vendedor", login.txtUsuario.Text)
        ' The box shows seven asterisks for a four-character saved password.
        Assert.Equal("*******", login.txtsenha.Text)
        login.cmdAcessar.PerformClick()
        Assert.True(MyProject.Forms.FrmPrincipal.Visible)
        Assert.Empty(Mensagens)
    End Sub

    <Fact>
    Sub UsuarioESenhaComSimbolosChegamInteirosAoServico()
        PreparaAmbiente()
        ' The stub splits the post body on '&' and '=', so these characters reach it intact only
        ' if the program URL-encodes them.
        Entra("loja&cia", "senha>")

        Assert.True(MyProject.Forms.FrmPrincipal.Visible)
        Assert.Equal("ok", Funcoes.TestaUsuario(MyProject.Forms.FrmPrincipal.Empresa))
    End Sub

    <Fact>
    Sub UsuarioDeConsultaNaoVeORecebimento()
        PreparaAmbiente()
        Entra("consulta", "1234")

        Assert.Equal("co", MyProject.Forms.FrmPrincipal.Empresa.TipoUsuario)
        Assert.DoesNotContain(MyProject.Forms.FrmPrincipal.tabRecebimento, MyProject.Forms.FrmPrincipal.TabGeral.TabPages.Cast(Of TabPage))
    End Sub

    <Fact>
    Sub SenhaErradaMostraARecusa()
        PreparaAmbiente()
        Entra("vendedor", "errada")

        ' The stub's refusal text is shown as the program's message.
        Assert.Equal({"Usuario ou senha invalidos"}, Mensagens)
        Assert.False(MyProject.Forms.FrmPrincipal.Visible)
        Assert.Equal(0, Sql("select count(*) from MOBILE_TBL_USUARIO_WS"))
    End Sub

    <Fact>
    Sub CampoVazioAvisaENaoPosta()
        PreparaAmbiente()
        Entra("vendedor", "")

        ' A post with an empty password would be refused by the service with a second message.
        Assert.Equal({"O Campo de senha e/ou Usuario não podem estar vazios"}, Mensagens)
        Assert.False(MyProject.Forms.FrmPrincipal.Visible)
    End Sub
End Class

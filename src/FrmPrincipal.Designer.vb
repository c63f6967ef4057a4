<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmPrincipal
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmPrincipal))
        Me.tabRecebimento = New System.Windows.Forms.TabPage()
        Me.lblliberaconfig = New System.Windows.Forms.Label()
        Me.txtResultado = New System.Windows.Forms.TextBox()
        Me.btnBaixaPedidos = New System.Windows.Forms.Button()
        Me.tabEnvio = New System.Windows.Forms.TabPage()
        Me.chkCargaCompleta = New System.Windows.Forms.CheckBox()
        Me.btnEnviaDados = New System.Windows.Forms.Button()
        Me.txtStatusEnvio = New System.Windows.Forms.TextBox()
        Me.TabGeral = New System.Windows.Forms.TabControl()
        Me.tabRecebimento.SuspendLayout()
        Me.tabEnvio.SuspendLayout()
        Me.TabGeral.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabRecebimento
        '
        Me.tabRecebimento.Controls.Add(Me.lblliberaconfig)
        Me.tabRecebimento.Controls.Add(Me.txtResultado)
        Me.tabRecebimento.Controls.Add(Me.btnBaixaPedidos)
        Me.tabRecebimento.Location = New System.Drawing.Point(4, 22)
        Me.tabRecebimento.Name = "tabRecebimento"
        Me.tabRecebimento.Size = New System.Drawing.Size(319, 263)
        Me.tabRecebimento.TabIndex = 2
        Me.tabRecebimento.Text = "Recebimento"
        Me.tabRecebimento.UseVisualStyleBackColor = True
        '
        'lblliberaconfig
        '
        Me.lblliberaconfig.AutoSize = True
        Me.lblliberaconfig.ForeColor = System.Drawing.SystemColors.ButtonHighlight
        Me.lblliberaconfig.Location = New System.Drawing.Point(222, 239)
        Me.lblliberaconfig.Name = "lblliberaconfig"
        Me.lblliberaconfig.Size = New System.Drawing.Size(88, 13)
        Me.lblliberaconfig.TabIndex = 15
        Me.lblliberaconfig.Text = "LIBERA CONFIG"
        '
        'txtResultado
        '
        Me.txtResultado.Location = New System.Drawing.Point(2, 57)
        Me.txtResultado.Multiline = True
        Me.txtResultado.Name = "txtResultado"
        Me.txtResultado.ReadOnly = True
        Me.txtResultado.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResultado.Size = New System.Drawing.Size(313, 179)
        Me.txtResultado.TabIndex = 9
        '
        'btnBaixaPedidos
        '
        Me.btnBaixaPedidos.Image = Global.Integracao_mobile.My.Resources.Resources.down
        Me.btnBaixaPedidos.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnBaixaPedidos.Location = New System.Drawing.Point(7, 3)
        Me.btnBaixaPedidos.Name = "btnBaixaPedidos"
        Me.btnBaixaPedidos.Size = New System.Drawing.Size(308, 50)
        Me.btnBaixaPedidos.TabIndex = 8
        Me.btnBaixaPedidos.Text = "Recebe Pedidos"
        Me.btnBaixaPedidos.UseVisualStyleBackColor = True
        '
        'tabEnvio
        '
        Me.tabEnvio.Controls.Add(Me.chkCargaCompleta)
        Me.tabEnvio.Controls.Add(Me.btnEnviaDados)
        Me.tabEnvio.Controls.Add(Me.txtStatusEnvio)
        Me.tabEnvio.Location = New System.Drawing.Point(4, 22)
        Me.tabEnvio.Name = "tabEnvio"
        Me.tabEnvio.Padding = New System.Windows.Forms.Padding(3)
        Me.tabEnvio.Size = New System.Drawing.Size(319, 263)
        Me.tabEnvio.TabIndex = 0
        Me.tabEnvio.Text = "Envio"
        Me.tabEnvio.UseVisualStyleBackColor = True
        '
        'chkCargaCompleta
        '
        Me.chkCargaCompleta.AutoSize = True
        Me.chkCargaCompleta.Location = New System.Drawing.Point(3, 243)
        Me.chkCargaCompleta.Name = "chkCargaCompleta"
        Me.chkCargaCompleta.Size = New System.Drawing.Size(101, 17)
        Me.chkCargaCompleta.TabIndex = 13
        Me.chkCargaCompleta.Text = "Carga Completa"
        Me.chkCargaCompleta.UseVisualStyleBackColor = True
        '
        'btnEnviaDados
        '
        Me.btnEnviaDados.Image = Global.Integracao_mobile.My.Resources.Resources.up
        Me.btnEnviaDados.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnEnviaDados.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.btnEnviaDados.Location = New System.Drawing.Point(6, 5)
        Me.btnEnviaDados.Name = "btnEnviaDados"
        Me.btnEnviaDados.Size = New System.Drawing.Size(308, 53)
        Me.btnEnviaDados.TabIndex = 12
        Me.btnEnviaDados.Text = "Envia Dados"
        Me.btnEnviaDados.UseVisualStyleBackColor = True
        '
        'txtStatusEnvio
        '
        Me.txtStatusEnvio.Location = New System.Drawing.Point(3, 64)
        Me.txtStatusEnvio.Multiline = True
        Me.txtStatusEnvio.Name = "txtStatusEnvio"
        Me.txtStatusEnvio.ReadOnly = True
        Me.txtStatusEnvio.Size = New System.Drawing.Size(309, 173)
        Me.txtStatusEnvio.TabIndex = 4
        '
        'TabGeral
        '
        Me.TabGeral.Controls.Add(Me.tabEnvio)
        Me.TabGeral.Controls.Add(Me.tabRecebimento)
        Me.TabGeral.ImeMode = System.Windows.Forms.ImeMode.Off
        Me.TabGeral.Location = New System.Drawing.Point(0, 2)
        Me.TabGeral.Name = "TabGeral"
        Me.TabGeral.SelectedIndex = 0
        Me.TabGeral.Size = New System.Drawing.Size(327, 289)
        Me.TabGeral.TabIndex = 11
        '
        'FrmPrincipal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(332, 293)
        Me.Controls.Add(Me.TabGeral)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmPrincipal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Integração Mobile 2.01"
        Me.tabRecebimento.ResumeLayout(False)
        Me.tabRecebimento.PerformLayout()
        Me.tabEnvio.ResumeLayout(False)
        Me.tabEnvio.PerformLayout()
        Me.TabGeral.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tabRecebimento As System.Windows.Forms.TabPage
    Friend WithEvents lblliberaconfig As System.Windows.Forms.Label
    Friend WithEvents txtResultado As System.Windows.Forms.TextBox
    Friend WithEvents btnBaixaPedidos As System.Windows.Forms.Button
    Friend WithEvents tabEnvio As System.Windows.Forms.TabPage
    Friend WithEvents chkCargaCompleta As System.Windows.Forms.CheckBox
    Friend WithEvents btnEnviaDados As System.Windows.Forms.Button
    Friend WithEvents txtStatusEnvio As System.Windows.Forms.TextBox
    Friend WithEvents TabGeral As System.Windows.Forms.TabControl

End Class

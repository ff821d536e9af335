<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmConfiguracoes
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.abas = New System.Windows.Forms.TabControl()
        Me.abaEmail = New System.Windows.Forms.TabPage()
        Me.tabelaEmail = New System.Windows.Forms.TableLayoutPanel()
        Me.txtRemetente = New System.Windows.Forms.TextBox()
        Me.txtSmtp = New System.Windows.Forms.TextBox()
        Me.txtPorta = New System.Windows.Forms.TextBox()
        Me.txtUsuario = New System.Windows.Forms.TextBox()
        Me.txtSenha = New System.Windows.Forms.TextBox()
        Me.chkSSL = New System.Windows.Forms.CheckBox()
        Me.botaoSalvar = New System.Windows.Forms.Button()
        Me.botaoCancelar = New System.Windows.Forms.Button()
        Me.abas.SuspendLayout()
        Me.abaEmail.SuspendLayout()
        Me.tabelaEmail.SuspendLayout()
        Me.SuspendLayout()
        '
        'abas
        '
        Me.abas.Controls.Add(Me.abaEmail)
        Me.abas.Location = New System.Drawing.Point(8, 8)
        Me.abas.Size = New System.Drawing.Size(420, 230)
        '
        'abaEmail
        '
        Me.abaEmail.Controls.Add(Me.tabelaEmail)
        Me.abaEmail.Text = "E-mail"
        '
        'tabelaEmail
        '
        Me.tabelaEmail.ColumnCount = 2
        Me.tabelaEmail.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 130.0!))
        Me.tabelaEmail.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tabelaEmail.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabelaEmail.Padding = New System.Windows.Forms.Padding(6)
        AdicionaLinha("Remetente", Me.txtRemetente)
        AdicionaLinha("Servidor SMTP", Me.txtSmtp)
        AdicionaLinha("Porta", Me.txtPorta)
        AdicionaLinha("Usuário", Me.txtUsuario)
        AdicionaLinha("Senha", Me.txtSenha)
        Me.txtSenha.UseSystemPasswordChar = True
        Me.chkSSL.Text = "Usar SSL"
        AdicionaLinha("", Me.chkSSL)
        '
        'botaoSalvar
        '
        Me.botaoSalvar.Location = New System.Drawing.Point(272, 246)
        Me.botaoSalvar.Size = New System.Drawing.Size(75, 26)
        Me.botaoSalvar.Text = "Salvar"
        '
        'botaoCancelar
        '
        Me.botaoCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.botaoCancelar.Location = New System.Drawing.Point(353, 246)
        Me.botaoCancelar.Size = New System.Drawing.Size(75, 26)
        Me.botaoCancelar.Text = "Cancelar"
        '
        'frmConfiguracoes
        '
        Me.AcceptButton = Me.botaoSalvar
        Me.CancelButton = Me.botaoCancelar
        Me.ClientSize = New System.Drawing.Size(436, 280)
        Me.Controls.Add(Me.abas)
        Me.Controls.Add(Me.botaoSalvar)
        Me.Controls.Add(Me.botaoCancelar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfiguracoes"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Configurações"
        Me.tabelaEmail.ResumeLayout(False)
        Me.abaEmail.ResumeLayout(False)
        Me.abas.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Private Sub AdicionaLinha(texto As String, controle As System.Windows.Forms.Control)
        controle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabelaEmail.Controls.Add(New System.Windows.Forms.Label() With {.Text = texto, .Dock = System.Windows.Forms.DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft})
        Me.tabelaEmail.Controls.Add(controle)
    End Sub

    Friend WithEvents abas As System.Windows.Forms.TabControl
    Friend WithEvents abaEmail As System.Windows.Forms.TabPage
    Friend WithEvents tabelaEmail As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents txtRemetente As System.Windows.Forms.TextBox
    Friend WithEvents txtSmtp As System.Windows.Forms.TextBox
    Friend WithEvents txtPorta As System.Windows.Forms.TextBox
    Friend WithEvents txtUsuario As System.Windows.Forms.TextBox
    Friend WithEvents txtSenha As System.Windows.Forms.TextBox
    Friend WithEvents chkSSL As System.Windows.Forms.CheckBox
    Friend WithEvents botaoSalvar As System.Windows.Forms.Button
    Friend WithEvents botaoCancelar As System.Windows.Forms.Button
End Class

''' <summary>
''' Settings of the program held in config.db (objConfiguracao). The result screens open it on the
''' e-mail tab when no sender is set yet.
''' </summary>
Public Class frmConfiguracoes

    Public Enum eAbaInicial
        Email
    End Enum

    Public Sub New(abaInicial As eAbaInicial)
        InitializeComponent()
        If abaInicial = eAbaInicial.Email Then abas.SelectedTab = abaEmail
    End Sub

    Private Sub frmConfiguracoes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtRemetente.Text = objConfiguracao.EmailRemetente
        txtSmtp.Text = objConfiguracao.EmailSmtp
        txtPorta.Text = objConfiguracao.EmailPorta
        txtUsuario.Text = objConfiguracao.EmailUsuario
        txtSenha.Text = objConfiguracao.EmailSenha
        chkSSL.Checked = objConfiguracao.EmailSSL
    End Sub

    Private Sub botaoSalvar_Click(sender As Object, e As EventArgs) Handles botaoSalvar.Click
        objConfiguracao.EmailRemetente = txtRemetente.Text.Trim()
        objConfiguracao.EmailSmtp = txtSmtp.Text.Trim()
        objConfiguracao.EmailPorta = txtPorta.Text.Trim()
        objConfiguracao.EmailUsuario = txtUsuario.Text.Trim()
        objConfiguracao.EmailSenha = txtSenha.Text
        objConfiguracao.EmailSSL = chkSSL.Checked
        objConfiguracao.SalvaPropriedades()
        DialogResult = DialogResult.OK
    End Sub

End Class

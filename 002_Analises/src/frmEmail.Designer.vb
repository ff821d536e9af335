<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmEmail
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
        Me.labelPara = New System.Windows.Forms.Label()
        Me.txtPara = New System.Windows.Forms.TextBox()
        Me.labelAssunto = New System.Windows.Forms.Label()
        Me.txtAssunto = New System.Windows.Forms.TextBox()
        Me.txtMensagem = New System.Windows.Forms.TextBox()
        Me.labelAnexo = New System.Windows.Forms.Label()
        Me.botaoEnviar = New System.Windows.Forms.Button()
        Me.botaoCancelar = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        Me.labelPara.Location = New System.Drawing.Point(10, 14)
        Me.labelPara.Size = New System.Drawing.Size(60, 20)
        Me.labelPara.Text = "Para"
        Me.txtPara.Location = New System.Drawing.Point(75, 11)
        Me.txtPara.Size = New System.Drawing.Size(395, 20)
        Me.labelAssunto.Location = New System.Drawing.Point(10, 42)
        Me.labelAssunto.Size = New System.Drawing.Size(60, 20)
        Me.labelAssunto.Text = "Assunto"
        Me.txtAssunto.Location = New System.Drawing.Point(75, 39)
        Me.txtAssunto.Size = New System.Drawing.Size(395, 20)
        Me.txtMensagem.Location = New System.Drawing.Point(10, 68)
        Me.txtMensagem.Multiline = True
        Me.txtMensagem.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtMensagem.Size = New System.Drawing.Size(460, 180)
        Me.labelAnexo.Location = New System.Drawing.Point(10, 256)
        Me.labelAnexo.Size = New System.Drawing.Size(300, 20)
        Me.botaoEnviar.Location = New System.Drawing.Point(314, 254)
        Me.botaoEnviar.Size = New System.Drawing.Size(75, 26)
        Me.botaoEnviar.Text = "Enviar"
        Me.botaoCancelar.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.botaoCancelar.Location = New System.Drawing.Point(395, 254)
        Me.botaoCancelar.Size = New System.Drawing.Size(75, 26)
        Me.botaoCancelar.Text = "Cancelar"
        '
        'frmEmail
        '
        Me.AcceptButton = Me.botaoEnviar
        Me.CancelButton = Me.botaoCancelar
        Me.ClientSize = New System.Drawing.Size(480, 290)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.labelPara, Me.txtPara, Me.labelAssunto, Me.txtAssunto, Me.txtMensagem, Me.labelAnexo, Me.botaoEnviar, Me.botaoCancelar})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEmail"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Enviar por e-mail"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents labelPara As System.Windows.Forms.Label
    Friend WithEvents txtPara As System.Windows.Forms.TextBox
    Friend WithEvents labelAssunto As System.Windows.Forms.Label
    Friend WithEvents txtAssunto As System.Windows.Forms.TextBox
    Friend WithEvents txtMensagem As System.Windows.Forms.TextBox
    Friend WithEvents labelAnexo As System.Windows.Forms.Label
    Friend WithEvents botaoEnviar As System.Windows.Forms.Button
    Friend WithEvents botaoCancelar As System.Windows.Forms.Button
End Class

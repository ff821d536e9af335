Imports System.IO
Imports System.Net
Imports System.Net.Mail

''' <summary>
''' Sends the exported analysis by e-mail through the SMTP settings of config.db. The result screen
''' leaves Email.txt (module number, measure, description, filters) and the spreadsheet
''' html\&lt;Modulo&gt;.xls before opening this dialog.
''' </summary>
Public Class frmEmail

    ''' <summary>
    ''' Set in Load and read in botaoEnviar_Click; the file is attached only if it exists at send
    ''' time.
    ''' </summary>
    Private caminhoAnexo As String

    ''' <summary>
    ''' The spreadsheet each module copies for the e-mail (Modulo numbers of the result screens).
    ''' </summary>
    Private Shared Function NomeAnexo(modulo As Integer) As String
        ' Module 5 and any unlisted number give "". The path is then the html folder itself,
        ' File.Exists returns False for it, and nothing is attached.
        Select Case modulo
            Case 1 : Return "Evolucao.xls"
            Case 2 : Return "Ranking.xls"
            Case 3 : Return "Participacao.xls"
            Case 4 : Return "Comparacao.xls"
            Case 6 : Return "Fotografe.xls"
            Case 7 : Return "Movimentos.xls"
            Case 8 : Return "Tendencias.xls"
            Case Else : Return ""
        End Select
    End Function

    Private Sub frmEmail_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim linhas As String() = File.ReadAllLines(Path.Combine(pastaPadrao, "Email.txt"))
        ' Val gives 0 for text that is not numeric, which leads to no attachment.
        Dim modulo As Integer = CInt(Val(linhas(0)))
        caminhoAnexo = Path.Combine(pastaPadrao, "html", NomeAnexo(modulo))
        txtPara.Text = ""
        txtAssunto.Text = "Cyreren Análises - " & If(linhas.Length > 2, linhas(2), "")
        txtMensagem.Text = If(linhas.Length > 1, linhas(1), "") & vbCrLf & If(linhas.Length > 3, linhas(3), "")
        labelAnexo.Text = "Anexo: " & Path.GetFileName(caminhoAnexo)
    End Sub

    Private Sub botaoEnviar_Click(sender As Object, e As EventArgs) Handles botaoEnviar.Click
        Try
            ' Any error, such as an empty or malformed To address or a rejected send, falls to the
            ' Catch.
            Using mensagem As New MailMessage(objConfiguracao.EmailRemetente, txtPara.Text.Trim(), txtAssunto.Text, txtMensagem.Text)
                If File.Exists(caminhoAnexo) Then mensagem.Attachments.Add(New Attachment(caminhoAnexo))
                ' A port that is not numeric becomes 0 through Val.
                Using smtp As New SmtpClient(objConfiguracao.EmailSmtp, CInt(Val(objConfiguracao.EmailPorta)))
                    smtp.EnableSsl = objConfiguracao.EmailSSL
                    ' Credentials are set only when a user name is saved.
                    If objConfiguracao.EmailUsuario <> "" Then smtp.Credentials = New NetworkCredential(objConfiguracao.EmailUsuario, objConfiguracao.EmailSenha)
                    smtp.Send(mensagem)
                End Using
            End Using
            MsgBox("O e-mail foi enviado.", MsgBoxStyle.Information, "E-mail")
            ' The dialog closes only on success; after a failure it stays open so the user can try
            ' again.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            MsgBox("Não foi possível enviar o e-mail." & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "E-mail")
        End Try
    End Sub

End Class

' Event handlers for a results form that shows movement data either as two charts or as a list,
' and redraws both charts through GeraGrafico whenever the focus month, focus year, chart type or
' inactive divisor changes. The handlers share module-level state: yConquista_Gerando blocks
' redraws while it is nonzero, yMovimentos_FocoMes and yMovimentos_FocoAno hold the focus month,
' and the period bounds limit which months may be drawn. Printing is a two-page cycle tracked by
' printPaginaAtual. Export either copies a prepared data file to a user-chosen path or writes a
' small parameter file and opens the email dialog.
Imports ChartDirector
Imports System.Runtime.CompilerServices
Imports Cyreren.Analises.Services

Partial Friend Class frmMovimentosResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    Private Sub comboFocoMes_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles comboFocoMes.SelectedIndexChanged

        ' Redraws only while yConquista_Gerando is 0, so selection changes made while it is
        ' nonzero do not start a redraw.
        If yConquista_Gerando = 0 Then

            ' The combo index is zero-based, so index 0 becomes month 1.
            yMovimentos_FocoMes = comboFocoMes.SelectedIndex + 1

            yMovimentos_FocoAno = Convert.ToInt32(cmbFocoAno1.Text)

            ' Day 1 is used so the check compares whole months. For example, with start month
            ' March and final month June, a focus of June gives the first of June, which is before
            ' the last day of June, so it passes.
            Dim dt As New DateTime(yMovimentos_FocoAno, yMovimentos_FocoMes, 1)

            ' A month passes when it lies anywhere from the start month through the final month.
            ' Both sides are always evaluated, since And does not
            ' short-circuit.
            If dt >= New DateTime(yMovimentos_PeriodoInicial.Year, yMovimentos_PeriodoInicial.Month, 1) And dt < New DateTime(yMovimentos_PeriodoFinal.Year, yMovimentos_PeriodoFinal.Month, DateTime.DaysInMonth(yMovimentos_PeriodoFinal.Year, yMovimentos_PeriodoFinal.Month)) Then

                yMovimentos_FocoAno = Convert.ToInt32(cmbFocoAno1.Text)
                yMovimentos_FocoMes = comboFocoMes.SelectedIndex + 1

                GeraGrafico(Chart1.Width, Chart1.Height,
                            Chart2.Width, Chart2.Height,
                            comboFocoMes.SelectedIndex + 1,
                            Convert.ToInt32(cmbFocoAno1.Text))

            End If
        End If

    End Sub

    Private Sub cmbInativos_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles cmbInativos.KeyPress

        'Este evento é executado sempre que u caracter é digitado.

        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        Dim dt As DateTime

        ' Only Enter triggers the update; other keys pass through unchanged.
        If KeyAscii = 13 Then ' KeyAscii foi definida com o código ASCII de Enter

            dt = New DateTime(yMovimentos_FocoAno, yMovimentos_FocoMes, 1)

            If dt >= New DateTime(yMovimentos_PeriodoInicial.Year, yMovimentos_PeriodoInicial.Month, 1) And dt < New DateTime(yMovimentos_PeriodoFinal.Year, yMovimentos_PeriodoFinal.Month, DateTime.DaysInMonth(yMovimentos_PeriodoFinal.Year, yMovimentos_PeriodoFinal.Month)) Then

                If yConquista_Gerando = 0 Then

                    ' Non-numeric text is reset to "1" without redrawing; the chart updates on the
                    ' next Enter.
                    If Not IsNumeric(cmbInativos.Text) Then
                        cmbInativos.Text = "1"
                    Else
                        ' Se divisor for = 0 (zero), define em 1.
                        If CDbl(cmbInativos.Text) = 0 Then cmbInativos.Text = "1"
                        yConquista_Inativos = cmbInativos.Text
                        GeraGrafico(Chart1.Width, Chart1.Height,
                              Chart2.Width, Chart2.Height,
                              comboFocoMes.SelectedIndex + 1,
                              Convert.ToInt32(cmbFocoAno1.Text))
                    End If

                End If

            End If

        End If

        eventArgs.KeyChar = Chr(KeyAscii)

        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub

    Private Sub cmbTipo_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbTipo.SelectedIndexChanged

        Dim dt As DateTime

        ' On the first selection change the flag is not yet "x", so nothing is drawn and the flag
        ' is only set at the end; later changes redraw.
        If yConquista_PrimeiroGrafico = "x" Then
            dt = New DateTime(yMovimentos_FocoAno, yMovimentos_FocoMes, 1)

            If dt >= New DateTime(yMovimentos_PeriodoInicial.Year, yMovimentos_PeriodoInicial.Month, 1) And dt < New DateTime(yMovimentos_PeriodoFinal.Year, yMovimentos_PeriodoFinal.Month, DateTime.DaysInMonth(yMovimentos_PeriodoFinal.Year, yMovimentos_PeriodoFinal.Month)) Then

                ' Index 0 is matched by position and the others by their displayed text; text that
                ' matches none leaves yConquista_TipoGrafico unchanged.
                If cmbTipo.SelectedIndex = 0 Then ' frequencia
                    yConquista_TipoGrafico = 1
                ElseIf cmbTipo.Text = "Valores" Then
                    yConquista_TipoGrafico = 2
                ElseIf cmbTipo.Text = "Rentabilidade" Then
                    yConquista_TipoGrafico = 3
                ElseIf cmbTipo.Text = "Quantidades" Then
                    yConquista_TipoGrafico = 4
                ElseIf cmbTipo.Text = "Litros" Then
                    yConquista_TipoGrafico = 5
                ElseIf cmbTipo.Text = "Quilos" Then
                    yConquista_TipoGrafico = 6
                ElseIf cmbTipo.Text = "Metros" Then
                    yConquista_TipoGrafico = 7
                End If

            End If

            ' This call is outside the range check, so the chart is redrawn even when the focus
            ' month falls outside the period and the type was not updated.
            GeraGrafico(Chart1.Width, Chart1.Height,
                         Chart2.Width, Chart2.Height,
                         comboFocoMes.SelectedIndex + 1,
                         Convert.ToInt32(cmbFocoAno1.Text))

        End If

        yConquista_PrimeiroGrafico = "x"

    End Sub

    Private Sub frmGrafico7G_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' Closing this form ends the whole application, not just this window.
        Application.Exit()

    End Sub

    Private Sub imgGrafico_Click(sender As Object, e As EventArgs) Handles imgGrafico.ClickBotao

        ' xGrfLst7 records the current view (1 for charts, 2 for list), so clicking the active
        ' view's button does nothing.
        If xGrfLst7 = 1 Then
            Exit Sub
        End If

        xGrfLst7 = 1

        cmbTipo.Visible = True
        lblFoco.Visible = True

        netControl1.Visible = False
        Chart1.Visible = True
        Chart2.Visible = True

        ' Disabling the active view's button and enabling the other keeps exactly one toggle
        ' clickable.
        imgGrafico.Enabled = False
        imgLista.Enabled = True

    End Sub

    Private Sub imgLista_Click(sender As Object, e As EventArgs) Handles imgLista.ClickBotao

        If xGrfLst7 = "2" Then
            Exit Sub
        End If

        xGrfLst7 = "2"

        netControl1.Visible = True
        Chart1.Visible = False
        Chart2.Visible = False

        imgGrafico.Enabled = True
        imgLista.Enabled = False

    End Sub

    Private Sub cmbFocoAno1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFocoAno1.SelectedIndexChanged

        If yConquista_Gerando = 0 Then
            ' Unlike the month handler, the year change redraws without checking the focus month
            ' against the period bounds.
            yMovimentos_FocoAno = Convert.ToInt32(cmbFocoAno1.Text)

            GeraGrafico(Chart1.Width, Chart1.Height,
                        Chart2.Width, Chart2.Height,
                        comboFocoMes.SelectedIndex + 1,
                        Convert.ToInt32(cmbFocoAno1.Text))
        End If
    End Sub

    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
        ' Redraws at the charts' current sizes, so resized controls get charts that fit them.
        GeraGrafico(Chart1.Width, Chart1.Height,
                    Chart2.Width, Chart2.Height,
                    comboFocoMes.SelectedIndex + 1,
                    Convert.ToInt32(cmbFocoAno1.Text))
    End Sub

    Private Sub PrintDocument1_PrintPage(sender As Object, e As Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage

        ' Each page event prints one pre-rendered image; page 1 asks for another page and page 2
        ' ends the job and resets the counter, so the next print starts again at page 1.
        If printPaginaAtual = 1 Then

            Dim caminhoImagem As String = Environ("AppData") & "\Cyreren\Análises\html\TelaGrafico7a.png"
            Dim img As Image = Image.FromFile(caminhoImagem)
            ' The image is turned 90 degrees before scaling, so the width and height used below
            ' are those of the rotated image.
            img.RotateFlip(RotateFlipType.Rotate90FlipNone)

            ' Definição de tamanho se adequando a página
            Dim w As Integer
            Dim h As Integer

            ' The smaller ratio decides which side fills the margins, preserving aspect ratio. For
            ' example, margins 700x1000 and a rotated image 1200x800 give 0.58 against 1.25, so w
            ' = 700 and h = 700/1200*800, about 467.
            If e.MarginBounds.Width / img.Width < e.MarginBounds.Height / img.Height Then
                w = e.MarginBounds.Width
                h = CInt(CDbl(w) / img.Width * img.Height)
            Else
                h = e.MarginBounds.Height
                w = CInt(CDbl(h) / img.Height * img.Width)
            End If

            e.Graphics.DrawImage(img, e.MarginBounds.Left, e.MarginBounds.Y, w, h)
            ' Disposing releases the file handle that Image.FromFile keeps open.
            img.Dispose()
            e.HasMorePages = True

            printPaginaAtual = 2

        ElseIf printPaginaAtual = 2 Then

            Dim caminhoImagem As String = Environ("AppData") & "\Cyreren\Análises\html\TelaGrafico7b.png"
            Dim img As Image = Image.FromFile(caminhoImagem)
            img.RotateFlip(RotateFlipType.Rotate90FlipNone)

            ' Definição de tamanho se adequando a página
            Dim w As Integer
            Dim h As Integer

            If e.MarginBounds.Width / img.Width < e.MarginBounds.Height / img.Height Then
                w = e.MarginBounds.Width
                h = CInt(CDbl(w) / img.Width * img.Height)
            Else
                h = e.MarginBounds.Height
                w = CInt(CDbl(h) / img.Height * img.Width)
            End If

            e.Graphics.DrawImage(img, e.MarginBounds.Left, e.MarginBounds.Y, w, h)
            img.Dispose()
            e.HasMorePages = False

            printPaginaAtual = 1

        End If

    End Sub

    Private Sub botaoExportar_MouseEnter(sender As Object, e As EventArgs) Handles botaoExportar.MouseEnter
        botaoExportar.Image = My.Resources.icone_exportar_hover
    End Sub

    Private Sub botaoExportar_MouseLeave(sender As Object, e As EventArgs) Handles botaoExportar.MouseLeave
        botaoExportar.Image = My.Resources.icone_exportar_normal
    End Sub

    Private Sub botaoExportar_Click(sender As Object, e As EventArgs) Handles botaoExportar.Click
        ' The menu opens where the mouse is, converted into the button's own coordinates.
        menuExportar.Show(botaoExportar, botaoExportar.PointToClient(Cursor.Position))
    End Sub

    Private Sub menuEmail_Click(sender As Object, e As EventArgs) Handles menuEmail.Click

        ' Without a sender address, the user is offered the settings dialog opened on the Email
        ' tab instead of sending.
        If String.IsNullOrEmpty(objConfiguracao.EmailRemetente) Then

            Dim resp = MessageBox.Show(
                        "Seu email parece ainda não estar configurado." & vbNewLine &
                        vbNewLine &
                        "Deseja configurá-lo agora?",
                        "Configurar email",
                        MessageBoxButtons.YesNo,
                        MessageBoxIcon.Question)

            If resp = DialogResult.Yes Then

                Dim frm = New frmConfiguracoes(frmConfiguracoes.eAbaInicial.Email)
                frm.ShowDialog()

            End If

        Else
            Modulo = 7

            ' The prepared data file is copied under a fixed .xls name before the email dialog
            ' opens.
            FileCopy(Environ("AppData") & "\Cyreren\Análises\html\tempxls7.dat", Environ("AppData") & "\Cyreren\Análises\html\Movimentos.xls")

            Dim FnArq As Short = 1
            Dim sArquivo As String = Environ("AppData") & "\Cyreren\Análises\Email.txt"

            ' File number 1 is opened here and the PrintLine calls below write to the same number.
            FileOpen(FnArq, sArquivo, OpenMode.Output, OpenAccess.Default, OpenShare.Default, -1)

            ' Writes four lines in order: the module number 7, the chart type text, the chart
            ' description and yConquista_ListHelpCampo.
            PrintLine(1, 7)
            PrintLine(1, cmbTipo.Text)
            PrintLine(1, xDescricaoGrafico7a)
            PrintLine(1, yConquista_ListHelpCampo)

            FileClose(FnArq)

            frmEmail.ShowDialog()

        End If

    End Sub

    Private Sub menuExcel_Click(sender As Object, e As EventArgs) Handles menuExcel.Click

        ' Any failure from the dialog or the file copy jumps to Erro and shows the failure
        ' message.
        On Error GoTo Erro

        ' Cancelling the save dialog exits silently with no message.
        If Caixa1Save.ShowDialog() <> DialogResult.OK Then Exit Sub

        If Caixa1Save.FileName <> "" Then

            FileCopy(Environ("AppData") & "\Cyreren\Análises\html\tempxls7.dat", Caixa1Save.FileName)

            MsgBox("O arquivo foi exportado com sucesso!", MsgBoxStyle.Information, "Exportação")

            Exit Sub
        Else
            Exit Sub
        End If

Erro:
        MsgBox("Não foi possível exportar o arquivo!")

    End Sub

    Private Sub menuGrafico_Click(sender As Object, e As EventArgs) Handles menuGrafico.Click
        ' Starts the two-page cycle handled in PrintDocument1_PrintPage.
        PrintDocument1.Print()
    End Sub

    Private Sub ImprimirListagemToolStripMenuItem_Click(
        sender As Object, e As EventArgs) Handles ImprimirListagemToolStripMenuItem.Click
        netControl1.Print()
    End Sub

    Public Sub IniciaTela() Implements iFormFilho.IniciaTela

    End Sub

    Private Async Sub frmGrafico7G_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ' The export button is shown or hidden by PermiteExportar only when security is enabled;
        ' otherwise it keeps its designer visibility.
        Barra1.Visible = False

        ' Esconde o botão de exportar se não estiver habilitado para exportar (PermiteExportar = False)
        If Seguranca.SegurancaHabilitada Then botaoExportar.Visible = PermiteExportar

        ' The load handler is Async so this telemetry call can be awaited without blocking the
        ' form from showing.
        Await TelemetriaStorage.RegistrarEventoAsync("Movimentos - Resultado")
    End Sub

End Class

Imports System.IO
Imports ChartDirector
Imports Cyreren.Analises.Services

''' <summary>
''' The handlers of the Tendências result screen: the measure and the tolerances redo the listing
''' (GeraExcel) and the chart of the number of elements per band; export, e-mail and print as the
''' other result screens.
''' </summary>
Partial Friend Class frmTendenciasResultado

    ''' <summary>
    ''' Writes the listing for the chosen measure and tolerances, draws the bands chart
    ''' (TelaGrafico8.png) and shows the view chosen (xGrfLst8: 1 chart, 2 listing).
    ''' </summary>
    Private Sub Gera()
        ' The listing is redone before the counts, so one call refreshes both the listing and the
        ' chart after any change of measure or tolerance.
        GeraExcel()
        ' Four counters, indexes 0 to 3: 0 below, 1 within, 2 above and 3 fewer than three
        ' purchases, in the same order as the labels and colours set below.
        Dim bandas(3) As Double
        ' Counting starts at index 1 and runs to yFrequencia_SomaArray2, so slot 0 of the arrays
        ' is never read; a count of zero leaves every band at zero.
        For k As Integer = 1 To yFrequencia_SomaArray2
            Dim variacao As Double
            ' The chosen measure decides which array supplies the variation; any value not listed,
            ' Valor included, reads TendenciaValores.
            Select Case TendenciaTipoGrafico
                Case Cyreren.Analises.Model.eTipoValor.Rentabilidade : variacao = TendenciaRentabilidades(k)
                Case Cyreren.Analises.Model.eTipoValor.Quantidade : variacao = TendenciaQuantidades(k)
                Case Cyreren.Analises.Model.eTipoValor.Litros : variacao = TendenciaLitros(k)
                Case Cyreren.Analises.Model.eTipoValor.Quilos : variacao = TendenciaQuilos(k)
                Case Cyreren.Analises.Model.eTipoValor.Metros : variacao = TendenciaMetros(k)
                Case Else : variacao = TendenciaValores(k)
            End Select
            ' The purchase test comes first, so an element with fewer than three purchases lands
            ' in the last band whatever its variation.
            If Frq3_NumCompras(k) < 3 Then
                bandas(3) += 1
            ElseIf variacao < TendenciaToleraMenos * -1 Then
                ' Reached when the variation is below minus TendenciaToleraMenos, strictly: with
                ' 20, -25 counts here but -20 stays within.
                bandas(0) += 1
            ElseIf variacao > yFrequencia_ToleraMais Then
                ' Strictly above the upper tolerance: with 20, 20.5 counts here and 20 falls to
                ' the within band.
                bandas(2) += 1
            Else
                ' Everything between the two limits inclusive, e.g. -20 to 20 with both tolerances
                ' at 20.
                bandas(1) += 1
            End If
        Next
        ' The size follows the chart control but is at least 200 pixels each way.
        Dim grafico As New XYChart(Math.Max(Chart1.Width, 200), Math.Max(Chart1.Height, 200))
        grafico.addTitle(xDescricaoGrafico8a & vbLf & xDescricaoGrafico8b, "arial.ttf", TAMANHO_FONTE_GRAFICO)
        grafico.setPlotArea(70, 60, Chart1.Width - 100, Chart1.Height - 120)
        grafico.xAxis().setLabels({"Abaixo", "Dentro", "Acima", "Sem histórico"})
        ' The colours go to the bars in array order: red below, blue within, green above, yellow
        ' no history.
        grafico.addBarLayer3(bandas, {COR_GRAFICO_VERMELHO, COR_GRAFICO_AZUL, COR_GRAFICO_VERDE, COR_GRAFICO_AMARELO})
        Chart1.Chart = grafico
        ' The chart is shown on screen and also saved as TelaGrafico8.png; the print handler reads
        ' that name from pastaPadrao's html folder.
        grafico.makeChart(Environ("AppData") & "\Cyreren\Análises\html\TelaGrafico8.png")
        netControl1.Navigate(New Uri(Path.Combine(pastaPadrao, "html", "TelaValores.htm")))
        ' xGrfLst8 "1" shows the chart, any other value shows the listing; each view button is
        ' enabled only while its view is hidden.
        Chart1.Visible = xGrfLst8 = "1"
        netControl1.Visible = xGrfLst8 <> "1"
        imgGrafico.Enabled = xGrfLst8 <> "1"
        imgLista.Enabled = xGrfLst8 = "1"
    End Sub

    Private Sub cmbTipo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTipo.SelectedIndexChanged
        ' Matching is on the combo's text, so an unknown or empty text falls back to Valor.
        Select Case cmbTipo.Text
            Case "Rentabilidade" : TendenciaTipoGrafico = Cyreren.Analises.Model.eTipoValor.Rentabilidade
            Case "Quantidades" : TendenciaTipoGrafico = Cyreren.Analises.Model.eTipoValor.Quantidade
            Case "Litros" : TendenciaTipoGrafico = Cyreren.Analises.Model.eTipoValor.Litros
            Case "Quilos" : TendenciaTipoGrafico = Cyreren.Analises.Model.eTipoValor.Quilos
            Case "Metros" : TendenciaTipoGrafico = Cyreren.Analises.Model.eTipoValor.Metros
            Case Else : TendenciaTipoGrafico = Cyreren.Analises.Model.eTipoValor.Valor
        End Select
        Gera()
    End Sub

    ''' <summary>
    ''' Enter takes a new tolerance (a number, else 20) and redoes the listing.
    ''' </summary>
    Private Sub cmbToleraMais_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbToleraMais.KeyPress
        ' Only Enter (character 13) applies the value; other keys go into the combo as normal
        ' typing.
        If e.KeyChar <> Chr(13) Then Return
        ' A non-numeric text is replaced with 20 first. IsNumeric accepts decimals and CInt rounds
        ' them to even, e.g. 12.5 gives 12.
        If Not IsNumeric(cmbToleraMais.Text) Then cmbToleraMais.Text = "20"
        yFrequencia_ToleraMais = CInt(cmbToleraMais.Text)
        Gera()
        ' Marking Enter handled keeps it from reaching the combo after the redo.
        e.Handled = True
    End Sub

    Private Sub cmbToleraMenos_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbToleraMenos.KeyPress
        If e.KeyChar <> Chr(13) Then Return
        If Not IsNumeric(cmbToleraMenos.Text) Then cmbToleraMenos.Text = "20"
        ' Kept as a positive number; Gera negates it to get the lower limit.
        TendenciaToleraMenos = CInt(cmbToleraMenos.Text)
        Gera()
        e.Handled = True
    End Sub

    Private Sub imgGrafico_ClickBotao(sender As Object, e As EventArgs) Handles imgGrafico.ClickBotao
        ' The choice is stored so the next Gera keeps showing the same view.
        xGrfLst8 = "1"
        MostraGraficoOuLista(True, Chart1, netControl1, imgGrafico, imgLista)
    End Sub

    Private Sub imgLista_ClickBotao(sender As Object, e As EventArgs) Handles imgLista.ClickBotao
        xGrfLst8 = "2"
        MostraGraficoOuLista(False, Chart1, netControl1, imgGrafico, imgLista)
    End Sub

    Private Async Sub frmGrafico8G_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Barra1.Visible = False
        ' With security on, export is visible only when PermiteExportar allows it; otherwise the
        ' button keeps its designer visibility.
        If Seguranca.SegurancaHabilitada Then botaoExportar.Visible = PermiteExportar
        Await TelemetriaStorage.RegistrarEventoAsync("Tendências - Resultado")
    End Sub

    Private Sub frmGrafico8G_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Application.Exit()
    End Sub

    Private Sub botaoExportar_MouseEnter(sender As Object, e As EventArgs) Handles botaoExportar.MouseEnter
        botaoExportar.Image = My.Resources.icone_exportar_hover
    End Sub

    Private Sub botaoExportar_MouseLeave(sender As Object, e As EventArgs) Handles botaoExportar.MouseLeave
        botaoExportar.Image = My.Resources.icone_exportar_normal
    End Sub

    Private Sub botaoExportar_Click(sender As Object, e As EventArgs) Handles botaoExportar.Click
        ' The menu opens at the cursor, converted to the button's own coordinates.
        menuExportar.Show(botaoExportar, botaoExportar.PointToClient(Cursor.Position))
    End Sub

    Private Sub menuExcel_Click(sender As Object, e As EventArgs) Handles menuExcel.Click
        Using caixa As New SaveFileDialog() With {.DefaultExt = "xls", .Filter = "Planilha (*.xls)|*.xls"}
            ' A cancelled dialog or an empty name leaves without copying.
            If caixa.ShowDialog() <> DialogResult.OK OrElse caixa.FileName = "" Then Return
            Try
                ' Export copies tempxls8.dat as it stands; if the copy fails, the error box shows
                ' instead.
                FileCopy(Environ("AppData") & "\Cyreren\Análises\html\tempxls8.dat", caixa.FileName)
                MsgBox("O arquivo foi exportado com sucesso!", MsgBoxStyle.Information, "Exportação")
            Catch
                MsgBox("Não foi possível exportar o arquivo!")
            End Try
        End Using
    End Sub

    Private Sub menuEmail_Click(sender As Object, e As EventArgs) Handles menuEmail.Click
        ' Without a sender address nothing is sent; the user may open the settings on the Email
        ' tab.
        If String.IsNullOrEmpty(objConfiguracao.EmailRemetente) Then
            If MessageBox.Show("Seu email parece ainda não estar configurado." & vbNewLine & vbNewLine & "Deseja configurá-lo agora?",
                               "Configurar email", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim frm = New frmConfiguracoes(frmConfiguracoes.eAbaInicial.Email)
                frm.ShowDialog()
            End If
        Else
            Modulo = 8
            ' The listing goes out as Tendencias.xls, and Email.txt gets four lines: module 8, the
            ' measure shown, the chart description and yFrequencia_ListHelpCampo.
            FileCopy(Environ("AppData") & "\Cyreren\Análises\html\tempxls8.dat", Environ("AppData") & "\Cyreren\Análises\html\Tendencias.xls")
            File.WriteAllLines(Environ("AppData") & "\Cyreren\Análises\Email.txt", {"8", cmbTipo.Text, xDescricaoGrafico8a, yFrequencia_ListHelpCampo})
            frmEmail.ShowDialog()
        End If
    End Sub

    Private Sub menuGrafico_Click(sender As Object, e As EventArgs) Handles menuGrafico.Click
        ' Printing raises PrintPage, which draws the saved chart image.
        PrintDocument1.Print()
    End Sub

    Private Sub ImprimirListagemToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImprimirListagemToolStripMenuItem.Click
        ' The listing prints from the browser control's current page.
        netControl1.Print()
    End Sub

    ''' <summary>
    ''' Prints the chart image rotated and fitted to the page, as the other result screens do.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(sender As Object, e As Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        ImprimeImagemGirada(e, Path.Combine(pastaPadrao, "html", "TelaGrafico8.png"))
    End Sub

End Class

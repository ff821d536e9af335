Imports System.IO
Imports System.Text

''' <summary>
''' Result of Comparação: per day or month, the first filter set (ComparacaoPrimeiro*) against the
''' second (ComparacaoSegundo*) for the measure chosen in cmbTipo, as a chart (TelaGrafico4.png) and
''' as a listing (temp4.htm).
''' </summary>
Public Class frmComparacaoResultado
    Implements iFormFilho

    ''' <summary>
    ''' Both series' 1-based arrays are merged into one sorted period axis, each value is summed
    ''' into its period slot, then the same data is written as the listing and the chart.
    ''' </summary>
    Public Sub GeraGrafico(ByVal largura As Integer, ByVal altura As Integer)
        ' The periods of both series, in order, each once.
        Dim periodos As New SortedDictionary(Of Integer, String)
        For i As Integer = 1 To yCompara_Contador
            ' The keys are numeric dates, so the periods come out in ascending order. A period
            ' present in both series appears once, with the second series' text.
            periodos(ComparacaoPrimeiroDataNumerico(i)) = ComparacaoPrimeiroDataTexto(i)
        Next
        For i As Integer = 1 To yCompara_Contador2
            periodos(ComparacaoSegundoDataNumerico(i)) = ComparacaoSegundoDataTexto(i)
        Next
        ' With both counters at 0 there is nothing to draw, and the chart and listing keep what
        ' they showed before.
        If periodos.Count = 0 Then Return
        ' Medida's arrays are indexed with the same 1-based i as the date arrays of each series.
        Dim primeiro As Double() = Medida(cmbTipo.Text, ComparacaoPrimeiroValorTotal, ComparacaoPrimeiroRentabilidadeTotal, ComparacaoPrimeiroQuantidadeTotal, ComparacaoPrimeiroLitrosTotal, ComparacaoPrimeiroQuilosTotal, ComparacaoPrimeiroMetrosTotal)
        Dim segundo As Double() = Medida(cmbTipo.Text, ComparacaoSegundoValorTotal, ComparacaoSegundoRentabilidadeTotal, ComparacaoSegundoQuantidadeTotal, ComparacaoSegundoLitrosTotal, ComparacaoSegundoQuilosTotal, ComparacaoSegundoMetrosTotal)

        Dim labels As String() = periodos.Values.ToArray()
        Dim chaves As Integer() = periodos.Keys.ToArray()
        Dim dados1(labels.Length - 1) As Double
        Dim dados2(labels.Length - 1) As Double
        For i As Integer = 1 To yCompara_Contador
            ' Uses += so that two entries of one series on the same period add up. For example, 10
            ' and 5 on key 202401 give 15. A period found in only one series stays 0 in the other.
            dados1(Array.IndexOf(chaves, ComparacaoPrimeiroDataNumerico(i))) += primeiro(i)
        Next
        For i As Integer = 1 To yCompara_Contador2
            dados2(Array.IndexOf(chaves, ComparacaoSegundoDataNumerico(i))) += segundo(i)
        Next

        Dim lista As New StringBuilder()
        lista.AppendLine("<html><head><meta charset='utf-8'></head><body><font face='arial' size='2'>")
        lista.AppendLine("<b>Comparação em " & cmbTipo.Text.ToLower() & "</b><br>" & xDescricaoGrafico44b & "<br>")
        lista.AppendLine("1: " & Cyreren.Analises.Model.Help.TextoDeFiltros(frmComparacaoFiltro.Filtros, Tipos) & "<br>2: " & Cyreren.Analises.Model.Help.TextoDeFiltros(frmComparacaoFiltro.Filtros2, Tipos) & "<br><br>")
        lista.AppendLine("<table border='1' cellspacing='0' cellpadding='3'><tr><th>Período</th><th>1</th><th>2</th><th>Diferença</th></tr>")
        For i As Integer = 0 To labels.Length - 1
            ' Diferença is set 2 minus set 1; for example, 100 and 80 give -20. Numbers use the
            ' current culture's separators.
            lista.AppendLine("<tr><td>" & labels(i) & "</td><td align='right'>" & Format(dados1(i), "#,##0.00") & "</td><td align='right'>" & Format(dados2(i), "#,##0.00") & "</td><td align='right'>" & Format(dados2(i) - dados1(i), "#,##0.00") & "</td></tr>")
        Next
        lista.AppendLine("</table></font></body></html>")
        ' temp4.htm is overwritten on each call, and its UTF-8 encoding matches the meta charset
        ' above.
        File.WriteAllText(Path.Combine(pastaPadrao, "html", "temp4.htm"), lista.ToString(), Encoding.UTF8)

        DesenhaBarrasLadoALado(Chart1, largura, altura, "Comparação em " & cmbTipo.Text.ToLower() & vbLf & xDescricaoGrafico44b, labels,
                               dados1, "1", dados2, "2", Path.Combine(pastaPadrao, "html", "TelaGrafico4.png"))

        netControl1.Navigate(New Uri(Path.Combine(pastaPadrao, "html", "temp4.htm")))
        ' "2" shows the listing; any other value shows the chart. The image buttons below set the
        ' value.
        Chart1.Visible = xGrfLst4 <> "2"
        netControl1.Visible = xGrfLst4 = "2"
    End Sub

    Private Sub cmbTipo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTipo.SelectedIndexChanged
        ' Only redraws while the form is visible, so filling cmbTipo beforehand does not draw. The
        ' margins match RedimensionaForm.
        If Visible Then GeraGrafico(Width - 50, Height - 100)
    End Sub

    Private Sub imgGrafico_ClickBotao(sender As Object, e As EventArgs) Handles imgGrafico.ClickBotao
        xGrfLst4 = "1"
        MostraGraficoOuLista(True, Chart1, netControl1, imgGrafico, imgLista)
    End Sub

    Private Sub imgLista_ClickBotao(sender As Object, e As EventArgs) Handles imgLista.ClickBotao
        xGrfLst4 = "2"
        MostraGraficoOuLista(False, Chart1, netControl1, imgGrafico, imgLista)
    End Sub

    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
        ' There is nothing to draw before cmbTipo has any measure.
        If cmbTipo.Items.Count > 0 Then GeraGrafico(Width - 50, Height - 100)
    End Sub

    Public Sub IniciaTela() Implements iFormFilho.IniciaTela
    End Sub

End Class

Imports System.IO
Imports System.Text

''' <summary>
''' Result of Participação: per day or month, the base (Prt1_*, the first filters) against the part
''' (Prt2_*, base plus the extra filters) and the share of the part, as a chart (TelaGrafico3.png)
''' and as a listing (temp3.htm), for the measure chosen in cmbTipo.
''' </summary>
Public Class frmParticipacaoResultado
    Implements iFormFilho

    ''' <summary>
    ''' Returns at once when there is no base period, so base is never read empty. Each base period
    ''' i, read from index 1, gives a label and a base value. Its part is the Prt2 entry whose
    ''' Prt2_Escala2 equals the same label. A period missing from the part stays 0, and if a label
    ''' repeats in Prt2 the last match wins.
    ''' </summary>
    Public Sub FazGrafico_Participa1(ByVal largura As Integer, ByVal altura As Integer)
        If yParticipa_Contador = 0 Then Return
        Dim base As Double() = Medida(cmbTipo.Text, Prt1_Valor, Prt1_Rentab, Prt1_Quant, Prt1_QuantLT, Prt1_QuantKG, Prt1_QuantMT)
        ' parte stays Nothing when there is no part. This is harmless because the inner loop below
        ' then runs zero times and never indexes it.
        Dim parte As Double() = If(yParticipa_Contador2 = 0, Nothing, Medida(cmbTipo.Text, Prt2_Valor, Prt2_Rentab, Prt2_Quant, Prt2_QuantLT, Prt2_QuantKG, Prt2_QuantMT))

        Dim labels(yParticipa_Contador - 1) As String
        Dim dadosBase(yParticipa_Contador - 1) As Double
        Dim dadosParte(yParticipa_Contador - 1) As Double
        Dim lista As New StringBuilder()
        lista.AppendLine("<html><head><meta charset='utf-8'></head><body><font face='arial' size='2'>")
        lista.AppendLine("<b>Participação em " & cmbTipo.Text.ToLower() & "</b><br>" & xDescricaoGrafico33b & "<br><br>")
        lista.AppendLine("<table border='1' cellspacing='0' cellpadding='3'><tr><th>Período</th><th>Base</th><th>Parte</th><th>Participação %</th></tr>")
        For i As Integer = 1 To yParticipa_Contador
            labels(i - 1) = Prt1_Escala2(i)
            dadosBase(i - 1) = base(i)
            For j As Integer = 1 To yParticipa_Contador2
                If Prt2_Escala2(j) = Prt1_Escala2(i) Then dadosParte(i - 1) = parte(j)
            Next
            ' A zero base gives 0 instead of a division. For example, base 200 and part 50 give 50
            ' / 200 * 100 = 25, printed as 25.00 or 25,00 depending on the culture.
            Dim participacao As Double = If(dadosBase(i - 1) = 0, 0, dadosParte(i - 1) / dadosBase(i - 1) * 100)
            lista.AppendLine("<tr><td>" & labels(i - 1) & "</td><td align='right'>" & Format(dadosBase(i - 1), "#,##0.00") & "</td><td align='right'>" & Format(dadosParte(i - 1), "#,##0.00") & "</td><td align='right'>" & Format(participacao, "0.00") & "</td></tr>")
        Next
        lista.AppendLine("</table></font></body></html>")
        ' The listing is written in full before Navigate below reads it.
        File.WriteAllText(Path.Combine(pastaPadrao, "html", "temp3.htm"), lista.ToString(), Encoding.UTF8)

        DesenhaBarrasLadoALado(Chart1, largura, altura, "Participação em " & cmbTipo.Text.ToLower() & vbLf & xDescricaoGrafico33b, labels,
                               dadosBase, "Base", dadosParte, "Parte", Path.Combine(pastaPadrao, "html", "TelaGrafico3.png"))

        netControl1.Navigate(New Uri(Path.Combine(pastaPadrao, "html", "temp3.htm")))
        ' Setting xGrfLst3 to "2" shows the listing, and any other value shows the chart. Both
        ' outputs are regenerated on every call, whichever one is visible.
        Chart1.Visible = xGrfLst3 <> "2"
        netControl1.Visible = xGrfLst3 = "2"
    End Sub

    Private Sub cmbTipo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTipo.SelectedIndexChanged
        ' A selection change while the form is hidden does no drawing. The next call made while
        ' the form is visible, or a resize, redraws it.
        If Visible Then FazGrafico_Participa1(Width - 50, Height - 100)
    End Sub

    Private Sub imgGrafico_ClickBotao(sender As Object, e As EventArgs) Handles imgGrafico.ClickBotao
        xGrfLst3 = "1"
        MostraGraficoOuLista(True, Chart1, netControl1, imgGrafico, imgLista)
    End Sub

    Private Sub imgLista_ClickBotao(sender As Object, e As EventArgs) Handles imgLista.ClickBotao
        xGrfLst3 = "2"
        MostraGraficoOuLista(False, Chart1, netControl1, imgGrafico, imgLista)
    End Sub

    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
        ' Each resize redraws both outputs at the new size, 50 pixels narrower and 100 pixels
        ' shorter than the form.
        FazGrafico_Participa1(Width - 50, Height - 100)
    End Sub

    Public Sub IniciaTela() Implements iFormFilho.IniciaTela
    End Sub

End Class

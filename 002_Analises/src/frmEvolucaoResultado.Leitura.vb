Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Core.Model

''' <summary>
''' The detail reading of the Evolução result: the selected period broken down by one dimension.
''' </summary>
Partial Friend Class frmEvolucaoResultado

    ''' <summary>
    ''' The label of a day ("05/mar") or of a month ("mar/2025") in the Evolução chart and grid.
    ''' </summary>
    Public Shared Function RotuloPeriodo(data As Date, diario As Boolean) As String
        Dim mes As String = Cyreren.Analises.Utils.RetornaMesDeNumero(data.Month).Substring(0, 3).ToLower()
        Return If(diario, data.Day.ToString("00") & "/" & mes, mes & "/" & data.Year)
    End Function

    ''' <summary>
    ''' Reads the sales of the selected period per element of campo and per day or month, under the
    ''' filters, into the Inv2_* arrays (from index 1, ordered by element then period); the periods
    ''' are labelled as the chart's (Inv_Escala21).
    ''' </summary>
    Private Sub FazLiteInvestiga2(campo As eTipoColuna, filtros As List(Of Filtro))
        Dim diario As Boolean = PeriodoInicial.Year = PeriodoFinal.Year AndAlso PeriodoInicial.Month = PeriodoFinal.Month
        Dim periodo As String = If(diario, "date(Venda.Emissao)", "date(Venda.Emissao, 'start of month')")
        Dim linhas As List(Of LinhaVendas) = LinhaVendas.Le(Pesquisa.Nome(campo) & " AS Elemento, " & periodo & " AS Periodo", If(filtros, New List(Of Filtro)),
            Cyreren.Analises.Utils.RetornaStringDeData(PeriodoInicial), Cyreren.Analises.Utils.RetornaStringDeData(PeriodoFinal), Pesquisa.Chave(campo) & ", " & periodo, "Elemento, Periodo")
        Dim n As Integer = linhas.Count
        ReDim Inv2_Elemento(n) : ReDim Inv2_Descricao(n) : ReDim Inv2_Escala2(n) : ReDim Inv2_Escala21(n)
        ReDim Inv2_Valor2(n) : ReDim Inv2_Valor22(n) : ReDim Inv2_Quant2(n) : ReDim Inv2_QuantLT2(n) : ReDim Inv2_QuantKG2(n) : ReDim Inv2_QuantMT2(n)
        For i As Integer = 1 To n
            Dim linha As LinhaVendas = linhas(i - 1)
            Dim data As Date = Date.ParseExact(linha.Periodo, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            Inv2_Elemento(i) = linha.Elemento
            Inv2_Descricao(i) = linha.Elemento
            Inv2_Escala2(i) = CInt(data.ToString(If(diario, "yyyyMMdd", "yyyyMM")))
            Inv2_Escala21(i) = RotuloPeriodo(data, diario)
            Inv2_Valor2(i) = linha.Valor : Inv2_Valor22(i) = linha.Rentab : Inv2_Quant2(i) = linha.Quant
            Inv2_QuantLT2(i) = linha.Litros : Inv2_QuantKG2(i) = linha.Quilos : Inv2_QuantMT2(i) = linha.Metros
        Next
        yInvestiga_Contador1 = yInvestiga_Contador
        yInvestiga_Contador2 = n
    End Sub

End Class

Imports Cyreren.Analises.Model
Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Core.Model

''' <summary>
''' Gerar of Movimentos: the monthly purchases of each element of the chosen dimension, under the
''' filters, into the Conq_* arrays that the result screen's GeraGrafico reads.
''' </summary>
Partial Friend Class frmMovimentosFiltro

    ''' <summary>
    ''' The months (yyyyMM) from the first to the last date, inclusive.
    ''' </summary>
    Private Shared Function Meses(inicio As Date, fim As Date) As List(Of Date)
        ' Each item is the first day of a month. From 2023-11-20 to 2024-01-05 this gives
        ' 2023-11-01, 2023-12-01 and 2024-01-01. The list is empty when fim falls before the first
        ' day of the start month.
        Dim lista As New List(Of Date)
        Dim mes As New Date(inicio.Year, inicio.Month, 1)
        While mes <= fim
            lista.Add(mes)
            mes = mes.AddMonths(1)
        End While
        Return lista
    End Function

    ''' <summary>
    ''' Reads the purchases month by month from the first sale on (the history tells who was
    ''' already a customer and for how long one has not bought), keeps the rows of the period, and
    ''' opens the result for the focus month.
    ''' </summary>
    Private Sub botaoGerar_Click(sender As Object, e As EventArgs) Handles botaoGerar.ClickBotao
        ' A chosen type takes precedence over the last filter's type. If both are zero, nothing
        ' has been picked and the click does nothing.
        Dim coluna As eTipoColuna = If(MovimentosTipo <> 0, MovimentosTipo, MovimentosUltimoFiltro)
        If coluna = 0 Then Return
        ' Consiste_Parametros only ever sets the flag to 1, so it is reset here first. Otherwise a
        ' stale failure would block every later click.
        yConquista_Prossegue = 0 : Consiste_Parametros()
        If yConquista_Prossegue <> 0 Then Return
        frmIndex.menuVoltar.Visible = True
        FormularioAtual = "frmGrafico7G"
        Barra1.Visible = True
        Barra1.Value = 10

        Dim inicio As New Date(dtPeriodoInicial.Value.Year, dtPeriodoInicial.Value.Month, 1)
        Dim fim As Date = dtPeriodoFinal.Value.Date
        ' The read starts at the earlier of xDataInicio and the start month. Months before the
        ' period are loaded only to fill the purchase history in Conq_SimNao.
        Dim historico As Date = If(xDataInicio < inicio, xDataInicio, inicio)
        ' Rows are grouped by key and month, and Mes comes back as yyyyMM text. That is the same
        ' format written into Conq_DatasTodas below, so the two can be matched by plain string
        ' lookup.
        Dim compras As List(Of LinhaVendas) = LinhaVendas.Le(Pesquisa.Chave(coluna) & " AS Chave, " & Pesquisa.Nome(coluna) & " AS Descricao, strftime('%Y%m', Venda.Emissao) AS Mes",
            Filtros, Cyreren.Analises.Utils.RetornaStringDeData(historico), Cyreren.Analises.Utils.RetornaStringDeData(fim), Pesquisa.Chave(coluna) & ", Mes", "Chave, Mes")
        Barra1.Value = 30

        ' Months: all of the history, and those of the period (with their labels).
        Dim todos As List(Of Date) = Meses(historico, fim)
        Dim periodo As List(Of Date) = Meses(inicio, fim)
        yConquista_ContaDatasTodas = todos.Count
        yConquista_ContaDatasPeriodo = periodo.Count
        ' The Conq_ arrays are used from index 1. ReDim(n) gives n + 1 slots, and slot 0 is left
        ' empty.
        ReDim Conq_DatasTodas(todos.Count)
        For m As Integer = 1 To todos.Count
            Conq_DatasTodas(m) = todos(m - 1).ToString("yyyyMM")
        Next
        ReDim Conq_DatasPeriodo(periodo.Count) : ReDim Conq_DatasPeriodoAlfa(periodo.Count)
        For m As Integer = 1 To periodo.Count
            Conq_DatasPeriodo(m) = periodo(m - 1).ToString("yyyyMM")
            ' The label is the first three characters of the name RetornaMesDeNumero gives for the
            ' month, lower-cased, then "/" and the year.
            Conq_DatasPeriodoAlfa(m) = Cyreren.Analises.Utils.RetornaMesDeNumero(periodo(m - 1).Month).Substring(0, 3).ToLower() & "/" & periodo(m - 1).Year
        Next

        ' Elements: the key is written between # so that no key is found inside another one.
        Dim chaves As List(Of String) = compras.Select(Function(c) c.Chave).Distinct().ToList()
        yConquista_SomandoQuebra = chaves.Count
        ReDim Conq_Quebra(chaves.Count) : ReDim Conq_QuebraDescr(chaves.Count) : ReDim Conq_QuebraStatusFoco(chaves.Count)
        ReDim Conq_QuebraStatusFocoValor(chaves.Count) : ReDim Conq_QuebraStatusFocoRentab(chaves.Count) : ReDim Conq_QuebraStatusFocoQuant(chaves.Count)
        ReDim Conq_QuebraStatusFocoQuantLT(chaves.Count) : ReDim Conq_QuebraStatusFocoQuantKG(chaves.Count) : ReDim Conq_QuebraStatusFocoQuantMT(chaves.Count)
        ' Conq_SimNao(p, m) becomes 1 when element p bought in history month m. Every other cell
        ' stays 0.
        ReDim Conq_SimNao(chaves.Count, todos.Count)
        Conq_Quebra(0) = ""
        For p As Integer = 1 To chaves.Count
            Conq_Quebra(p) = "#" & chaves(p - 1) & "#"
        Next

        ' yyyyMM strings are fixed-width, so comparing them as text follows time order: "202312" <
        ' "202401". This drops the history rows before the first period month. The query already
        ' stops at fim.
        Dim noPeriodo = compras.Where(Function(c) String.Compare(c.Mes, Conq_DatasPeriodo(1)) >= 0).ToList()
        yConquista_Somando = noPeriodo.Count
        ReDim Conq_ESCALA(noPeriodo.Count) : ReDim Conq_ESCALA2(noPeriodo.Count)
        ReDim Conq_Valor(noPeriodo.Count) : ReDim Conq_Rentab(noPeriodo.Count) : ReDim Conq_Quant(noPeriodo.Count)
        ReDim Conq_QuantLT(noPeriodo.Count) : ReDim Conq_QuantKG(noPeriodo.Count) : ReDim Conq_QuantMT(noPeriodo.Count)
        Dim totais(6) As Double
        For Each compra In compras
            Dim p As Integer = chaves.IndexOf(compra.Chave) + 1
            Conq_QuebraDescr(p) = compra.Descricao
            ' Slot 0 of Conq_DatasTodas holds no month. Because of that, the index found here is
            ' directly the 1-based month column.
            Conq_SimNao(p, Array.IndexOf(Conq_DatasTodas, compra.Mes)) = 1
        Next
        ' totais(1) to totais(6) add up value, profitability, quantity, litres, kilos and metres
        ' over the period rows. They decide which measures are offered below.
        For k As Integer = 1 To noPeriodo.Count
            Dim compra As LinhaVendas = noPeriodo(k - 1)
            Conq_ESCALA(k) = "#" & compra.Chave & "#"
            Conq_ESCALA2(k) = compra.Mes
            Conq_Valor(k) = compra.Valor : Conq_Rentab(k) = compra.Rentab : Conq_Quant(k) = compra.Quant
            Conq_QuantLT(k) = compra.Litros : Conq_QuantKG(k) = compra.Quilos : Conq_QuantMT(k) = compra.Metros
            totais(1) += compra.Valor : totais(2) += compra.Rentab : totais(3) += compra.Quant
            totais(4) += compra.Litros : totais(5) += compra.Quilos : totais(6) += compra.Metros
        Next
        Barra1.Value = 50
        ' The arrays above are already resized and filled before this check. On an empty period
        ' they are left holding no rows, and the result screen is not opened.
        If noPeriodo.Count = 0 Then
            Barra1.Visible = False
            MsgBox("Não existem informações a serem analisadas no período.", MsgBoxStyle.Information, "Movimentos")
            Return
        End If

        yConquista_ListHelpCampo = If(Filtros.Count > 0, Help.TextoDeFiltros(Filtros, Tipos), "Todas as vendas")
        yConquista_TipoGrafico = 1
        yConquista_PrimeiroGrafico = ""
        xGrfLst7 = "1"
        With frmMovimentosResultado
            .Filtros = Filtros
            .MesBase = yMovimentos_FocoMes
            .AnoBase = yMovimentos_FocoAno
            .cmbTipo.Items.Clear()
            .cmbTipo.Items.Add("Frequência")
            ' A measure is listed only when its period total is nonzero. Value and profitability
            ' also need permission. "Frequência" is always listed and is selected as the first
            ' item.
            If totais(1) <> 0 And PermiteVisualizarValor Then .cmbTipo.Items.Add("Valores")
            If totais(2) <> 0 And PermiteVisualizarRentabilidade Then .cmbTipo.Items.Add("Rentabilidade")
            If totais(3) <> 0 Then .cmbTipo.Items.Add("Quantidades")
            If totais(4) <> 0 Then .cmbTipo.Items.Add("Litros")
            If totais(5) <> 0 Then .cmbTipo.Items.Add("Quilos")
            If totais(6) <> 0 Then .cmbTipo.Items.Add("Metros")
            .cmbTipo.SelectedIndex = 0
            frmIndex.AbreFormulario(frmMovimentosResultado)
            ' The chart is generated for the focus month and year set on the filter screen, using
            ' the current sizes of both charts.
            .GeraGrafico(.Chart1.Width, .Chart1.Height, .Chart2.Width, .Chart2.Height, yMovimentos_FocoMes, yMovimentos_FocoAno)
        End With
        Barra1.Visible = False
    End Sub

End Class

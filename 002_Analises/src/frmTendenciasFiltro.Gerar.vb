Imports Cyreren.Analises.Model
Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Core.Model

''' <summary>
''' Gerar of Tendências: the buying rhythm of each element of the chosen dimension, under the
''' filters and in the period, against its own history, into the Frq3_* and Tendencia* arrays that
''' the result screen lists.
''' </summary>
Partial Friend Class frmTendenciasFiltro

    ''' <summary>
    ''' A purchase is one day with sales of the element. Per element: the number of purchases, the
    ''' average interval in days and the average amounts of the purchases before the last one (the
    ''' history), the last purchase and the days since it (to the end of the period), and the
    ''' variation % of the last purchase against the history.
    ''' </summary>
    Private Sub botaoGerar_Click(sender As Object, e As EventArgs) Handles botaoGerar.ClickBotao
        ' When no second-stage type has been chosen, the breakdown falls back to the last
        ' first-stage filter. With neither set, the method returns before touching the progress
        ' bar or the menu.
        Dim coluna As eTipoColuna? = If(TendenciasTipo, TendenciasUltimoFiltro)
        If Not coluna.HasValue Then Return
        frmIndex.menuVoltar.Visible = True
        FormularioAtual = "frmGrafico8G"
        Barra1.Visible = True
        Barra1.Value = 10

        ' The period end loses its time part here and is used twice: as the upper bound of the
        ' query and as the day against which the days since the last purchase are counted.
        Dim fim As Date = dtPeriodoFinal.Value.Date
        ' Rows are read one per key and day, so each row is one purchase. The loop below relies on
        ' each element's rows coming in day order, because it takes First and Last as the first
        ' and last purchase.
        Dim compras As List(Of LinhaVendas) = LinhaVendas.Le(Pesquisa.Chave(coluna.Value) & " AS Chave, " & Pesquisa.Nome(coluna.Value) & " AS Descricao, date(Venda.Emissao) AS Dia",
            Filtros, Cyreren.Analises.Utils.RetornaStringDeData(dtPeriodoInicial.Value), Cyreren.Analises.Utils.RetornaStringDeData(fim), Pesquisa.Chave(coluna.Value) & ", Dia", "Chave, Dia")
        Barra1.Value = 40

        ' GroupBy keeps keys in the order they first appear and keeps each group's rows in source
        ' order, so the day order from the query survives.
        Dim elementos = compras.GroupBy(Function(c) c.Chave).ToList()
        Dim n As Integer = elementos.Count
        yFrequencia_SomaArray2 = n
        ' Each array gets n + 1 slots (0 to n). The loop fills only 1 to n, so slot 0 keeps its
        ' default. With n = 0 the arrays are still re-dimensioned, which drops the previous run's
        ' results.
        ReDim Frq3_EscalaEle(n) : ReDim Frq3_NumCompras(n) : ReDim Frq3_PadraoIntervaloDias(n)
        ReDim Frq3_PadraoIntervaloValor(n) : ReDim Frq3_PadraoIntervaloRentab(n) : ReDim Frq3_PadraoIntervaloQuant(n)
        ReDim Frq3_PadraoIntervaloLitros(n) : ReDim Frq3_PadraoIntervaloQuilos(n) : ReDim Frq3_PadraoIntervaloMetros(n)
        ReDim Frq3_UltimaData(n) : ReDim Frq3_UltimaVendaNumDias(n) : ReDim Frq3_UltimaVendaValor(n) : ReDim Frq3_UltimaVendaRentab(n)
        ReDim Frq3_UltimaVendaQuant(n) : ReDim Frq3_UltimaVendaLitros(n) : ReDim Frq3_UltimaVendaQuilos(n) : ReDim Frq3_UltimaVendaMetros(n)
        ReDim TendenciaValores(n) : ReDim TendenciaRentabilidades(n) : ReDim TendenciaQuantidades(n)
        ReDim TendenciaLitros(n) : ReDim TendenciaQuilos(n) : ReDim TendenciaMetros(n)
        ' Only slots 1 to 6 are used. They hold the sums of the last-purchase amounts for value,
        ' margin, quantity, litres, kilos and metres, and decide which measures are offered.
        Dim totais(6) As Double
        For i As Integer = 1 To n
            Dim lista As List(Of LinhaVendas) = elementos(i - 1).ToList()
            Dim ultima As LinhaVendas = lista.Last()
            ' The history is every purchase but the last. With a single purchase it is empty, the
            ' averages keep their zero default, and every variation comes out 0.
            Dim historia As List(Of LinhaVendas) = lista.Take(lista.Count - 1).ToList()
            ' Dia must be exactly yyyy-MM-dd. Any other text throws FormatException, and nothing
            ' here catches it.
            Dim ultimaData As Date = Date.ParseExact(ultima.Dia, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            Dim primeiraData As Date = Date.ParseExact(lista.First().Dia, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            Frq3_EscalaEle(i) = ultima.Descricao
            Frq3_NumCompras(i) = lista.Count
            ' The interval is the span from the first to the last purchase divided by the number
            ' of gaps. Purchases on days 1, 11 and 31 give 30 / 2 = 15. CInt rounds a half to the
            ' even number.
            Frq3_PadraoIntervaloDias(i) = If(lista.Count > 1, CInt((ultimaData - primeiraData).TotalDays / (lista.Count - 1)), 0)
            Frq3_UltimaData(i) = ultimaData
            ' A last purchase on the 20th with the period ending on the 31st gives 11.
            Frq3_UltimaVendaNumDias(i) = CInt((fim - ultimaData).TotalDays)
            Frq3_UltimaVendaValor(i) = CDec(ultima.Valor) : Frq3_UltimaVendaRentab(i) = CDec(ultima.Rentab)
            Frq3_UltimaVendaQuant(i) = ultima.Quant : Frq3_UltimaVendaLitros(i) = ultima.Litros
            Frq3_UltimaVendaQuilos(i) = ultima.Quilos : Frq3_UltimaVendaMetros(i) = ultima.Metros
            If historia.Count > 0 Then
                Frq3_PadraoIntervaloValor(i) = historia.Average(Function(c) c.Valor)
                Frq3_PadraoIntervaloRentab(i) = historia.Average(Function(c) c.Rentab)
                Frq3_PadraoIntervaloQuant(i) = historia.Average(Function(c) c.Quant)
                Frq3_PadraoIntervaloLitros(i) = historia.Average(Function(c) c.Litros)
                Frq3_PadraoIntervaloQuilos(i) = historia.Average(Function(c) c.Quilos)
                Frq3_PadraoIntervaloMetros(i) = historia.Average(Function(c) c.Metros)
            End If
            TendenciaValores(i) = Variacao(ultima.Valor, Frq3_PadraoIntervaloValor(i))
            TendenciaRentabilidades(i) = Variacao(ultima.Rentab, Frq3_PadraoIntervaloRentab(i))
            ' The quantity variation is rounded again, to a whole percent, by CInt.
            TendenciaQuantidades(i) = CInt(Variacao(ultima.Quant, Frq3_PadraoIntervaloQuant(i)))
            TendenciaLitros(i) = Variacao(ultima.Litros, Frq3_PadraoIntervaloLitros(i))
            TendenciaQuilos(i) = Variacao(ultima.Quilos, Frq3_PadraoIntervaloQuilos(i))
            TendenciaMetros(i) = Variacao(ultima.Metros, Frq3_PadraoIntervaloMetros(i))
            totais(1) += ultima.Valor : totais(2) += ultima.Rentab : totais(3) += ultima.Quant
            totais(4) += ultima.Litros : totais(5) += ultima.Quilos : totais(6) += ultima.Metros
        Next
        Barra1.Value = 70
        ' The empty case is tested only after the arrays are rebuilt, so the message leaves them
        ' empty rather than stale.
        If n = 0 Then
            Barra1.Visible = False
            MsgBox("Não existem informações a serem analisadas no período.", MsgBoxStyle.Information, "Tendências")
            Return
        End If

        ' First throws if Tipos has no entry for the chosen type.
        yFrequencia_ElementoList = Tipos.First(Function(t) t.TipoColuna = coluna.Value).DescricaoPlural
        xDescricaoGrafico8a = "Tendências de " & yFrequencia_ElementoList
        yFrequencia_ListHelpCampo = If(Filtros.Count > 0, Help.TextoDeFiltros(Filtros, Tipos), "Todas as vendas")
        yFrequencia_DiaFinal1 = fim.Day.ToString("00")
        yFrequencia_MesFinal1 = fim.Month.ToString("00")
        yFrequencia_AnoFinal1 = fim.Year
        xGrfLst8 = "2"
        With frmTendenciasResultado
            .cmbToleraMais.Text = yFrequencia_ToleraMais.ToString()
            .cmbToleraMenos.Text = TendenciaToleraMenos.ToString()
            .cmbTipo.Items.Clear()
            ' A measure is listed only when its summed last purchases are not zero. Value and
            ' margin also need the matching permission. The list order fixes which measure index 0
            ' selects.
            If totais(1) <> 0 And PermiteVisualizarValor Then .cmbTipo.Items.Add("Valores")
            If totais(2) <> 0 And PermiteVisualizarRentabilidade Then .cmbTipo.Items.Add("Rentabilidade")
            If totais(3) <> 0 Then .cmbTipo.Items.Add("Quantidades")
            If totais(4) <> 0 Then .cmbTipo.Items.Add("Litros")
            If totais(5) <> 0 Then .cmbTipo.Items.Add("Quilos")
            If totais(6) <> 0 Then .cmbTipo.Items.Add("Metros")
            ' When no measure qualifies, the result form is never opened.
            If .cmbTipo.Items.Count = 0 Then
                Barra1.Visible = False
                MsgBox("Não existem informações a serem analisadas no período.", MsgBoxStyle.Information, "Tendências")
                Return
            End If
            frmIndex.AbreFormulario(frmTendenciasResultado)
            .cmbTipo.SelectedIndex = 0
        End With
        Barra1.Visible = False
    End Sub

    ''' <summary>
    ''' Percent change of the last purchase against the average, rounded to two decimals. A last
    ''' purchase of 150 against an average of 120 gives 25. A zero average gives 0 instead of
    ''' dividing by zero.
    ''' </summary>
    Private Shared Function Variacao(ultima As Double, media As Double) As Double
        Return If(media = 0, 0, Math.Round((ultima - media) / media * 100, 2))
    End Function

    ''' <summary>
    ''' The first-row buttons without a handler of their own, as btnRegiao_Click: the dimension's
    ''' values are listed to filter on.
    ''' </summary>
    Private Async Sub btnPrimeiraLinha_Click(sender As Object, e As EventArgs) Handles btnCanal.Click, btnCidade.Click, btnCliente.Click, btnCoringa.Click,
            btnEstado.Click, btnGerente.Click, btnGrupo.Click, btnLinha.Click, btnMarca.Click, btnProduto.Click
        ' Every button in the Handles clause has an entry here. A button added there without an
        ' entry makes the lookup throw KeyNotFoundException.
        Dim colunas As New Dictionary(Of Object, eTipoColuna) From {
            {btnCanal, eTipoColuna.Canal}, {btnCidade, eTipoColuna.Cidade}, {btnCliente, eTipoColuna.Cliente}, {btnCoringa, eTipoColuna.Coringa},
            {btnEstado, eTipoColuna.Estado}, {btnGerente, eTipoColuna.Gerente}, {btnGrupo, eTipoColuna.Grupo}, {btnLinha, eTipoColuna.Linha},
            {btnMarca, eTipoColuna.Marca}, {btnProduto, eTipoColuna.Produto}}
        ' The last filter is set before listing, because Help_Tendencias picks its step from
        ' TendenciasUltimoFiltro.
        TendenciasUltimoFiltro = colunas(sender)
        Await preencheListaAsync(colunas(sender))
    End Sub

    ''' <summary>
    ''' Unlike the other second-stage handlers, this one checks the flag only once. A value that
    ''' MontaData leaves in it does not stop the selection.
    ''' </summary>
    Private Sub btnSubgrupo2_Click(sender As Object, e As EventArgs) Handles btnSubgrupo2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
            LimpaLista()
            botaoGerar.Ativo = True
            TendenciasTipo = eTipoColuna.Subgrupo
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub

    Private Sub txtPesquisa_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPesquisa.KeyPress
        ' Character 27 is Escape, which clears the search text.
        If e.KeyChar = Chr(27) Then txtPesquisa.Text = ""
    End Sub

End Class

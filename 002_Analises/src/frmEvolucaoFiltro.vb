Imports Cyreren.Analises.Model
Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Analises.Services
Imports Cyreren.Core.Model

''' <summary>
''' Filter screen of Evolução: the period and the filters; Gerar compares the period with the
''' same period a year earlier (005's Evolucao.RetornaElementosPesquisa) on the result screen.
''' </summary>
Public Class frmEvolucaoFiltro
    Implements iFormFilho

    ''' <summary>
    ''' The full list last read; the search binds filtered copies of it.
    ''' </summary>
    Private Property ListaValores As List(Of ItemLista)
    Public Property Filtros As List(Of Filtro)

    Private Function Botoes() As Dictionary(Of Button, eTipoColuna)
        Return New Dictionary(Of Button, eTipoColuna) From {{btnUnidade, eTipoColuna.Filial}, {btnEstado, eTipoColuna.Estado}, {btnCidade, eTipoColuna.Cidade}, {btnRegiao, eTipoColuna.Regiao}, {btnGerente, eTipoColuna.Gerente}, {btnRepresentante, eTipoColuna.Representante}, {btnCanal, eTipoColuna.Canal}, {btnSegmento, eTipoColuna.Segmento}, {btnMarca, eTipoColuna.Marca}, {btnLinha, eTipoColuna.Linha}, {btnGrupo, eTipoColuna.Grupo}, {btnSubgrupo, eTipoColuna.Subgrupo}, {btnProduto, eTipoColuna.Produto}, {btnCliente, eTipoColuna.Cliente}, {btnCoringa, eTipoColuna.Coringa}}
    End Function

    Public Sub LimpaLista()
        ListaValores = New List(Of ItemLista)
        List1.DataSource = ListaValores
    End Sub

    ''' <summary>
    ''' Resets the screen: period from xDataInicio to xDataFim, no filter, Gerar active (with no
    ''' filter the evolution covers all sales).
    ''' </summary>
    Public Sub IniciaTela() Implements iFormFilho.IniciaTela
        ' Unlike Comparação, Gerar is active from the start, because no filter is needed.
        dtPeriodoInicial.Value = xDataInicio
        dtPeriodoFinal.Value = xDataFim
        dtPeriodoInicial.Enabled = True
        dtPeriodoFinal.Enabled = True
        Filtros = New List(Of Filtro)
        ' Zero means no dimension listed yet; the help and List1_CellClick read it as the step
        ' marker.
        EvolucaoUltimoFiltro = 0
        LimpaLista()
        txtPesquisa.Text = ""
        For Each botao As Control In FlowLayoutPanel1.Controls
            botao.Enabled = True
        Next
        botaoGerar.Ativo = True
        Barra1.Visible = False
        Help_Evolucao()
    End Sub

    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
    End Sub

    Private Sub Help_Evolucao()
        Dim passo As Evolucao.PassoAjudaEvolucao
        ' For example, a dimension listed with nothing checked gives DataBloqueadas.
        If EvolucaoUltimoFiltro = 0 Then
            passo = Evolucao.PassoAjudaEvolucao.TelaInicial
        ElseIf Filtros.Count = 0 Then
            passo = Evolucao.PassoAjudaEvolucao.DataBloqueadas
        Else
            passo = Evolucao.PassoAjudaEvolucao.FiltrosSelecionados
        End If
        NetControl1.Navigate(Evolucao.RetornaHtmlHelp(passo, dtPeriodoInicial.Value, dtPeriodoFinal.Value, Filtros, Tipos))
    End Sub

    Private Async Sub Botao_Click(sender As Object, e As EventArgs) Handles btnUnidade.Click, btnEstado.Click, btnCidade.Click, btnRegiao.Click, btnGerente.Click, btnRepresentante.Click, btnCanal.Click, btnSegmento.Click, btnMarca.Click, btnLinha.Click, btnGrupo.Click, btnSubgrupo.Click, btnProduto.Click, btnCliente.Click, btnCoringa.Click
        ' A reversed period silently does nothing.
        If dtPeriodoInicial.Value > dtPeriodoFinal.Value Then Return
        Dim coluna As eTipoColuna = Botoes()(CType(sender, Button))
        ' The latest dimension listed is the one that List1_CellClick adds values under.
        EvolucaoUltimoFiltro = coluna
        dtPeriodoInicial.Enabled = False
        dtPeriodoFinal.Enabled = False
        LimpaLista()
        txtPesquisa.Text = ""
        imagemAguarde.Visible = True
        Try
            ' The list is read under the filters already checked, so each later dimension only
            ' shows values still present under them.
            ListaValores = Await Pesquisa.RetornaListaAsync(Banco, Filtros, coluna, Tipos, dtPeriodoInicial.Value, dtPeriodoFinal.Value, Nothing, Nothing)
        Catch ex As Exception
            AvisaFalhaAoCarregarLista(ex, imagemAguarde, dtPeriodoInicial, dtPeriodoFinal)
            Return
        End Try
        List1.DataSource = ListaValores
        imagemAguarde.Visible = False
        Help_Evolucao()
    End Sub

    ''' <summary>
    ''' Clicking a value checks it and adds it to the filters; clicking again takes it out.
    ''' </summary>
    Private Sub List1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles List1.CellClick
        ' OrElse skips the toggle entirely when no dimension has been listed.
        If EvolucaoUltimoFiltro = 0 OrElse Not AlternaFiltroDaLista(List1, e.RowIndex, EvolucaoUltimoFiltro, Filtros) Then Return
        Help_Evolucao()
    End Sub

    Private Sub txtPesquisa_TextChanged(sender As Object, e As EventArgs) Handles txtPesquisa.TextChanged
        ' The search ignores case because both sides are uppercased.
        Dim textoPesquisa As String = txtPesquisa.Text.Trim().ToUpper()
        If String.IsNullOrEmpty(textoPesquisa) Then
            List1.DataSource = ListaValores
        Else
            List1.DataSource = ListaValores.Where(Function(valor) valor.Valor.ToUpper().Contains(textoPesquisa)).ToList()
        End If
    End Sub

    Private Sub dtPeriodoInicial_EnabledChanged(sender As Object, e As EventArgs) Handles dtPeriodoInicial.EnabledChanged
        setaPeriodo.Visible = dtPeriodoInicial.Enabled
    End Sub

    ''' <summary>
    ''' Gerar: the sums per day (a period within one month) or per month of the selected period and
    ''' of the same period a year earlier, into the Inv_* arrays from index 1; the result screen draws
    ''' them.
    ''' </summary>
    Private Sub botaoGerar_Click(sender As Object, e As EventArgs) Handles botaoGerar.ClickBotao
        ' A reversed period makes Gerar do nothing.
        If dtPeriodoInicial.Value > dtPeriodoFinal.Value Then Return
        frmIndex.menuVoltar.Visible = True
        FormularioAtual = "frmGrafico1G"
        Barra1.Visible = True
        Barra1.Value = 10
        Dim inicio As Date = dtPeriodoInicial.Value.Date
        Dim fim As Date = dtPeriodoFinal.Value.Date
        ' Daily when start and end are in the same month. For example, 3 to 20 March 2024 is
        ' daily; 15 January to 10 March is monthly, with inicio moved to 1 January.
        Dim diario As Boolean = inicio.Year = fim.Year AndAlso inicio.Month = fim.Month
        ' Only the start moves to the 1st; the end date stays as picked.
        If Not diario Then inicio = New Date(inicio.Year, inicio.Month, 1)
        Dim itens As List(Of EvolucaoItem)
        itens = Evolucao.RetornaElementosPesquisa(inicio, fim, Filtros, New System.Data.SQLite.SQLiteConnection(StringConexao))
        Barra1.Value = 50

        ' Items dated before inicio are the year-earlier rows, used only for matching below.
        Dim atuais = itens.Where(Function(i) i.Emissao >= inicio).ToList()
        Dim n As Integer = atuais.Count
        yInvestiga_Contador = n
        ' ReDim(n) gives n + 1 slots; slot 0 is left unused and the data starts at 1.
        ReDim Inv_Escala2(n) : ReDim Inv_Escala21(n) : ReDim Inv_Valor2(n) : ReDim Inv_Valor21(n) : ReDim Inv_Valor22(n)
        ReDim Inv_Quant2(n) : ReDim Inv_Quant22(n) : ReDim Inv_QuantLT2(n) : ReDim Inv_QuantLT22(n)
        ReDim Inv_QuantKG2(n) : ReDim Inv_QuantKG22(n) : ReDim Inv_QuantMT2(n) : ReDim Inv_QuantMT22(n)
        yInvestiga_FazGrafValor = 0 : yInvestiga_FazGrafRentab = 0 : yInvestiga_FazGrafQuant = 0
        yInvestiga_FazGrafQuantLT = 0 : yInvestiga_FazGrafQuantKG = 0 : yInvestiga_FazGrafQuantMT = 0
        For i As Integer = 1 To n
            Dim atual As EvolucaoItem = atuais(i - 1)
            ' Matches the exact date one year back. For example, a monthly item on 2024-03-01
            ' matches 2023-03-01.
            Dim anterior As EvolucaoItem = itens.FirstOrDefault(Function(a) a.Emissao = atual.Emissao.AddYears(-1))
            ' The key is a number such as 20240315 (daily) or 202403 (monthly).
            Inv_Escala2(i) = CInt(atual.Emissao.ToString(If(diario, "yyyyMMdd", "yyyyMM")))
            Inv_Escala21(i) = frmEvolucaoResultado.RotuloPeriodo(atual.Emissao, diario)
            Inv_Valor2(i) = Numero(atual.Valor) : Inv_Valor22(i) = Numero(atual.Rentabilidade)
            Inv_Quant2(i) = Numero(atual.Quantidade) : Inv_QuantLT2(i) = Numero(atual.Litros)
            Inv_QuantKG2(i) = Numero(atual.Quilos) : Inv_QuantMT2(i) = Numero(atual.Metros)
            ' Without a year-earlier row, those slots keep the 0 left by ReDim. Rentabilidade is
            ' kept only for the current year.
            If anterior IsNot Nothing Then
                Inv_Valor21(i) = Numero(anterior.Valor) : Inv_Quant22(i) = Numero(anterior.Quantidade)
                Inv_QuantLT22(i) = Numero(anterior.Litros) : Inv_QuantKG22(i) = Numero(anterior.Quilos) : Inv_QuantMT22(i) = Numero(anterior.Metros)
            End If
            ' These totals decide which measures the result offers; each one sums both years,
            ' except Rentabilidade, which sums only the current one.
            yInvestiga_FazGrafValor += Inv_Valor2(i) + Inv_Valor21(i) : yInvestiga_FazGrafRentab += Inv_Valor22(i)
            yInvestiga_FazGrafQuant += Inv_Quant2(i) + Inv_Quant22(i) : yInvestiga_FazGrafQuantLT += Inv_QuantLT2(i) + Inv_QuantLT22(i)
            yInvestiga_FazGrafQuantKG += Inv_QuantKG2(i) + Inv_QuantKG22(i) : yInvestiga_FazGrafQuantMT += Inv_QuantMT2(i) + Inv_QuantMT22(i)
        Next

        yInvestiga_MesInicial2 = Cyreren.Analises.Utils.RetornaMesDeNumero(inicio.Month)
        yInvestiga_AnoInicial1 = inicio.Year
        yInvestiga_MesFinal2 = Cyreren.Analises.Utils.RetornaMesDeNumero(fim.Month)
        yInvestiga_AnoFinal1 = fim.Year
        xDescricaoGrafico11c = "Período de " & yInvestiga_MesInicial2 & "/" & yInvestiga_AnoInicial1 & "  a  " & yInvestiga_MesFinal2 & "/" & yInvestiga_AnoFinal1
        yInvestiga_ListHelpCampo = If(Filtros.Count > 0, Help.TextoDeFiltros(Filtros, Tipos), "Todas as vendas")
        xGrfLst1 = "1"
        yInvestiga_PrimeiroGrafico = ""
        yInvestiga_PrimeiroCombo = ""

        With frmEvolucaoResultado
            .Filtros = Filtros
            .PeriodoInicial = inicio
            .PeriodoFinal = fim
            .cmbTipo.Items.Clear()
            ' A measure is offered only when its total is non-zero and the user's permission
            ' allows it.
            If yInvestiga_FazGrafValor <> 0 And PermiteVisualizarValor Then .cmbTipo.Items.Add("Valores")
            If yInvestiga_FazGrafRentab <> 0 And PermiteVisualizarRentabilidade Then .cmbTipo.Items.Add("Rentabilidade")
            If yInvestiga_FazGrafQuant <> 0 Then .cmbTipo.Items.Add("Quantidades")
            If yInvestiga_FazGrafQuantLT <> 0 Then .cmbTipo.Items.Add("Litros")
            If yInvestiga_FazGrafQuantKG <> 0 Then .cmbTipo.Items.Add("Quilos")
            If yInvestiga_FazGrafQuantMT <> 0 Then .cmbTipo.Items.Add("Metros")
            ' When no measure has data, the result screen is not opened, although its Filtros and
            ' period were already set above.
            If .cmbTipo.Items.Count = 0 Then
                Barra1.Visible = False
                MsgBox("Não existem informações a serem analisadas no período.", MsgBoxStyle.Information, "Evolução")
                Return
            End If
            .cmbTipo.SelectedIndex = 0
            .comboDetalhes.Items.Clear()
            ' The detail combo lists the active, filterable types up to Coringa.
            For Each t In Tipos.Where(Function(x) x.Ativo AndAlso x.PermiteFiltro AndAlso x.TipoColuna <= eTipoColuna.Coringa)
                .comboDetalhes.Items.Add(t.DescricaoPlural)
            Next
            If .comboDetalhes.Items.Count > 0 Then .comboDetalhes.SelectedIndex = 0
            .imgGrafico.Enabled = False
            .imgLista.Enabled = True
            .imgDetalhado.Enabled = True
            ' The form is opened before GeraGrafico so the drawing uses its size on screen.
            frmIndex.AbreFormulario(frmEvolucaoResultado)
            .GeraGrafico(.Width - 50, .Height - 100)
        End With
        Barra1.Visible = False
    End Sub

    Private Shared Function Numero(valor As Object) As Double
        ' Null and DBNull both count as 0 in the arrays and totals.
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
        Return Convert.ToDouble(valor)
    End Function

    Private Async Sub frmEvolucaoFiltro_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            For Each par In Botoes()
                ' The buttons are prepared before IniciaTela enables them. Any exception in this
                ' block ends in the message box below.
                Cyreren.Analises.Utils.PreparaBotao(Tipos, par.Value, par.Key)
            Next
            IniciaTela()
            If Seguranca.SegurancaHabilitada Then List1.Columns("colunaValor").Visible = PermiteVisualizarValor
            Await TelemetriaStorage.RegistrarEventoAsync("Evolução - Filtro")
        Catch ex As Exception
            MessageBox.Show("Ocorre um problema ao carregar este módulo." & vbNewLine & vbNewLine & "Detalhes: " & ex.Message)
        End Try
    End Sub

End Class

Option Compare Text

Imports Cyreren.Analises.Model
Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Analises.Services
Imports Cyreren.Core.Model

''' <summary>
''' The rest of the Comparação filter screen: the two filter sets, the buttons of both rows, the
''' list, the period and the help. Set 1 is chosen in the first row, set 2 in the second; Gerar
''' (botaoGerar_Click) compares them over the same period.
''' </summary>
Partial Friend Class frmComparacaoFiltro

    ''' <summary>
    ''' The full list last read for the chosen dimension. The search box binds filtered copies of
    ''' it, so clearing the search puts every row back.
    ''' </summary>
    Private Property ListaValores As List(Of ItemLista)
    ''' <summary>
    ''' Set 1, filled from the first row. The result screen reads it through the default instance
    ''' for the heading of its listing.
    ''' </summary>
    Public Property Filtros As List(Of Filtro)
    ''' <summary>
    ''' Set 2, filled from the second row once a second-row dimension has been listed.
    ''' </summary>
    Public Property Filtros2 As List(Of Filtro)

    ''' <summary>
    ''' A new empty list is bound, because a List(Of T) raises no change notifications.
    ''' </summary>
    Public Sub LimpaLista()
        ListaValores = New List(Of ItemLista)
        List1.DataSource = ListaValores
    End Sub

    ''' <summary>
    ''' Builds a new dictionary on each call, keyed by the 30 button instances, 15 per row. Each
    ''' dimension appears once in each row, so the dimension alone does not tell the rows apart;
    ''' Botao_Click uses the panel that holds the button for that.
    ''' </summary>
    Private Function Botoes() As Dictionary(Of Button, eTipoColuna)
        Return New Dictionary(Of Button, eTipoColuna) From {
            {btnUnidade, eTipoColuna.Filial}, {btnEstado, eTipoColuna.Estado}, {btnCidade, eTipoColuna.Cidade},
            {btnRegiao, eTipoColuna.Regiao}, {btnGerente, eTipoColuna.Gerente}, {btnRepresentante, eTipoColuna.Representante},
            {btnCanal, eTipoColuna.Canal}, {btnSegmento, eTipoColuna.Segmento}, {btnMarca, eTipoColuna.Marca},
            {btnLinha, eTipoColuna.Linha}, {btnGrupo, eTipoColuna.Grupo}, {btnSubgrupo, eTipoColuna.Subgrupo},
            {btnProduto, eTipoColuna.Produto}, {btnCliente, eTipoColuna.Cliente}, {btnCoringa, eTipoColuna.Coringa},
            {btnUnidade2, eTipoColuna.Filial}, {btnEstado2, eTipoColuna.Estado}, {btnCidade2, eTipoColuna.Cidade},
            {btnRegiao2, eTipoColuna.Regiao}, {btnGerente2, eTipoColuna.Gerente}, {btnRepresentante2, eTipoColuna.Representante},
            {btnCanal2, eTipoColuna.Canal}, {btnSegmento2, eTipoColuna.Segmento}, {btnMarca2, eTipoColuna.Marca},
            {btnLinha2, eTipoColuna.Linha}, {btnGrupo2, eTipoColuna.Grupo}, {btnSubgrupo2, eTipoColuna.Subgrupo},
            {btnProduto2, eTipoColuna.Produto}, {btnCliente2, eTipoColuna.Cliente}, {btnCoringa2, eTipoColuna.Coringa}}
    End Function

    Private Sub carregaBotoes()
        ' Each button is passed with its dimension and the loaded Tipos to PreparaBotao, before
        ' IniciaTela enables the rows.
        For Each par In Botoes()
            Cyreren.Analises.Utils.PreparaBotao(Tipos, par.Value, par.Key)
        Next
    End Sub

    ''' <summary>
    ''' Resets the screen to its first step: period from xDataInicio to xDataFim, both sets empty,
    ''' first row on, second row off, Gerar inactive.
    ''' </summary>
    Public Sub IniciaTela() Implements iFormFilho.IniciaTela
        dtPeriodoInicial.Value = xDataInicio
        dtPeriodoFinal.Value = xDataFim
        dtPeriodoInicial.Enabled = True
        dtPeriodoFinal.Enabled = True
        Filtros = New List(Of Filtro)
        Filtros2 = New List(Of Filtro)
        ' A zero here means that row has no dimension listed yet. Help_Comparacao and
        ' List1_CellClick treat these two values as the step marker.
        ComparacaoUltimoFiltro1 = 0
        ComparacaoUltimoFiltro2 = 0
        LimpaLista()
        txtPesquisa.Text = ""
        For Each botao As Control In FlowLayoutPanel1.Controls
            botao.Enabled = True
        Next
        ' The second row stays off until set 1 has at least one value (see List1_CellClick).
        For Each botao As Control In FlowLayoutPanel2.Controls
            botao.Enabled = False
        Next
        botaoGerar.Ativo = False
        Barra1.Visible = False
        imgSetaEsquerda1.Visible = True
        imgSetaAbaixo1.Visible = False
        imgSetaAcima1.Visible = False
        ' Runs before the help so that the description texts match the reset dates.
        MontaData()
        Help_Comparacao()
    End Sub

    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
    End Sub

    Private Sub Help_Comparacao()
        ' Checks run in this order, so the first match wins. For example, after a first-row list
        ' with nothing checked, ComparacaoUltimoFiltro1 is non-zero and Filtros is empty, which
        ' gives DataBloqueadas.
        Dim passo As Comparacao.PassoAjudaComparacao
        If ComparacaoUltimoFiltro1 = 0 Then
            passo = Comparacao.PassoAjudaComparacao.TelaInicial
        ElseIf Filtros.Count = 0 Then
            passo = Comparacao.PassoAjudaComparacao.DataBloqueadas
        ElseIf ComparacaoUltimoFiltro2 = 0 Then
            passo = Comparacao.PassoAjudaComparacao.FiltrosPrimariosSelecionados
        ElseIf Filtros2.Count = 0 Then
            passo = Comparacao.PassoAjudaComparacao.FiltrosSecundariosIniciados
        Else
            passo = Comparacao.PassoAjudaComparacao.FiltrosSecundariosSelecionados
        End If
        NetControl1.Navigate(Comparacao.RetornaHtmlHelp(passo, dtPeriodoInicial.Value, dtPeriodoFinal.Value, Filtros, Filtros2, Tipos))
    End Sub

    ''' <summary>
    ''' The period text of the result's description (yCompara_*), from the pickers.
    ''' </summary>
    Public Sub MontaData()
        ' The day is padded to two digits (5 gives "05"), the month becomes a name through
        ' RetornaMesDeNumero, and the year stays a number.
        yCompara_DiaInicial1 = dtPeriodoInicial.Value.Day.ToString("00")
        yCompara_MesInicial2 = Cyreren.Analises.Utils.RetornaMesDeNumero(dtPeriodoInicial.Value.Month)
        yCompara_AnoInicial1 = dtPeriodoInicial.Value.Year
        yCompara_DiaFinal1 = dtPeriodoFinal.Value.Day.ToString("00")
        yCompara_MesFinal2 = Cyreren.Analises.Utils.RetornaMesDeNumero(dtPeriodoFinal.Value.Month)
        yCompara_AnoFinal1 = dtPeriodoFinal.Value.Year
    End Sub

    ''' <summary>
    ''' A first-row button lists its dimension for set 1; a second-row button lists it for set 2,
    ''' under the filters of set 1. The period is locked from the first list on.
    ''' </summary>
    Private Async Sub Botao_Click(sender As Object, e As EventArgs) Handles btnUnidade.Click, btnEstado.Click, btnCidade.Click, btnRegiao.Click, btnGerente.Click,
            btnRepresentante.Click, btnCanal.Click, btnSegmento.Click, btnMarca.Click, btnLinha.Click, btnGrupo.Click, btnSubgrupo.Click, btnProduto.Click,
            btnCliente.Click, btnCoringa.Click, btnUnidade2.Click, btnEstado2.Click, btnCidade2.Click, btnRegiao2.Click, btnGerente2.Click, btnRepresentante2.Click,
            btnCanal2.Click, btnSegmento2.Click, btnMarca2.Click, btnLinha2.Click, btnGrupo2.Click, btnSubgrupo2.Click, btnProduto2.Click, btnCliente2.Click, btnCoringa2.Click
        ' With a reversed period nothing is listed or locked; only the arrow is hidden, and
        ' dtPeriodo_ValueChanged shows it again.
        If dtPeriodoInicial.Value > dtPeriodoFinal.Value Then
            imgSetaEsquerda1.Visible = False
            Return
        End If
        Dim coluna As eTipoColuna = Botoes()(CType(sender, Button))
        ' The row is decided by which panel holds the clicked button, not by the dimension.
        Dim segunda As Boolean = FlowLayoutPanel2.Controls.Contains(CType(sender, Control))
        ' Once a second-row dimension is listed, the first row is switched off, so set 1 can no
        ' longer change.
        If segunda Then
            ComparacaoUltimoFiltro2 = coluna
            For Each botao As Control In FlowLayoutPanel1.Controls
                botao.Enabled = False
            Next
        Else
            ComparacaoUltimoFiltro1 = coluna
        End If
        dtPeriodoInicial.Enabled = False
        dtPeriodoFinal.Enabled = False
        MontaData()
        LimpaLista()
        txtPesquisa.Text = ""
        txtPesquisa.Enabled = True
        imgSetaEsquerda1.Visible = False
        imgSetaAbaixo1.Visible = True
        imagemAguarde.Visible = True
        Try
            ' A first-row list is read under set 1's filters, so a later first-row dimension only
            ' shows values still present under the values already checked. A second-row list is
            ' read with a new empty filter list.
            ListaValores = Await Pesquisa.RetornaListaAsync(Banco, If(segunda, New List(Of Filtro), Filtros), coluna, Tipos, dtPeriodoInicial.Value, dtPeriodoFinal.Value, Nothing, Nothing)
        Catch ex As Exception
            ' On failure the method returns before binding, so the grid keeps the empty list from
            ' LimpaLista and the step markers keep the new dimension.
            AvisaFalhaAoCarregarLista(ex, imagemAguarde, dtPeriodoInicial, dtPeriodoFinal)
            Return
        End Try
        List1.DataSource = ListaValores
        imagemAguarde.Visible = False
        Help_Comparacao()
    End Sub

    ''' <summary>
    ''' Clicking a value checks it and adds it to the set being chosen (clicking again takes it
    ''' out). A value in set 1 opens the second row; values in both sets make Gerar active.
    ''' </summary>
    Private Sub List1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles List1.CellClick
        ' Clicks are ignored until some dimension has been listed.
        If ComparacaoUltimoFiltro1 = 0 Then Return
        ' A non-zero second marker sends the click to Filtros2 under the second-row dimension;
        ' otherwise it goes to Filtros under the first-row dimension.
        Dim segunda As Boolean = ComparacaoUltimoFiltro2 <> 0
        ' When AlternaFiltroDaLista returns False, the buttons, Gerar and the help stay as they
        ' were.
        If Not AlternaFiltroDaLista(List1, e.RowIndex, If(segunda, ComparacaoUltimoFiltro2, ComparacaoUltimoFiltro1), If(segunda, Filtros2, Filtros)) Then Return
        ' Only set-1 changes switch the second row: it turns on with the first value and off again
        ' when the last value is taken out.
        If Not segunda Then
            For Each botao As Control In FlowLayoutPanel2.Controls
                botao.Enabled = Filtros.Count > 0
            Next
            imgSetaAcima1.Visible = Filtros.Count > 0
        End If
        ' Both sets must be non-empty. For example, Filtros with 2 values and Filtros2 with none
        ' leaves Gerar inactive.
        botaoGerar.Ativo = Filtros.Count > 0 AndAlso Filtros2.Count > 0
        Help_Comparacao()
    End Sub

    Private Sub txtPesquisa_TextChanged(sender As Object, e As EventArgs) Handles txtPesquisa.TextChanged
        ' The match ignores case because both the trimmed text and each Valor are uppercased. For
        ' example, "ana" matches "MARIANA".
        Dim textoPesquisa As String = txtPesquisa.Text.Trim().ToUpper()
        If String.IsNullOrEmpty(textoPesquisa) Then
            List1.DataSource = ListaValores
        Else
            ' The current cell is cleared before a new filtered list is bound on each keystroke;
            ' ListaValores itself is never narrowed.
            List1.CurrentCell = Nothing
            List1.DataSource = ListaValores.Where(Function(valor) valor.Valor.ToUpper().Contains(textoPesquisa)).ToList()
        End If
    End Sub

    Private Sub txtPesquisa_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPesquisa.KeyPress
        ' Chr(27) is Escape. Emptying the text raises TextChanged, which binds the full list
        ' again.
        If e.KeyChar = Chr(27) Then txtPesquisa.Text = ""
    End Sub

    Private Sub dtPeriodo_ValueChanged(sender As Object, e As EventArgs) Handles dtPeriodoInicial.ValueChanged, dtPeriodoFinal.ValueChanged
        ' Any date change shows the arrow that Botao_Click hides on a reversed period, and
        ' refreshes the description texts.
        imgSetaEsquerda1.Visible = True
        MontaData()
    End Sub

    Private Sub dtPeriodoInicial_EnabledChanged(sender As Object, e As EventArgs) Handles dtPeriodoInicial.EnabledChanged
        ' The arrow next to the period follows the start picker, so it disappears once the period
        ' is locked.
        setaPeriodo.Visible = dtPeriodoInicial.Enabled
    End Sub

    Private Async Sub frmGrafico4_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The buttons are prepared before IniciaTela enables them. Any exception in this block
            ' ends in the message box below.
            carregaBotoes()
            IniciaTela()
            List1.Columns("colunaQuantidade").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            List1.Columns("colunaValor").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            If Seguranca.SegurancaHabilitada Then List1.Columns("colunaValor").Visible = PermiteVisualizarValor
            Await TelemetriaStorage.RegistrarEventoAsync("Comparação - Filtro")
        Catch ex As Exception
            MessageBox.Show("Ocorre um problema ao carregar este módulo." & vbNewLine & vbNewLine & "Detalhes: " & ex.Message)
        End Try
    End Sub

    Private Sub frmGrafico4_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Closing this form ends the whole application, as on the other screens.
        Application.Exit()
    End Sub

    Private Sub FlowLayoutPanel2_Resize(sender As Object, e As EventArgs) Handles FlowLayoutPanel2.Resize
        ' Runs on each resize of the second row's panel, passing it to
        ' DistribuiBotoesEmDuasLinhas.
        DistribuiBotoesEmDuasLinhas(FlowLayoutPanel2)
    End Sub

End Class

Option Compare Text

Imports Cyreren.Analises.Model
Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Analises.Services
Imports Cyreren.Core.Model

''' <summary>
''' Filter screen of Ranking (ABC curve): the first row chooses the filters, the second row the
''' dimension whose elements are ranked ("Entre si" ranks the filtered dimension itself), Faixa 1
''' and Faixa 2 the values that split classes C, B and A. Its designer part is
''' frmRankingFiltro.InitializeComponent.Designer.vb; this file holds the rest of the form.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend Class frmRankingFiltro
    Implements iFormFilho

    ''' <summary>
    ''' Holds the designer-created components that Dispose releases.
    ''' </summary>
    Private components As System.ComponentModel.IContainer
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents txtCurva2 As System.Windows.Forms.TextBox
    Friend WithEvents txtCurva1 As System.Windows.Forms.TextBox
    Friend WithEvents btnCliente2 As System.Windows.Forms.Button
    Friend WithEvents btnEstado2 As System.Windows.Forms.Button
    Friend WithEvents btnCidade2 As System.Windows.Forms.Button
    Friend WithEvents btnRegiao2 As System.Windows.Forms.Button
    Friend WithEvents btnGerente2 As System.Windows.Forms.Button
    Friend WithEvents btnRepresentante2 As System.Windows.Forms.Button
    Friend WithEvents btnCanal2 As System.Windows.Forms.Button
    Friend WithEvents btnSegmento2 As System.Windows.Forms.Button
    Friend WithEvents btnMarca2 As System.Windows.Forms.Button
    Friend WithEvents btnLinha2 As System.Windows.Forms.Button
    Friend WithEvents btnGrupo2 As System.Windows.Forms.Button
    Friend WithEvents btnProduto2 As System.Windows.Forms.Button
    Friend WithEvents btnCoringa2 As System.Windows.Forms.Button
    Friend WithEvents btnUnidade2 As System.Windows.Forms.Button
    Friend WithEvents btnEstado As System.Windows.Forms.Button
    Friend WithEvents btnUnidade As System.Windows.Forms.Button
    Friend WithEvents dtPeriodoInicial As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtPeriodoFinal As System.Windows.Forms.DateTimePicker
    ''' <summary>
    ''' Made visible by Gerar when the Faixa check fails.
    ''' </summary>
    Friend WithEvents setaFaixas As System.Windows.Forms.Label
    Friend WithEvents btnSubgrupo2 As System.Windows.Forms.Button
    Friend WithEvents btnSubgrupo As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    ''' <summary>
    ''' Shown while a first-row search is loading, and hidden once its list is bound.
    ''' </summary>
    Friend WithEvents imagemAguarde As System.Windows.Forms.PictureBox
    Friend WithEvents List1 As System.Windows.Forms.DataGridView
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colunaTipo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colunaId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colunaQuantidade As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colunaValor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colCnpj As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Label4 As System.Windows.Forms.Label
    ''' <summary>
    ''' In this form, Ativo is set True only by EscolheTipo and False by IniciaTela or by an empty
    ''' result. Its ClickBotao event runs Gerar.
    ''' </summary>
    Friend WithEvents botaoGerar As Analises.BotaoGerar
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents FlowLayoutPanel2 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents Label5 As System.Windows.Forms.Label

    ''' <summary>
    ''' The full result of the last first-row search. The grid shows either this list or, while
    ''' txtPesquisa has text, a filtered copy of it.
    ''' </summary>
    Private Property ListaValores As List(Of ItemLista)
    ''' <summary>
    ''' The values chosen so far. The same list object is passed to the searches, to LinhaVendas.Le
    ''' and to frmRankingResultado.Filtros, and IniciaTela replaces it with a new one.
    ''' </summary>
    Public Property Filtros As List(Of Filtro)

    ''' <summary>
    ''' InitializeComponent, in the designer part, creates every control used below, so it must run
    ''' first.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' MyBase.Dispose sits in Finally, so the form is disposed even when releasing components
        ' throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the list instead of clearing it, and rebinds the grid so that it shows no rows.
    ''' </summary>
    Public Sub LimpaLista()
        ListaValores = New List(Of ItemLista)
        List1.DataSource = ListaValores
    End Sub

    ''' <summary>
    ''' A new dictionary is built on every call. Buttons of both rows map to the same dimensions, so
    ''' the dimension alone does not tell which row was clicked; Botao_Click checks the panel for
    ''' that. Indexing with a button not listed here throws KeyNotFoundException.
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

    ''' <summary>
    ''' Resets the screen: period from xDataInicio to xDataFim, no filter, first row on, second row
    ''' off, Gerar inactive.
    ''' </summary>
    Public Sub IniciaTela() Implements iFormFilho.IniciaTela
        dtPeriodoInicial.Value = xDataInicio
        dtPeriodoFinal.Value = xDataFim
        dtPeriodoInicial.Enabled = True
        dtPeriodoFinal.Enabled = True
        Filtros = New List(Of Filtro)
        ' Setting both fields to Nothing makes Help_Ranking show the initial step.
        RankingUltimoFiltro = Nothing
        RankingTipo = Nothing
        LimpaLista()
        txtPesquisa.Text = ""
        ' Only the first row is usable until a value is chosen in the list.
        For Each botao As Control In FlowLayoutPanel1.Controls
            botao.Enabled = True
        Next
        For Each botao As Control In FlowLayoutPanel2.Controls
            botao.Enabled = False
        Next
        btnTudo.Enabled = False
        botaoGerar.Ativo = False
        Barra1.Visible = False
        imgSetaEsquerda1.Visible = True
        imgSetaAbaixo1.Visible = False
        imgSetaAcima1.Visible = False
        imgSetaAcima2.Visible = False
        MontaData()
        Help_Ranking()
    End Sub

    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
    End Sub

    ''' <summary>
    ''' The help step follows the screen's progress: no dimension clicked yet; a dimension clicked
    ''' with no value chosen; values chosen; then a ranking dimension chosen.
    ''' </summary>
    Private Sub Help_Ranking()
        Dim passo As Ranking.PassoAjudaRanking
        If Not RankingUltimoFiltro.HasValue Then
            passo = Ranking.PassoAjudaRanking.TelaInicial
        ElseIf Filtros.Count = 0 And Not RankingTipo.HasValue Then
            passo = Ranking.PassoAjudaRanking.DataBloqueadas
        ElseIf Not RankingTipo.HasValue Then
            passo = Ranking.PassoAjudaRanking.FiltrosPrimariosSelecionados
        Else
            passo = Ranking.PassoAjudaRanking.TipoSelecionado
        End If
        ' Val reads '.' as the decimal point and stops at the first character it cannot read. So
        ' the box text '1.500' reaches the help as 1.5, and '2,5' reaches it as 2.
        NetControl1.Navigate(Ranking.RetornaHtmlHelp(passo, dtPeriodoInicial.Value, dtPeriodoFinal.Value, Filtros, RankingTipo, CDec(Val(txtCurva1.Text)), CDec(Val(txtCurva2.Text)), Tipos))
    End Sub

    ''' <summary>
    ''' The period as text (DataInicial/DataFinal, yyyy-mm-dd) and for the result's description.
    ''' </summary>
    Public Sub MontaData()
        DataInicial = Cyreren.Analises.Utils.RetornaStringDeData(dtPeriodoInicial.Value)
        DataFinal = Cyreren.Analises.Utils.RetornaStringDeData(dtPeriodoFinal.Value)
        ' In this custom format, '/' is replaced by the current culture's date separator.
        xDescricaoGrafico22b = dtPeriodoInicial.Value.ToString("dd/MM/yyyy") & " a " & dtPeriodoFinal.Value.ToString("dd/MM/yyyy")
    End Sub

    ''' <summary>
    ''' A first-row button lists its dimension's values to filter on; a second-row button chooses
    ''' the dimension to rank. The period is locked from then on.
    ''' </summary>
    Private Async Sub Botao_Click(sender As Object, e As EventArgs) Handles btnUnidade.Click, btnEstado.Click, btnCidade.Click, btnRegiao.Click, btnGerente.Click,
            btnRepresentante.Click, btnCanal.Click, btnSegmento.Click, btnMarca.Click, btnLinha.Click, btnGrupo.Click, btnSubgrupo.Click, btnProduto.Click,
            btnCliente.Click, btnCoringa.Click, btnUnidade2.Click, btnEstado2.Click, btnCidade2.Click, btnRegiao2.Click, btnGerente2.Click, btnRepresentante2.Click,
            btnCanal2.Click, btnSegmento2.Click, btnMarca2.Click, btnLinha2.Click, btnGrupo2.Click, btnSubgrupo2.Click, btnProduto2.Click, btnCliente2.Click, btnCoringa2.Click
        ' A reversed period stops here before anything is locked, so the dates can still be
        ' corrected.
        If dtPeriodoInicial.Value > dtPeriodoFinal.Value Then
            imgSetaEsquerda1.Visible = False
            Return
        End If
        Dim coluna As eTipoColuna = Botoes()(CType(sender, Button))
        ' From the first valid click the period cannot change; only IniciaTela unlocks it.
        ' MontaData then refreshes the period text from the locked values.
        dtPeriodoInicial.Enabled = False
        dtPeriodoFinal.Enabled = False
        MontaData()
        ' A second-row button only records the ranking dimension; no list is loaded for it.
        If FlowLayoutPanel2.Controls.Contains(CType(sender, Control)) Then
            EscolheTipo(coluna)
            Return
        End If
        ' Remembered for the list clicks and for "Entre si", which ranks this same dimension.
        RankingUltimoFiltro = coluna
        LimpaLista()
        txtPesquisa.Text = ""
        txtPesquisa.Enabled = True
        ' "Entre si" is offered only when this search starts with no value chosen yet.
        btnTudo.Enabled = Filtros.Count = 0
        imgSetaEsquerda1.Visible = False
        imgSetaAbaixo1.Visible = True
        imagemAguarde.Visible = True
        Try
            ' Values already chosen in Filtros narrow the search. The UI thread stays free while
            ' the search is awaited.
            ListaValores = Await Pesquisa.RetornaListaAsync(Banco, Filtros, coluna, Tipos, dtPeriodoInicial.Value, dtPeriodoFinal.Value, Nothing, Nothing)
        Catch ex As Exception
            ' On failure the list stays the empty one set by LimpaLista. The steps after the load,
            ' including the bind and the help refresh, are skipped.
            AvisaFalhaAoCarregarLista(ex, imagemAguarde, dtPeriodoInicial, dtPeriodoFinal)
            Return
        End Try
        List1.DataSource = ListaValores
        imagemAguarde.Visible = False
        Help_Ranking()
    End Sub

    ''' <summary>
    ''' "Entre si": the elements of the filtered dimension are ranked among themselves.
    ''' </summary>
    Private Sub btnTudo_Click(sender As Object, e As EventArgs) Handles btnTudo.Click
        ' Without an earlier first-row click there is nothing to rank, and the click does nothing.
        If RankingUltimoFiltro.HasValue Then EscolheTipo(RankingUltimoFiltro.Value)
    End Sub

    Private Sub EscolheTipo(coluna As eTipoColuna)
        ' The dimension is stored twice. RankingTipo drives Help_Ranking and Gerar here, and
        ' yQuemeQuem_Campo3Salva is what the result form checks to choose the caption of the
        ' description column.
        RankingTipo = coluna
        yQuemeQuem_Campo3Salva = coluna
        LimpaLista()
        ' Every dimension button is locked after the choice, and only IniciaTela unlocks them. A
        ' new ranking therefore starts from a reset screen.
        For Each botao As Control In FlowLayoutPanel1.Controls
            botao.Enabled = False
        Next
        For Each botao As Control In FlowLayoutPanel2.Controls
            botao.Enabled = False
        Next
        btnTudo.Enabled = False
        imgSetaAbaixo1.Visible = False
        imgSetaAcima2.Visible = False
        botaoGerar.Ativo = True
        Help_Ranking()
    End Sub

    ''' <summary>
    ''' Clicking a value checks it and adds it to the filters (clicking again takes it out); once a
    ''' value is chosen the second row opens.
    ''' </summary>
    Private Sub List1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles List1.CellClick
        ' OrElse keeps .Value from being read when no dimension was clicked, which would throw. A
        ' False result from AlternaFiltroDaLista leaves everything unchanged.
        If Not RankingUltimoFiltro.HasValue OrElse Not AlternaFiltroDaLista(List1, e.RowIndex, RankingUltimoFiltro.Value, Filtros) Then Return
        ' The second row opens once at least one value is chosen, and closes again when the last
        ' one is unchecked.
        For Each botao As Control In FlowLayoutPanel2.Controls
            botao.Enabled = Filtros.Count > 0
        Next
        imgSetaAcima2.Visible = Filtros.Count > 0
        Help_Ranking()
    End Sub

    Private Sub txtPesquisa_TextChanged(sender As Object, e As EventArgs) Handles txtPesquisa.TextChanged
        ' Upper-casing both sides makes the match case-insensitive. Text made only of spaces
        ' counts as empty and restores the full list.
        Dim textoPesquisa As String = txtPesquisa.Text.Trim().ToUpper()
        If String.IsNullOrEmpty(textoPesquisa) Then
            List1.DataSource = ListaValores
        Else
            List1.CurrentCell = Nothing
            ' ToList makes a new list, so ListaValores keeps every row and an emptied box can
            ' restore it.
            List1.DataSource = ListaValores.Where(Function(valor) valor.Valor.ToUpper().Contains(textoPesquisa)).ToList()
        End If
    End Sub

    Private Sub txtPesquisa_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtPesquisa.KeyPress
        ' Esc empties the box, and TextChanged then rebinds the full list.
        If e.KeyChar = Chr(27) Then txtPesquisa.Text = ""
    End Sub

    Private Sub dtPeriodoInicial_EnabledChanged(sender As Object, e As EventArgs) Handles dtPeriodoInicial.EnabledChanged
        ' The period arrow is shown exactly while the dates can still be changed.
        setaPeriodo.Visible = dtPeriodoInicial.Enabled
    End Sub

    Private Sub FlowLayoutPanel2_Resize(sender As Object, e As EventArgs) Handles FlowLayoutPanel2.Resize
        DistribuiBotoesEmDuasLinhas(FlowLayoutPanel2)
    End Sub

    Private Async Sub frmGrafico2_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Buttons are prepared from Tipos before IniciaTela resets the screen.
            For Each par In Botoes()
                Cyreren.Analises.Utils.PreparaBotao(Tipos, par.Value, par.Key)
            Next
            IniciaTela()
            List1.Columns("colunaQuantidade").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            List1.Columns("colunaValor").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            ' The value column is hidden only when security is on and the user may not see values.
            If Seguranca.SegurancaHabilitada Then List1.Columns("colunaValor").Visible = PermiteVisualizarValor
            ' Telemetry is awaited inside the same Try, so a failure there also shows the load
            ' message.
            Await TelemetriaStorage.RegistrarEventoAsync("Ranking - Filtro")
        Catch ex As Exception
            MessageBox.Show("Ocorre um problema ao carregar este módulo." & vbNewLine & vbNewLine & "Detalhes: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Gerar: reads the sums of each element of the ranked dimension under the filters and in the
    ''' period, biggest value first, into the QeQ_* arrays (from index 1) with the averages per
    ''' unit, litre, kilo and metre; Faixa 1 and Faixa 2 come from the two boxes. Then the result
    ''' screen draws the ABC chart and listing.
    ''' </summary>
    Private Sub botaoGerar_Click(sender As Object, e As EventArgs) Handles botaoGerar.ClickBotao
        ' Without a ranking dimension, Gerar does nothing.
        If Not RankingTipo.HasValue Then Return
        ' Dots are dropped as thousands separators, and the comma becomes Val's decimal point. So
        ' '1.500,75' becomes '1500.75', read as 1500.75, and '1,5' becomes 1.5. An empty or
        ' unreadable box gives 0.
        yQuemeQuem_Faixa1 = Val(txtCurva1.Text.Replace(".", "").Replace(",", "."))
        yQuemeQuem_Faixa2 = Val(txtCurva2.Text.Replace(".", "").Replace(",", "."))
        ' Equal limits are refused too. The result form's banding needs Faixa1 below Faixa2. With
        ' two empty boxes both limits are 0, so this message shows.
        If yQuemeQuem_Faixa1 >= yQuemeQuem_Faixa2 Then
            MsgBox("A Faixa 2 deve ser maior que a Faixa 1.", MsgBoxStyle.Exclamation, "Ranking")
            setaFaixas.Visible = True
            Return
        End If
        frmIndex.menuVoltar.Visible = True
        FormularioAtual = "frmGrafico2G"
        Barra1.Visible = True
        Barra1.Value = 10
        MontaData()

        Dim coluna As eTipoColuna = RankingTipo.Value
        ' Returns one row per element of the ranked dimension, under Filtros and the period text
        ' from MontaData. The name is aliased Descricao, and rows are ordered by Valor DESC as
        ' passed. The result form bands and opens sections in this same order for every measure,
        ' not only for Valores.
        Dim linhas As List(Of LinhaVendas) = LinhaVendas.Le(Pesquisa.Nome(coluna) & " AS Descricao", Filtros, DataInicial, DataFinal, Pesquisa.Chave(coluna), "Valor DESC")

        ' The result form loops from index 1 up to this count inclusive.
        yQuemeQuem_Contador1 = linhas.Count
        Dim n As Integer = linhas.Count
        ' Arrays are sized n + 1 so that indexes 1 to n hold rows. Index 0 keeps default values,
        ' and the report loop visits it without effect.
        ReDim QeQ_Descricao2(n) : ReDim QeQ_Escala2(n) : ReDim QeQ_Porcentual2(n)
        ReDim QeQ_Valor2(n) : ReDim QeQ_Rentab2(n) : ReDim QeQ_Quantidade2(n) : ReDim QeQ_QuantLT2(n) : ReDim QeQ_QuantKG2(n) : ReDim QeQ_QuantMT2(n)
        ReDim QeQ_QTVM(n) : ReDim QeQ_QTRM(n) : ReDim QeQ_LTVM(n) : ReDim QeQ_LTRM(n) : ReDim QeQ_QLVM(n) : ReDim QeQ_QLRM(n) : ReDim QeQ_MTVM(n) : ReDim QeQ_MTRM(n)
        ' The grand totals restart at 0. They decide which measures are offered, and they are the
        ' divisors of every share in the result.
        yQuemeQuem_FazGrafValor = 0 : yQuemeQuem_FazGrafRentab = 0 : yQuemeQuem_FazGrafQuant = 0
        yQuemeQuem_FazGrafQuantLT = 0 : yQuemeQuem_FazGrafQuantKG = 0 : yQuemeQuem_FazGrafQuantMT = 0
        For i As Integer = 1 To n
            Dim linha = linhas(i - 1)
            QeQ_Descricao2(i) = linha.Descricao
            QeQ_Valor2(i) = linha.Valor : QeQ_Rentab2(i) = linha.Rentab : QeQ_Quantidade2(i) = linha.Quant
            QeQ_QuantLT2(i) = linha.Litros : QeQ_QuantKG2(i) = linha.Quilos : QeQ_QuantMT2(i) = linha.Metros
            ' Media gives the average per unit, litre, kilo or metre, or 0 when the quantity is 0.
            ' For example, Valor 300 over 4 units gives 75.
            QeQ_QTVM(i) = Media(QeQ_Valor2(i), QeQ_Quantidade2(i)) : QeQ_QTRM(i) = Media(QeQ_Rentab2(i), QeQ_Quantidade2(i))
            QeQ_LTVM(i) = Media(QeQ_Valor2(i), QeQ_QuantLT2(i)) : QeQ_LTRM(i) = Media(QeQ_Rentab2(i), QeQ_QuantLT2(i))
            QeQ_QLVM(i) = Media(QeQ_Valor2(i), QeQ_QuantKG2(i)) : QeQ_QLRM(i) = Media(QeQ_Rentab2(i), QeQ_QuantKG2(i))
            QeQ_MTVM(i) = Media(QeQ_Valor2(i), QeQ_QuantMT2(i)) : QeQ_MTRM(i) = Media(QeQ_Rentab2(i), QeQ_QuantMT2(i))
            ' The totals include every row, negative ones as well.
            yQuemeQuem_FazGrafValor += QeQ_Valor2(i) : yQuemeQuem_FazGrafRentab += QeQ_Rentab2(i) : yQuemeQuem_FazGrafQuant += QeQ_Quantidade2(i)
            yQuemeQuem_FazGrafQuantLT += QeQ_QuantLT2(i) : yQuemeQuem_FazGrafQuantKG += QeQ_QuantKG2(i) : yQuemeQuem_FazGrafQuantMT += QeQ_QuantMT2(i)
        Next
        Barra1.Value = 30
        ' With no rows, the grid shows a single message row and Gerar stays disabled until
        ' IniciaTela.
        If n = 0 Then
            LimpaLista()
            ListaValores.Add(New ItemLista() With {.Check = False, .Valor = "Não existem informações a serem analisadas no período"})
            List1.DataSource = ListaValores.ToList()
            Barra1.Visible = False
            botaoGerar.Ativo = False
            Return
        End If

        ' First throws if Tipos has no entry for the ranked dimension.
        Dim plural As String = Tipos.First(Function(t) t.TipoColuna = coluna).DescricaoPlural
        xDescricaoGrafico2a = "Ranking de " & plural
        ' Help.TextoDeFiltros describes the chosen values; with none, the text is 'Todas as
        ' vendas'.
        xDescricaoGrafico2b = If(Filtros.Count > 0, Help.TextoDeFiltros(Filtros, Tipos), "Todas as vendas")
        xDescricaoGrafico22a = xDescricaoGrafico2a & " - " & xDescricaoGrafico2b
        yQuemeQuem_ListHelpCampo = xDescricaoGrafico2b
        ' The result opens on the chart view.
        RankingAbaVisivel = "1"
        yQuemeQuem_PrimeiroGrafico = "1"

        With frmRankingResultado
            .Filtros = Filtros
            .cmbTipo.Items.Clear()
            ' A measure is offered only when its grand total is nonzero, so the shares in the
            ' result never divide by zero. Valores and Rentabilidade also need permission. The
            ' fixed order makes index 0 the first available measure.
            If yQuemeQuem_FazGrafValor <> 0 And PermiteVisualizarValor Then .cmbTipo.Items.Add("Valores")
            If yQuemeQuem_FazGrafRentab <> 0 And PermiteVisualizarRentabilidade Then .cmbTipo.Items.Add("Rentabilidade")
            If yQuemeQuem_FazGrafQuant <> 0 Then .cmbTipo.Items.Add("Quantidades")
            If yQuemeQuem_FazGrafQuantLT <> 0 Then .cmbTipo.Items.Add("Litros")
            If yQuemeQuem_FazGrafQuantKG <> 0 Then .cmbTipo.Items.Add("Quilos")
            If yQuemeQuem_FazGrafQuantMT <> 0 Then .cmbTipo.Items.Add("Metros")
            ' When no measure can be offered, the result form is not opened; its cmbTipo was
            ' already cleared above.
            If .cmbTipo.Items.Count = 0 Then
                Barra1.Visible = False
                MsgBox("Não existem informações a serem analisadas no período.", MsgBoxStyle.Information, "Ranking")
                Return
            End If
            .cmbTipo.SelectedIndex = 0
            .comboDetalhe1.Items.Clear()
            ' comboDetalhe1 lists the elements in ranking order.
            For i As Integer = 1 To n
                .comboDetalhe1.Items.Add(QeQ_Descricao2(i))
            Next
            .comboDetalhe2.Items.Clear()
            ' comboDetalhe2 offers the other dimensions that are active and filterable, up to
            ' Coringa in enum order, leaving out the ranked one.
            For Each t In Tipos.Where(Function(x) x.Ativo AndAlso x.PermiteFiltro AndAlso x.TipoColuna <> coluna AndAlso x.TipoColuna <= eTipoColuna.Coringa)
                .comboDetalhe2.Items.Add(t.DescricaoPlural)
            Next
            .imgGrafico.Enabled = False
            .imgLista.Enabled = True
            .botaoDetalhes.Enabled = True
            ' The form is opened before drawing, so .Width and .Height are its displayed size.
            frmIndex.AbreFormulario(frmRankingResultado)
            .FazGrafico_QuemeQuem1(.Width - 50, .Height - 100)
        End With
        Barra1.Visible = False
    End Sub

    ''' <summary>
    ''' Returns 0 for a zero quantity instead of dividing.
    ''' </summary>
    Private Shared Function Media(total As Double, quantidade As Double) As Double
        Return If(quantidade = 0, 0, total / quantidade)
    End Function

End Class

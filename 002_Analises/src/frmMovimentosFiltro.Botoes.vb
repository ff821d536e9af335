' Drives the buttons of the movement filter screen, which sit in two rows. A first-row click
' stores its column type in MovimentosUltimoFiltro and fills List1 through preencheListaAsync. A
' second-row click stores the grouping type in MovimentosTipo, locks buttons through
' Desabilita_Botoes and refreshes the help page. btnTudo copies the last filter type into
' MovimentosTipo and runs Consiste_Parametros; when that lets it proceed, it arms botaoGerar and
' freezes the first row and the period controls. IniciaTela resets this shared state, the buttons
' and the focus month before each use, and Help_Movimentos picks the help step shown in
' NetControl1 from the same state.
Imports Cyreren.Analises.Model
Imports Cyreren.Analises.Model.Pesquisas.Movimentos
Imports Cyreren.Core
Imports Cyreren.Core.Model

Partial Class frmMovimentosFiltro
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach to these controls. cmbFocoMes feeds
    ''' yMovimentos_FocoMes, and the period controls are locked by btnTudo and unlocked by
    ''' IniciaTela.
    ''' </summary>
    Public WithEvents btnSubgrupo2 As System.Windows.Forms.Button
    Public WithEvents btnSubgrupo As System.Windows.Forms.Button
    Private WithEvents cmbFocoMes As System.Windows.Forms.ComboBox
    Private WithEvents dtPeriodoInicial As System.Windows.Forms.DateTimePicker
    Private WithEvents dtPeriodoFinal As System.Windows.Forms.DateTimePicker
    Private WithEvents cmbFocoAno1 As System.Windows.Forms.ComboBox

    ''' <summary>
    ''' Backing list for List1's DataSource. LimpaLista replaces it rather than clearing it.
    ''' </summary>
    Private Property ListaValores As List(Of ItemLista)

    ''' <summary>
    ''' Primary filters passed to Help_Movimentos. IniciaTela replaces it with an empty list each
    ''' time.
    ''' </summary>
    Public Property Filtros As List(Of Filtro)
    Public Property Filtros2 As List(Of Filtro)

    ''' <summary>
    ''' Clears the visible list by binding a new empty list to List1, so the earlier items leave the
    ''' control together with the old list object.
    ''' </summary>
    Public Sub LimpaLista()
        ListaValores = New List(Of ItemLista)
        List1.DataSource = ListaValores
    End Sub
    ''' <summary>
    ''' Gives every visible button of FlowLayoutPanel2 the same width. The count is rounded up to
    ''' even, and each button gets the panel width divided by half that count, minus one pixel. For
    ''' a 600-pixel panel with 5 visible buttons, qtd becomes 6 and the width is 600 / 6 * 2 - 1 =
    ''' 199. With no visible button nothing is resized, which also avoids dividing by zero.
    ''' </summary>
    Private Sub FlowLayoutPanel2_Resize(sender As Object, e As EventArgs) Handles FlowLayoutPanel2.Resize
        Dim qtd As Integer = FlowLayoutPanel2.Controls.OfType(Of Button).Where(Function(botao) botao.Visible).Count()
        If qtd Mod 2 = 1 Then qtd += 1
        If qtd > 0 Then
            ' The division is done in Double, and Convert.ToInt32 rounds to the nearest integer,
            ' with ties going to the even value.
            Dim tam As Integer = Convert.ToInt32(FlowLayoutPanel2.Width / qtd * 2 - 1)
            For Each botao In FlowLayoutPanel2.Controls.OfType(Of Button).Where(Function(b) b.Visible)
                botao.Width = tam
            Next
        End If
    End Sub
    ''' <summary>
    ''' Chooses the help step from shared state, not from its parameters. No filter button pressed
    ''' yet gives TelaInicial. With no chosen type, an empty Filtros gives DataBloqueadas and a
    ''' non-empty one gives FiltrosPrimariosSelecionados. A chosen type gives TipoSelecionado.
    ''' filtros1, tipo and the dates are only passed on to RetornaHtmlHelp.
    ''' </summary>
    Private Sub Help_Movimentos(filtros1 As List(Of Filtro), tipo As eTipoColuna?, dataInicial As Date, dataFinal As Date)

        Dim passo As PassoAjudaMovimentos
        If MovimentosUltimoFiltro = 0 Then
            passo = PassoAjudaMovimentos.TelaInicial
        ElseIf Filtros.Count = 0 And MovimentosTipo = 0 Then
            passo = PassoAjudaMovimentos.DataBloqueadas
        ElseIf MovimentosTipo = 0 Then
            passo = PassoAjudaMovimentos.FiltrosPrimariosSelecionados
        Else
            passo = PassoAjudaMovimentos.TipoSelecionado
        End If

        NetControl1.Navigate(RetornaHtmlHelp(passo, dataInicial, dataFinal, filtros1, tipo, ModuloGlobal.Tipos))

    End Sub
    ''' <summary>
    ''' Resets the screen for a new query: an empty filter list and list box, zeroed shared state,
    ''' the initial help page, default button and period states, and the given focus month and year.
    ''' </summary>
    Public Sub IniciaTela(mesFoco As Integer, anoFoco As Integer)

        Filtros = New List(Of Filtro)()

        LimpaLista()

        ' Zeroing MovimentosUltimoFiltro before the help call makes Help_Movimentos take its first
        ' branch and show TelaInicial.
        MovimentosUltimoFiltro = 0
        MovimentosTipo = 0
        yConquista_xUltimo = ""
        Help_Movimentos(Filtros, Nothing, dtPeriodoInicial.Value, dtPeriodoFinal.Value)

        imgSetaEsquerda1.Visible = True
        imgSetaAbaixo1.Visible = False
        imgSetaAcima1.Visible = False
        imgSetaAcima2.Visible = False

        ' The first row is enabled, the second row disabled and btnTudo hidden and blank, so a new
        ' query starts from a filter choice.
        btnCoringa.Enabled = True
        btnUnidade.Enabled = True
        btnEstado.Enabled = True
        btnCidade.Enabled = True
        btnRegiao.Enabled = True
        btnGerente.Enabled = True
        btnRepresentante.Enabled = True
        btnCanal.Enabled = True
        btnSegmento.Enabled = True
        btnMarca.Enabled = True
        btnLinha.Enabled = True
        btnGrupo.Enabled = True
        btnSubgrupo.Enabled = True
        btnProduto.Enabled = True
        btnCliente.Enabled = True
        btnTudo.Enabled = False
        btnTudo.Text = ""
        btnTudo.Visible = False

        btnCoringa2.Enabled = False
        btnUnidade2.Enabled = False
        btnEstado2.Enabled = False
        btnCidade2.Enabled = False
        btnRegiao2.Enabled = False
        btnGerente2.Enabled = False
        btnRepresentante2.Enabled = False
        btnCanal2.Enabled = False
        btnSegmento2.Enabled = False
        btnMarca2.Enabled = False
        btnLinha2.Enabled = False
        btnGrupo2.Enabled = False
        btnSubgrupo2.Enabled = False
        btnProduto2.Enabled = False
        btnCliente2.Enabled = False
        Barra1.Visible = False

        dtPeriodoInicial.Enabled = True
        dtPeriodoFinal.Enabled = True
        cmbFocoMes.Enabled = True
        cmbFocoAno1.Enabled = True

        txtPesquisa.Text = ""
        txtPesquisa.Enabled = False

        ' Generation stays off until btnTudo gets past Consiste_Parametros.
        botaoGerar.Ativo = False

        ' mesFoco is 1-based and SelectedIndex is 0-based, so month 3 selects index 2. A change
        ' raises cmbFocoMes_SelectedIndexChanged, which stores the month back in
        ' yMovimentos_FocoMes. A mesFoco of 0 gives -1 and clears the selection; a value beyond
        ' the item range throws ArgumentOutOfRangeException.
        cmbFocoMes.SelectedIndex = mesFoco - 1
        cmbFocoAno1.Text = anoFoco.ToString

    End Sub
    ''' <summary>
    ''' Each first-row handler stores its column type in MovimentosUltimoFiltro before filling the
    ''' list. btnTudo later copies this value into MovimentosTipo, and Help_Movimentos compares it
    ''' with 0.
    ''' </summary>
    Private Sub btnCanais_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCanal.Click
        MovimentosUltimoFiltro = eTipoColuna.Canal
        preencheListaAsync(eTipoColuna.Canal)
    End Sub
    ''' <summary>
    ''' Each second-row handler sets MovimentosTipo before calling Help_Movimentos, so the help step
    ''' and the type passed along both match the new choice.
    ''' </summary>
    Private Sub btnCanais2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCanal2.Click
        MovimentosTipo = eTipoColuna.Canal
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    Private Sub btnCidade_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCidade.Click
        MovimentosUltimoFiltro = eTipoColuna.Cidade
        preencheListaAsync(eTipoColuna.Cidade)
    End Sub
    Private Sub btnCidade2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCidade2.Click
        MovimentosTipo = eTipoColuna.Cidade
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    Private Sub btnCliente_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCliente.Click
        MovimentosUltimoFiltro = eTipoColuna.Cliente
        preencheListaAsync(eTipoColuna.Cliente)
    End Sub
    Private Sub btnCliente2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCliente2.Click
        ' Yes groups customer branches (ClienteFilial). No keeps one row per customer.
        Dim resp As DialogResult = MessageBox.Show("Deseja agrupar as filiais dos clientes?", "Agrupar filiais", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If resp = DialogResult.Yes Then
            MovimentosTipo = eTipoColuna.ClienteFilial
        Else
            MovimentosTipo = eTipoColuna.Cliente
        End If
        Desabilita_Botoes()

    End Sub
    Private Sub btnCoringa_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCoringa.Click
        MovimentosUltimoFiltro = eTipoColuna.Coringa
        preencheListaAsync(eTipoColuna.Coringa)
    End Sub
    Private Sub btnCoringa2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCoringa2.Click
        MovimentosTipo = eTipoColuna.Coringa
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    Private Sub btnGrupo_Click(eventSender As Object, eventArgs As EventArgs) Handles btnGrupo.Click
        MovimentosUltimoFiltro = eTipoColuna.Grupo
        preencheListaAsync(eTipoColuna.Grupo)
    End Sub
    Private Sub btnGrupo2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnGrupo2.Click
        MovimentosTipo = eTipoColuna.Grupo
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    Private Sub btnSubgrupo_Click(eventSender As Object, eventArgs As EventArgs) Handles btnSubgrupo.Click
        MovimentosUltimoFiltro = eTipoColuna.Subgrupo
        preencheListaAsync(eTipoColuna.Subgrupo)
    End Sub
    Private Sub btnSubgrupo2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnSubgrupo2.Click
        MovimentosTipo = eTipoColuna.Subgrupo
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    Private Sub btnEstado_Click(eventSender As Object, eventArgs As EventArgs) Handles btnEstado.Click
        MovimentosUltimoFiltro = eTipoColuna.Estado
        preencheListaAsync(eTipoColuna.Estado)
    End Sub
    Private Sub btnEstado2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnEstado2.Click
        MovimentosTipo = eTipoColuna.Estado
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    Private Sub btnGerente_Click(eventSender As Object, eventArgs As EventArgs) Handles btnGerente.Click
        MovimentosUltimoFiltro = eTipoColuna.Gerente
        preencheListaAsync(eTipoColuna.Gerente)
    End Sub
    Private Sub btnGerente2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnGerente2.Click
        MovimentosTipo = eTipoColuna.Gerente
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    Private Sub btnLinha_Click(eventSender As Object, eventArgs As EventArgs) Handles btnLinha.Click
        MovimentosUltimoFiltro = eTipoColuna.Linha
        preencheListaAsync(eTipoColuna.Linha)
    End Sub
    Private Sub btnLinha2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnLinha2.Click
        MovimentosTipo = eTipoColuna.Linha
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    Private Sub btnMarca_Click(eventSender As Object, eventArgs As EventArgs) Handles btnMarca.Click
        MovimentosUltimoFiltro = eTipoColuna.Marca
        preencheListaAsync(eTipoColuna.Marca)
    End Sub
    Private Sub btnMarca2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnMarca2.Click
        MovimentosTipo = eTipoColuna.Marca
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    ''' <summary>
    ''' Confirms the last filter type as the movement type, validates the parameters, and on success
    ''' arms generation and freezes the filter and period choices.
    ''' </summary>
    Private Sub btnTudo_Click(eventSender As Object, eventArgs As EventArgs) Handles btnTudo.Click

        LimpaLista()

        ' Only for Cliente does the user choose branch grouping. Yes switches the stored filter
        ' type to ClienteFilial, which is then copied into MovimentosTipo.
        If MovimentosUltimoFiltro = eTipoColuna.Cliente Then
            Dim res As DialogResult = MessageBox.Show("Deseja visualizar os clientes agrupando-os por filiais?", "Agrupar clientes", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If res = DialogResult.Yes Then MovimentosUltimoFiltro = eTipoColuna.ClienteFilial
        End If

        MovimentosTipo = MovimentosUltimoFiltro
        ' Both flags are reset so that a value left by an earlier run cannot block this one. Only
        ' yConquista_Prossegue is read after Consiste_Parametros.
        yConquista_Prossegue5 = 0
        yConquista_Prossegue = 0

        List1.Enabled = True
        Consiste_Parametros()

        ' The rest runs only when Consiste_Parametros left yConquista_Prossegue at 0. Otherwise
        ' the buttons and period keep their state, and List1 stays enabled and empty.
        If yConquista_Prossegue = 0 Then

            botaoGerar.Ativo = True
            Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            LimpaLista()

            ' Locks the first row, btnTudo itself and the period and focus controls, so the
            ' confirmed filter and dates cannot change before generation. IniciaTela re-enables
            ' them.
            btnTudo.Enabled = False
            btnUnidade.Enabled = False
            btnEstado.Enabled = False
            btnCidade.Enabled = False
            btnRegiao.Enabled = False
            btnGerente.Enabled = False
            btnRepresentante.Enabled = False
            btnCanal.Enabled = False
            btnSegmento.Enabled = False
            btnMarca.Enabled = False
            btnLinha.Enabled = False
            btnGrupo.Enabled = False
            btnSubgrupo.Enabled = False
            btnProduto.Enabled = False
            btnCliente.Enabled = False
            btnCoringa.Enabled = False

            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            cmbFocoMes.Enabled = False
            cmbFocoAno1.Enabled = False
            imgSetaAcima1.Visible = False
            imgSetaAbaixo1.Visible = False
            imgSetaEsquerda1.Visible = False

        End If

    End Sub
    Private Sub btnProduto_Click(eventSender As Object, eventArgs As EventArgs) Handles btnProduto.Click
        MovimentosUltimoFiltro = eTipoColuna.Produto
        preencheListaAsync(eTipoColuna.Produto)
    End Sub
    Private Sub btnProduto2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnProduto2.Click

        MovimentosTipo = eTipoColuna.Produto

        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    Private Sub btnRegiao_Click(eventSender As Object, eventArgs As EventArgs) Handles btnRegiao.Click
        MovimentosUltimoFiltro = eTipoColuna.Regiao
        preencheListaAsync(eTipoColuna.Regiao)
    End Sub
    Private Sub btnRegiao2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnRegiao2.Click
        MovimentosTipo = eTipoColuna.Regiao
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    Private Sub btnRepres_Click(eventSender As Object, eventArgs As EventArgs) Handles btnRepresentante.Click
        MovimentosUltimoFiltro = eTipoColuna.Representante
        preencheListaAsync(eTipoColuna.Representante)
    End Sub
    Private Sub btnRepres2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnRepresentante2.Click
        MovimentosTipo = eTipoColuna.Representante
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    Private Sub btnSegmento_Click(eventSender As Object, eventArgs As EventArgs) Handles btnSegmento.Click
        MovimentosUltimoFiltro = eTipoColuna.Segmento
        preencheListaAsync(eTipoColuna.Segmento)
    End Sub
    Private Sub btnSegmento2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnSegmento2.Click
        MovimentosTipo = eTipoColuna.Segmento
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    Private Sub btnUnidade_Click(eventSender As Object, eventArgs As EventArgs) Handles btnUnidade.Click
        MovimentosUltimoFiltro = eTipoColuna.Filial
        preencheListaAsync(eTipoColuna.Filial)
    End Sub
    Private Sub btnUnidade2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnUnidade2.Click
        MovimentosTipo = eTipoColuna.Filial
        Desabilita_Botoes()
        Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub
    ''' <summary>
    ''' Converts the zero-based index to a month number: index 0 stores 1, and a cleared selection
    ''' (-1) stores 0. It also shows the left arrow again.
    ''' </summary>
    Private Sub cmbFocoMes_SelectedIndexChanged(eventSender As Object, eventArgs As EventArgs) Handles cmbFocoMes.SelectedIndexChanged
        imgSetaEsquerda1.Visible = True
        yMovimentos_FocoMes = cmbFocoMes.SelectedIndex + 1
    End Sub

    ''' <summary>
    ''' The filter screen's controls follow the window through their anchors and panels.
    ''' </summary>
    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
    End Sub

    ''' <summary>
    ''' Reopens the screen with the focus month and year kept in yMovimentos_FocoMes and
    ''' yMovimentos_FocoAno, so the last month chosen in cmbFocoMes comes back.
    ''' </summary>
    Public Sub IniciaTela() Implements iFormFilho.IniciaTela
        IniciaTela(yMovimentos_FocoMes, yMovimentos_FocoAno)
    End Sub

End Class

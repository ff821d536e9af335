' Runs a two-step filter screen for the Fotografe analysis. First-row buttons store a column in
' FotografeUltimoFiltro and fill List1 through preencheListaAsync. Second-row buttons, whose names
' end in 2, check the parameters and lock the period pickers. They then set FotografeTipo,
' activate botaoGerar and call Desabilita_Botoes. Help_Fotografe rebuilds the help HTML from
' FotografeUltimoFiltro, FotografeTipo and Filtros, so each caller updates those fields before
' calling it. IniciaTela returns the screen to its start state: no filters, no column, no type,
' the first row on and the second row off.
Imports Cyreren.Analises
Imports Cyreren.Analises.Model
Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Core.Model

Partial Friend Class frmFotografeFiltro
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    ''' <summary>
    ''' Second-row and first-row Subgrupo buttons; IniciaTela switches each one together with the
    ''' rest of its row.
    ''' </summary>
    Public WithEvents btnSubgrupo2 As Button
    Public WithEvents btnSubgrupo As Button
    Public WithEvents setaPeriodoB As Label
    ''' <summary>
    ''' Period A and period B pickers. Only the period A values reach Help_Fotografe. IniciaTela
    ''' enables all four, and a second-row handler disables all four together when
    ''' yDetecta_Prossegue is still zero after Consiste_Parametros.
    ''' </summary>
    Private WithEvents dtPeriodoAInicial As DateTimePicker
    Private WithEvents dtPeriodoAFinal As DateTimePicker
    Private WithEvents dtPeriodoBInicial As DateTimePicker
    Private WithEvents dtPeriodoBFinal As DateTimePicker

    ''' <summary>
    ''' Data source of List1. LimpaLista assigns a new empty list and rebinds it, which empties the
    ''' control without altering the previous list object.
    ''' </summary>
    Private Property ListaValores As List(Of ItemLista)


    ''' <summary>
    ''' Filters for the analysis, handed to Help_Fotografe. IniciaTela replaces it with an empty
    ''' list. If a column has been picked and no type is set, an empty list leads to the
    ''' DataBloqueadas help step.
    ''' </summary>
    Public Property Filtros As List(Of Filtro)

    Public Sub LimpaLista()
        ListaValores = New List(Of ItemLista)
        List1.DataSource = ListaValores
    End Sub
    ''' <summary>
    ''' Help_Fotografe runs here right after FotografeUltimoFiltro is cleared, so on reset it always
    ''' shows the TelaInicial step.
    ''' </summary>
    Public Sub IniciaTela() Implements iFormFilho.IniciaTela

        Filtros = New List(Of Filtro)
        FotografeTipo = Nothing
        FotografeUltimoFiltro = Nothing
        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)
        LimpaLista()
        txtPesquisa.Text = ""

        ' Among the arrow images, only imgSetaEsquerda1 is visible in the start state.
        imgSetaDireita2.Visible = False
        imgSetaAbaixo1.Visible = False
        imgSetaEsquerda1.Visible = True
        setaTodos.Visible = False
        imgSetaAcima2.Visible = False


        ' Start state for the two rows: every first-row column button is on, while btnTodos is
        ' off, blank and hidden.
        btnUnidade.Enabled = True
        btnCoringa.Enabled = True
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
        btnTodos.Enabled = False
        btnTodos.Text = ""
        btnTodos.Visible = False

        ' Every second-row type button starts disabled.
        btnUnidade2.Enabled = False
        btnCoringa2.Enabled = False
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


        dtPeriodoAInicial.Enabled = True
        dtPeriodoAFinal.Enabled = True


        dtPeriodoBInicial.Enabled = True
        dtPeriodoBFinal.Enabled = True

        ' botaoGerar stays inactive until a second-row handler picks a type.
        botaoGerar.Ativo = False

        ' Hides netControl1 on frmFotografeResultado as part of the reset.
        frmFotografeResultado.netControl1.Visible = False

        FotografeUltimoFiltro = Nothing
        FotografeTipo = Nothing

        imgSetaDireita2.Visible = False
        imgSetaAbaixo1.Visible = False
        imgSetaEsquerda1.Visible = True

        setaTodos.Visible = False

        imgSetaAcima2.Visible = False


        btnUnidade.Enabled = True
        btnCoringa.Enabled = True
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
        btnTodos.Enabled = False
        btnTodos.Text = ""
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

        dtPeriodoAInicial.Enabled = True
        dtPeriodoAFinal.Enabled = True


        dtPeriodoBInicial.Enabled = True
        dtPeriodoBFinal.Enabled = True

        botaoGerar.Ativo = False
    End Sub
    ''' <summary>
    ''' First-row pattern: the column is recorded before the list is filled. Once
    ''' FotografeUltimoFiltro has a value, Help_Fotografe no longer picks TelaInicial.
    ''' </summary>
    Private Sub btnCanais_Click(sender As Object, e As EventArgs) Handles btnCanal.Click
        FotografeUltimoFiltro = eTipoColuna.Canal
        preencheListaAsync(eTipoColuna.Canal)
    End Sub

    ''' <summary>
    ''' Second-row pattern, repeated by each handler whose name ends in 2: run the parameter check,
    ''' then reset the list, activate Gerar, set the type, refresh the help and call
    ''' Desabilita_Botoes.
    ''' </summary>
    Private Sub btnCanais2_Click(sender As Object, e As EventArgs) Handles btnCanal2.Click


        ' The flag is zeroed before Consiste_Parametros. Locking the pickers and calling MontaData
        ' follow only if it is still zero afterwards.
        yDetecta_Prossegue = 0

        Consiste_Parametros()

        If yDetecta_Prossegue = 0 Then

            dtPeriodoAInicial.Enabled = False
            dtPeriodoAFinal.Enabled = False


            dtPeriodoBInicial.Enabled = False
            dtPeriodoBFinal.Enabled = False


            ' MontaData is reached only on this branch, after the four pickers are disabled.
            MontaData()

        End If



        ' The steps from here on run whether or not the parameter check passed.
        LimpaLista()
        botaoGerar.Ativo = True

        FotografeTipo = eTipoColuna.Canal


        ' FotografeTipo is set just above, so this call yields TipoSelecionado when a first-row
        ' column was picked earlier. If no column was picked, FotografeUltimoFiltro is empty and
        ' the result is still TelaInicial.
        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)

        ' Runs last, after the type and the help are in place.
        Desabilita_Botoes()

    End Sub

    ''' <summary>
    ''' Same pattern as the Canal pair, using eTipoColuna.Cidade.
    ''' </summary>
    Private Sub btnCidade_Click(sender As Object, e As EventArgs) Handles btnCidade.Click
        FotografeUltimoFiltro = eTipoColuna.Cidade
        preencheListaAsync(eTipoColuna.Cidade)
    End Sub

    Private Sub btnCidade2_Click(sender As Object, e As EventArgs) Handles btnCidade2.Click


        yDetecta_Prossegue = 0

        Consiste_Parametros()

        If yDetecta_Prossegue = 0 Then

            dtPeriodoAInicial.Enabled = False
            dtPeriodoAFinal.Enabled = False


            dtPeriodoBInicial.Enabled = False
            dtPeriodoBFinal.Enabled = False


            MontaData()

        End If

        LimpaLista()
        botaoGerar.Ativo = True

        FotografeTipo = eTipoColuna.Cidade

        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)

        Desabilita_Botoes()

    End Sub

    ''' <summary>
    ''' Same first-row pattern, using eTipoColuna.Cliente.
    ''' </summary>
    Private Sub btnCliente_Click(sender As Object, e As EventArgs) Handles btnCliente.Click
        FotografeUltimoFiltro = eTipoColuna.Cliente
        preencheListaAsync(eTipoColuna.Cliente)
    End Sub

    ''' <summary>
    ''' Same check-and-lock steps as the other second-row handlers. Unlike them, it asks a Yes/No
    ''' question to choose the type.
    ''' </summary>
    Private Sub btnCliente2_Click(sender As Object, e As EventArgs) Handles btnCliente2.Click


        yDetecta_Prossegue = 0

        Consiste_Parametros()

        If yDetecta_Prossegue = 0 Then

            dtPeriodoAInicial.Enabled = False
            dtPeriodoAFinal.Enabled = False


            dtPeriodoBInicial.Enabled = False
            dtPeriodoBFinal.Enabled = False


            MontaData()

        End If

        LimpaLista()

        ' Only this handler also hides these three arrow images and makes List1 visible.
        imgSetaAbaixo1.Visible = False
        imgSetaEsquerda1.Visible = False
        imgSetaAcima2.Visible = False
        ' Yes sets ClienteFilial, so clients are grouped with their branches. No keeps the plain
        ' Cliente type. The answer is stored before Help_Fotografe runs, so the help shows the
        ' chosen type.
        If MessageBox.Show("Deseja analisar os clientes agrupando suas filiais?", "Agrupar clientes", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
            FotografeTipo = eTipoColuna.ClienteFilial
        Else
            FotografeTipo = eTipoColuna.Cliente
        End If
        List1.Visible = True
        botaoGerar.Ativo = True

        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)

        Desabilita_Botoes()

    End Sub

    ''' <summary>
    ''' Builds the help page for the current stage. The stage comes from the form's fields, and the
    ''' page from the passed filters and dates.
    ''' </summary>
    Private Sub Help_Fotografe(filtros1 As List(Of Filtro), dataInicial As Date, dataFinal As Date)
        Dim ePasso As Fotografe.PassoAjudaFotografe
        ' The checks run in order and the first match wins. Example: a column is picked, Filtros
        ' is empty and no type is set, giving DataBloqueadas. Add one filter and the result is
        ' FiltrosPrimariosSelecionados. Set a type and it becomes TipoSelecionado.
        If Not FotografeUltimoFiltro.HasValue Then
            ePasso = Fotografe.PassoAjudaFotografe.TelaInicial
        ElseIf Filtros.Count = 0 And Not FotografeTipo.HasValue Then
            ePasso = Fotografe.PassoAjudaFotografe.DataBloqueadas
        ElseIf Not FotografeTipo.HasValue Then
            ePasso = Fotografe.PassoAjudaFotografe.FiltrosPrimariosSelecionados
        Else
            ePasso = Fotografe.PassoAjudaFotografe.TipoSelecionado
        End If

        ' The current FotografeTipo and Tipos are also passed, so the page reflects the chosen
        ' type.
        Dim HtmlHelp = Fotografe.RetornaHtmlHelp(ePasso, dataInicial, dataFinal, filtros1, FotografeTipo, Tipos)

        NetControl1.Navigate(HtmlHelp)
    End Sub

    ''' <summary>
    ''' Same first-row pattern, using eTipoColuna.Coringa.
    ''' </summary>
    Private Sub btnCoringa_Click(sender As Object, e As EventArgs) Handles btnCoringa.Click
        FotografeUltimoFiltro = eTipoColuna.Coringa
        preencheListaAsync(eTipoColuna.Coringa)
    End Sub

    ''' <summary>
    ''' Same second-row pattern, setting eTipoColuna.Coringa after the list is cleared and Gerar is
    ''' activated.
    ''' </summary>
    Private Sub btnCoringa2_Click(sender As Object, e As EventArgs) Handles btnCoringa2.Click

        yDetecta_Prossegue = 0

        Consiste_Parametros()

        If yDetecta_Prossegue = 0 Then

            dtPeriodoAInicial.Enabled = False
            dtPeriodoAFinal.Enabled = False


            dtPeriodoBInicial.Enabled = False
            dtPeriodoBFinal.Enabled = False


            MontaData()

        End If

        LimpaLista()

        botaoGerar.Ativo = True

        FotografeTipo = eTipoColuna.Coringa

        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)

        Desabilita_Botoes()

    End Sub

    ''' <summary>
    ''' The Grupo button lists Grupo values, despite the handler's name.
    ''' </summary>
    Private Sub btnGrupo_Click(sender As Object, e As EventArgs) Handles btnGrupo.Click
        FotografeUltimoFiltro = eTipoColuna.Grupo
        preencheListaAsync(eTipoColuna.Grupo)
    End Sub

    ''' <summary>
    ''' Same second-row pattern, using eTipoColuna.Grupo.
    ''' </summary>
    Private Sub btnGrupo2_Click(sender As Object, e As EventArgs) Handles btnGrupo2.Click

        yDetecta_Prossegue = 0

        Consiste_Parametros()

        If yDetecta_Prossegue = 0 Then

            dtPeriodoAInicial.Enabled = False
            dtPeriodoAFinal.Enabled = False


            dtPeriodoBInicial.Enabled = False
            dtPeriodoBFinal.Enabled = False


            MontaData()

        End If

        LimpaLista()
        botaoGerar.Ativo = True

        FotografeTipo = eTipoColuna.Grupo

        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)

        Desabilita_Botoes()
    End Sub

    ''' <summary>
    ''' Same first-row pattern, using eTipoColuna.Estado.
    ''' </summary>
    Private Sub btnEstado_Click(sender As Object, e As EventArgs) Handles btnEstado.Click
        FotografeUltimoFiltro = eTipoColuna.Estado
        preencheListaAsync(eTipoColuna.Estado)
    End Sub

    ''' <summary>
    ''' Same second-row pattern, using eTipoColuna.Estado.
    ''' </summary>
    Private Sub btnEstado2_Click(sender As Object, e As EventArgs) Handles btnEstado2.Click

        yDetecta_Prossegue = 0

        Consiste_Parametros()

        If yDetecta_Prossegue = 0 Then

            dtPeriodoAInicial.Enabled = False
            dtPeriodoAFinal.Enabled = False


            dtPeriodoBInicial.Enabled = False
            dtPeriodoBFinal.Enabled = False


            MontaData()

        End If
        LimpaLista()
        botaoGerar.Ativo = True
        FotografeTipo = eTipoColuna.Estado

        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)

        Desabilita_Botoes()

    End Sub

    ''' <summary>
    ''' Same first-row pattern, using eTipoColuna.Gerente.
    ''' </summary>
    Private Sub btnGerente_Click(sender As Object, e As EventArgs) Handles btnGerente.Click
        FotografeUltimoFiltro = eTipoColuna.Gerente
        preencheListaAsync(eTipoColuna.Gerente)
    End Sub

    ''' <summary>
    ''' Same second-row pattern, using eTipoColuna.Gerente.
    ''' </summary>
    Private Sub btnGerente2_Click(sender As Object, e As EventArgs) Handles btnGerente2.Click


        yDetecta_Prossegue = 0

        Consiste_Parametros()

        If yDetecta_Prossegue = 0 Then

            dtPeriodoAInicial.Enabled = False
            dtPeriodoAFinal.Enabled = False


            dtPeriodoBInicial.Enabled = False
            dtPeriodoBFinal.Enabled = False


            MontaData()

        End If

        LimpaLista()
        botaoGerar.Ativo = True

        FotografeTipo = eTipoColuna.Gerente

        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)

        Desabilita_Botoes()
    End Sub

    ''' <summary>
    ''' The Linha button filters on Linha.
    ''' </summary>
    Private Sub btnLinha_Click(sender As Object, e As EventArgs) Handles btnLinha.Click
        FotografeUltimoFiltro = eTipoColuna.Linha
        preencheListaAsync(eTipoColuna.Linha)
    End Sub

    ''' <summary>
    ''' Same second-row pattern, using eTipoColuna.Linha.
    ''' </summary>
    Private Sub btnLinha2_Click(sender As Object, e As EventArgs) Handles btnLinha2.Click


        yDetecta_Prossegue = 0

        Consiste_Parametros()

        If yDetecta_Prossegue = 0 Then

            dtPeriodoAInicial.Enabled = False
            dtPeriodoAFinal.Enabled = False


            dtPeriodoBInicial.Enabled = False
            dtPeriodoBFinal.Enabled = False


            MontaData()

        End If

        LimpaLista()

        botaoGerar.Ativo = True

        FotografeTipo = eTipoColuna.Linha

        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)

        Desabilita_Botoes()
    End Sub

    ''' <summary>
    ''' The Marca button filters on eTipoColuna.Marca. The values listed are of that column.
    ''' </summary>
    Private Sub btnMarca_Click(sender As Object, e As EventArgs) Handles btnMarca.Click
        FotografeUltimoFiltro = eTipoColuna.Marca
        preencheListaAsync(eTipoColuna.Marca)
    End Sub

    ''' <summary>
    ''' Same second-row pattern, using eTipoColuna.Marca.
    ''' </summary>
    Private Sub btnMarca2_Click(sender As Object, e As EventArgs) Handles btnMarca2.Click
        yDetecta_Prossegue = 0

        Consiste_Parametros()

        If yDetecta_Prossegue = 0 Then

            dtPeriodoAInicial.Enabled = False
            dtPeriodoAFinal.Enabled = False


            dtPeriodoBInicial.Enabled = False
            dtPeriodoBFinal.Enabled = False


            MontaData()

        End If
        LimpaLista()
        botaoGerar.Ativo = True
        FotografeTipo = eTipoColuna.Marca


        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)

        ' As in every second-row handler, Desabilita_Botoes follows the help refresh.
        Desabilita_Botoes()
    End Sub


    ''' <summary>
    ''' The filter screen's controls follow the window through their anchors and panels.
    ''' </summary>
    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
    End Sub

End Class

' Lets the user build a trend filter one dimension at a time: each dimension button records which
' dimension is active in TendenciasUltimoFiltro and reloads List1 with that dimension's values,
' and clicking a row adds or removes that value in Filtros. The load handler lays out the arrow
' images and the value column before any list is filled. The list reload clears the grid, checks
' the parameters, then queries Pesquisa for the chosen period and current filters. String
' comparisons in this file are case-insensitive.
Option Compare Text

Imports System.Drawing.Drawing2D
Imports Cyreren.Analises.Model
Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Analises.Services
Imports Cyreren.Core.Model

Partial Friend Class frmTendenciasFiltro
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    ''' <summary>
    ''' Each dimension button records the active dimension before loading, so List1_CellClick knows
    ''' which dimension a clicked row belongs to.
    ''' </summary>
    Private Async Sub btnRegiao_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnRegiao.Click

        TendenciasUltimoFiltro = eTipoColuna.Regiao

        Await preencheListaAsync(eTipoColuna.Regiao)

    End Sub


    Private Async Sub btnRepres_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnRepresentante.Click

        TendenciasUltimoFiltro = eTipoColuna.Representante

        Await preencheListaAsync(eTipoColuna.Representante)

    End Sub

    Private Async Sub btnSegmento_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSegmento.Click

        TendenciasUltimoFiltro = eTipoColuna.Segmento

        Await preencheListaAsync(eTipoColuna.Segmento)

    End Sub


    Private Async Sub btnUnidade_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnUnidade.Click

        TendenciasUltimoFiltro = eTipoColuna.Filial

        Await preencheListaAsync(eTipoColuna.Filial)

    End Sub

    Private Async Sub frmGrafico8_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        Try

            carregaBotoes()

            frmGrafico8()

            Me.imgSetaEsquerda1.Height = FlowLayoutPanel1.Height

            Me.imgSetaAcima1.Top = FlowLayoutPanel1.Top + FlowLayoutPanel1.Height

            Me.List1.Columns("colunaQuantidade").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            Me.List1.Columns("colunaValor").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            ' The value column's visibility is changed only when security is enabled; otherwise it
            ' keeps its designer setting.
            If Seguranca.SegurancaHabilitada Then Me.List1.Columns("colunaValor").Visible = PermiteVisualizarValor

            Await TelemetriaStorage.RegistrarEventoAsync("Tendências - Filtro")

        Catch ex As Exception
            ' Any exception in the steps above, including the telemetry call, ends up here; the
            ' form stays open with whatever was set up before the failure.
            MessageBox.Show("Ocorre um problema ao carregar este módulo." & vbNewLine & vbNewLine & "Detalhes: " & ex.Message)
        End Try

    End Sub

    Private Async Function preencheListaAsync(ByVal coluna As eTipoColuna) As Task

        LimpaLista()

        Me.txtPesquisa.Text = ""
        Me.txtPesquisa.Enabled = True
        Me.txtPesquisa.Focus()
        Me.List1.Enabled = True

        ' With no filters chosen yet, btnTudo offers every value of the dimension.
        If Me.Filtros.Count = 0 Then

            ' First throws if ModuloGlobal.Tipos has no entry for the dimension.
            Dim t As Tipo = ModuloGlobal.Tipos.First(Function(f) f.TipoColuna = coluna)

            Dim nomePlural As String = t.DescricaoPlural

            If t.Genero = eGenero.Masculino Then
                Me.btnTudo.Text = "Todos os" & vbNewLine & nomePlural
            Else
                Me.btnTudo.Text = "Todas as" & vbNewLine & nomePlural
            End If

            Me.btnTudo.Enabled = True
            Me.btnTudo.Visible = True

        Else

            Me.btnTudo.Enabled = False
            Me.btnTudo.Visible = False

        End If

        ' consiste parametros ... (both flags cleared, as btnTudo does, so a period
        ' refused earlier does not reset the dimension just chosen)
        yFrequencia_Prossegue = 0 : yFrequencia_Prossegue5 = 0 : Consiste_Parametros()

        ' If Consiste_Parametros sets yFrequencia_Prossegue to non-zero, nothing is queried and
        ' the grid stays empty after LimpaLista.
        If yFrequencia_Prossegue = 0 Then

            ' Locking the period keeps the dates fixed once values are listed; this also hides
            ' setaPeriodo through dtPeriodoInicial_EnabledChanged.
            Me.dtPeriodoInicial.Enabled = False
            Me.dtPeriodoFinal.Enabled = False

            If TendenciasUltimoFiltro Is Nothing Then
                Me.btnTudo.Enabled = True
                Me.btnTudo.Visible = True
                Me.imgSetaAcima1.Visible = True
            End If

            Me.imgSetaAbaixo1.Visible = True
            Me.imgSetaAcima2.Visible = False
            Me.imgSetaEsquerda1.Visible = False

            MontaData() : Me.imagemAguarde.Visible = True

            Try
                ' The grid is bound only after the query succeeds; on failure the handler gets the
                ' wait image and date pickers, and Return skips the binding and the help update.
                ListaValores = Await Pesquisa.RetornaListaAsync(ModuloGlobal.Banco, Me.Filtros, coluna, ModuloGlobal.Tipos, Me.dtPeriodoInicial.Value, Me.dtPeriodoFinal.Value, Nothing, Nothing)
            Catch ex As Exception
                AvisaFalhaAoCarregarLista(ex, imagemAguarde, dtPeriodoInicial, dtPeriodoFinal)
                Return
            End Try

            Me.List1.DataSource = Me.ListaValores

            Me.imagemAguarde.Visible = False

            Call Help_Tendencias(Me.Filtros, ModuloGlobal.TendenciasTipo, Me.dtPeriodoInicial.Value, Me.dtPeriodoFinal.Value)

        End If

    End Function

    Private Async Sub btnSubgrupo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubgrupo.Click

        TendenciasUltimoFiltro = eTipoColuna.Subgrupo

        Await preencheListaAsync(eTipoColuna.Subgrupo)

    End Sub


    ''' <summary>
    ''' Clicking a value in the list checks it and adds it to the filters (clicking again takes it out); once a value is
    ''' chosen the second row of buttons opens.
    ''' </summary>
    Private Sub List1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles List1.CellClick
        ' Reads TendenciasUltimoFiltro.Value, so a dimension must already be recorded by one of
        ' the dimension buttons; a false result means the click changed nothing and the UI is left
        ' as is.
        If Not AlternaFiltroDaLista(List1, e.RowIndex, TendenciasUltimoFiltro.Value, Filtros) Then Return
        For Each botao As Control In FlowLayoutPanel2.Controls
            ' The second row of buttons stays disabled until at least one value is chosen, and is
            ' disabled again when the last one is removed.
            botao.Enabled = Filtros.Count > 0
        Next
        imgSetaAcima2.Visible = Filtros.Count > 0
        Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub


    Private Sub btnTudo_EnabledChanged(sender As Object, e As EventArgs) Handles btnTudo.EnabledChanged
        ' Keeps the arrow tied to btnTudo, so every change to btnTudo.Enabled elsewhere also shows
        ' or hides it.
        imgSetaAcima1.Visible = btnTudo.Enabled
    End Sub

    Private Sub dtPeriodoInicial_EnabledChanged(sender As Object, e As EventArgs) Handles dtPeriodoInicial.EnabledChanged
        ' Ties the period arrow to the start-date picker, so the arrow is hidden while the period
        ' is locked.
        setaPeriodo.Visible = dtPeriodoInicial.Enabled
    End Sub

End Class

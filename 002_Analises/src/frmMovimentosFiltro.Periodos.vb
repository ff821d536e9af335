' Drives the filter screen for movement analyses: the user picks a period and a focus month and
' year, then chooses a dimension so that its values are listed, and checks values to build up a
' filter list. On load, the form wires the dimension buttons, resets the period controls and
' state, and then calls IniciaTela with the focus month and year that the reset has just computed.
' Choosing a dimension validates the period and focus through Consiste_Parametros, locks the
' period, and loads the value list asynchronously. Clicking list entries toggles them in Filtros,
' which opens the second row of buttons. Arrow images and button states follow the shared module
' fields (yConquista_*, yMovimentos_*) to guide the user to the next step.
Imports Cyreren.Analises.Model
Imports Cyreren.Analises.Services
Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Core.Model
Imports Cyreren.Analises

Partial Friend Class frmMovimentosFiltro
    Inherits System.Windows.Forms.Form

#Region "Carrega Botões"

    ''' <summary>
    ''' Binds each dimension to its first-row and second-row button through Tipos, with one call per
    ''' dimension (fifteen in all).
    ''' </summary>
    Private Sub CarregaBotoes()

        Utils.PreparaBotao(Tipos, eTipoColuna.Filial, btnUnidade, btnUnidade2)
        Utils.PreparaBotao(Tipos, eTipoColuna.UF, btnEstado, btnEstado2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Cidade, btnCidade, btnCidade2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Regiao, btnRegiao, btnRegiao2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Gerente, btnGerente, btnGerente2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Representante, btnRepresentante, btnRepresentante2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Canal, btnCanal, btnCanal2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Segmento, btnSegmento, btnSegmento2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Marca, btnMarca, btnMarca2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Linha, btnLinha, btnLinha2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Grupo, btnGrupo, btnGrupo2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Subgrupo, btnSubgrupo, btnSubgrupo2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Produto, btnProduto, btnProduto2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Cliente, btnCliente, btnCliente2)
        Utils.PreparaBotao(Tipos, eTipoColuna.Coringa, btnCoringa, btnCoringa2)

    End Sub

#End Region

#Region "Form"

    ''' <summary>
    ''' Puts the screen back in its starting state: it clears the list and filters, loads the period
    ''' from xDataInicio/xDataFim, fills the year combo, and points the focus at the final month and
    ''' year.
    ''' </summary>
    Public Sub frmGrafico7()

        LimpaLista()
        Filtros = New List(Of Filtro)

        ModuloGlobal.yConquista_Inativos = 3
        ' Setting Value raises the ValueChanged handlers, which also show the left arrow and
        ' refresh the month descriptions. The lines below set those descriptions again explicitly.
        dtPeriodoInicial.Value = xDataInicio
        dtPeriodoFinal.Value = xDataFim

        yMovimentos_MesInicialDescricao = Utils.RetornaMesDeNumero(dtPeriodoInicial.Value.Month)
        yMovimentos_MesFinalDescricao = Utils.RetornaMesDeNumero(dtPeriodoFinal.Value.Month)

        aIndex = 0
        ' Adds one combo item per calendar year of the period and counts them. For a period from
        ' 2021 to 2023 this adds three items, aIndex ends at 2, and the last year, 2023, is
        ' selected.
        For x As Integer = dtPeriodoInicial.Value.Year To dtPeriodoFinal.Value.Year
            cmbFocoAno1.Items.Add(x)
            aIndex = (aIndex + 1)
        Next
        aIndex = (aIndex - 1)
        cmbFocoAno1.SelectedIndex = aIndex
        cmbFocoMes.Text = yMovimentos_MesFinalDescricao

        yMovimentos_FocoMes = dtPeriodoFinal.Value.Month
        yMovimentos_FocoAno = dtPeriodoFinal.Value.Year

        yConquista_xUltimo = ""
        imgSetaEsquerda1.Visible = True
        imgSetaAbaixo1.Visible = False
        imgSetaAcima1.Visible = False
        imgSetaAcima2.Visible = False

        dtPeriodoInicial.Enabled = True
        dtPeriodoFinal.Enabled = True

        setaPeriodo.Visible = True
        cmbFocoMes.Enabled = True
        cmbFocoAno1.Enabled = True


        botaoGerar.Ativo = False

        Barra1.Visible = False

        MovimentosUltimoFiltro = 0
        MovimentosTipo = 0

        ' Only the first row stays usable until a value has been picked; the second row opens
        ' later in List1_CellClick.
        btnTudo.Enabled = False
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

        yConquista_xUltimo = ""

        ' Nothing is passed as the type here, whereas PreencheListaAsync passes MovimentosTipo.
        Help_Movimentos(Filtros, Nothing, dtPeriodoInicial.Value, dtPeriodoFinal.Value)

    End Sub

    Private Sub frmGrafico7_FormClosed(eventSender As System.Object, eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closing this form ends the whole application, not only the form.
        Application.Exit()
    End Sub

#End Region

#Region "Consiste Parametros"

    ''' <summary>
    ''' Validates the period and the focus. Any failure sets yConquista_Prossegue and
    ''' yConquista_Prossegue5 to 1 and hides the arrows. The caller clears yConquista_Prossegue
    ''' beforehand and reads it afterwards to decide whether to continue.
    ''' </summary>
    Private Sub Consiste_Parametros()
        yMovimentos_PeriodoInicial = dtPeriodoInicial.Value
        yMovimentos_PeriodoFinal = dtPeriodoFinal.Value

        ' Compares the focus month against the first day of the start and end months, so the day
        ' of month is ignored. For a period from March 2022 to June 2023, a focus of July 2023
        ' gives 2023-07-01 > 2023-06-01 and fails.
        Dim dtaInicial As DateTime = New DateTime(yMovimentos_FocoAno, yMovimentos_FocoMes, 1)
        ' OK
        If (dtaInicial < New DateTime(dtPeriodoInicial.Value.Year, dtPeriodoInicial.Value.Month, 1)) Or (dtaInicial > New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, 1)) Then
            imgSetaAbaixo1.Visible = False
            imgSetaAcima1.Visible = False
            imgSetaAcima2.Visible = False
            imgSetaEsquerda1.Visible = False
            yConquista_Prossegue = 1
            yConquista_Prossegue5 = 1
        End If
        'OK
        If (yMovimentos_PeriodoInicial >= yMovimentos_PeriodoFinal) Then
            setaPeriodo.Visible = True
            imgSetaAbaixo1.Visible = False
            imgSetaAcima1.Visible = False
            imgSetaAcima2.Visible = False
            imgSetaEsquerda1.Visible = False
            yConquista_Prossegue = 1
            yConquista_Prossegue5 = 1
        Else
            'OK
            If (yMovimentos_PeriodoFinal.Year - yMovimentos_PeriodoInicial.Year) > 10 Then
                setaPeriodo.Visible = True
                imgSetaAbaixo1.Visible = False
                imgSetaAcima1.Visible = False
                imgSetaAcima2.Visible = False
                imgSetaEsquerda1.Visible = False
                yConquista_Prossegue = 1
                yConquista_Prossegue5 = 1
            End If
        End If

        ' When validation has failed, the selection is discarded: first-row buttons open,
        ' second-row buttons close, and the last-filter state is cleared so the user starts over.
        If ModuloGlobal.yConquista_Prossegue5 = 1 Then
            LimpaLista()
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
            btnCoringa.Enabled = True
            btnTudo.Enabled = False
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
            btnCoringa2.Enabled = False
            botaoGerar.Visible = True
            'OK
            botaoGerar.Ativo = False
            'OK
            MovimentosUltimoFiltro = 0
            MovimentosTipo = 0
            yConquista_xUltimo = ""
        End If

    End Sub

    ''' <summary>
    ''' Locks every dimension button in both rows, hides the guiding arrows and switches the
    ''' generate button to active.
    ''' </summary>
    Private Sub Desabilita_Botoes()
        LimpaLista()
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
        btnUnidade2.Enabled = False
        btnEstado2.Enabled = False
        btnTudo.Enabled = False
        btnCidade2.Enabled = False
        btnRegiao2.Enabled = False
        btnGerente2.Enabled = False
        btnRepresentante2.Enabled = False
        btnCanal2.Enabled = False
        btnSegmento2.Enabled = False
        btnCliente2.Enabled = False
        btnMarca2.Enabled = False
        btnLinha2.Enabled = False
        btnGrupo2.Enabled = False
        btnSubgrupo2.Enabled = False
        btnProduto2.Enabled = False
        btnCoringa2.Enabled = False
        imgSetaAcima1.Visible = False
        imgSetaAcima2.Visible = False
        imgSetaEsquerda1.Visible = False
        'OK
        botaoGerar.Ativo = True
    End Sub

#End Region


#Region "Pesquisa"
    Private Sub txtPesquisa_TextChanged(eventSender As System.Object, eventArgs As System.EventArgs) Handles txtPesquisa.TextChanged
        ' The match ignores case and surrounding spaces. For example, typing "são" becomes "SÃO"
        ' and matches "São Paulo".
        Dim busca As String = txtPesquisa.Text.Trim.ToUpper
        If String.IsNullOrWhiteSpace(busca) Then

            ' Garantir que todas as linhas fiquem visíveis novamente
            For Each row As DataGridViewRow In List1.Rows
                ' Rows hidden earlier are made visible again before the full list is rebound.
                row.Visible = True
            Next

            ' Definir a lista original como a fonte de dados do DataGridView
            List1.DataSource = ListaValores

        Else

            ' Aplicar o filtro na lista original e exibir apenas os itens que correspondem ao filtro
            List1.CurrentCell = Nothing
            ' The current cell is cleared first and a new filtered list is bound, while
            ' ListaValores itself stays unchanged so it can be restored when the box is emptied.
            List1.DataSource = ListaValores.Where(Function(x) x.Valor.Trim.ToUpper.Contains(busca)).ToList


        End If


    End Sub

    Private Sub txtPesquisa_KeyPress(eventSender As System.Object, eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtPesquisa.KeyPress
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        ' Escape (27) clears the search box, which through TextChanged restores the full list.
        If KeyAscii = 27 Then
            txtPesquisa.Text = ""
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        ' A character code of 0 is marked as handled, so nothing reaches the box.
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Builds DataInicial and DataFinal as "yyyy-MM-dd" text by zero-padding the month and day. For
    ''' example, 7 March 2023 becomes "2023-03-07"; the year is used without padding.
    ''' </summary>
    Public Sub MontaData()

        If dtPeriodoInicial.Value.Month < 10 Then DataInicial = dtPeriodoInicial.Value.Year & "-0" & dtPeriodoInicial.Value.Month Else DataInicial = dtPeriodoInicial.Value.Year & "-" & dtPeriodoInicial.Value.Month
        If dtPeriodoInicial.Value.Day < 10 Then DataInicial = DataInicial & "-0" & dtPeriodoInicial.Value.Day Else DataInicial = DataInicial & "-" & dtPeriodoInicial.Value.Day

        If dtPeriodoFinal.Value.Month < 10 Then DataFinal = dtPeriodoFinal.Value.Year & "-0" & dtPeriodoFinal.Value.Month Else DataFinal = dtPeriodoFinal.Value.Year & "-" & dtPeriodoFinal.Value.Month
        If dtPeriodoFinal.Value.Day < 10 Then DataFinal = DataFinal & "-0" & dtPeriodoFinal.Value.Day Else DataFinal = DataFinal & "-" & dtPeriodoFinal.Value.Day

    End Sub

#Region "Períodos"

    Private Sub dtInicio_ValueChanged(sender As Object, e As System.EventArgs) Handles dtPeriodoInicial.ValueChanged
        ' Any date change shows the left arrow again, prompting the user to pick a dimension next.
        imgSetaEsquerda1.Visible = True
        yMovimentos_MesInicialDescricao = Utils.RetornaMesDeNumero(dtPeriodoInicial.Value.Month)
    End Sub

    Private Sub dtFinal_ValueChanged(sender As Object, e As System.EventArgs) Handles dtPeriodoFinal.ValueChanged
        imgSetaEsquerda1.Visible = True
        yMovimentos_MesFinalDescricao = Utils.RetornaMesDeNumero(dtPeriodoFinal.Value.Month)
    End Sub


#End Region


    ''' <summary>
    ''' Lists the values of the dimension chosen in the first row, sold in the period under the
    ''' filters chosen so far; the period is locked from then on. The model is Tendências's loader.
    ''' </summary>
    Private Async Function PreencheListaAsync(ByVal coluna As eTipoColuna) As Task
        ' The list, search box and grid are reset before validation, so even a rejected click
        ' leaves an empty list.
        LimpaLista()
        txtPesquisa.Text = ""
        txtPesquisa.Enabled = True
        List1.Enabled = True

        ' The flag is cleared first so that only a failure detected in this call stops the load.
        yConquista_Prossegue = 0 : Consiste_Parametros()
        If yConquista_Prossegue = 0 Then
            ' The period and focus are locked once the first list is loaded, so later filters all
            ' refer to the same dates.
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            cmbFocoMes.Enabled = False
            cmbFocoAno1.Enabled = False
            MontaData()

            ' "Tudo" is offered only while no value has been filtered yet.
            btnTudo.Enabled = Filtros.Count = 0
            imgSetaEsquerda1.Visible = False
            imgSetaAbaixo1.Visible = True
            imagemAguarde.Visible = True
            Try
                ListaValores = Await Pesquisa.RetornaListaAsync(Banco, Filtros, coluna, Tipos, dtPeriodoInicial.Value, dtPeriodoFinal.Value, Nothing, Nothing)
            Catch ex As Exception
                ' On a load error, the wait image and the period and focus controls are handed to
                ' the helper, and the list stays unbound.
                AvisaFalhaAoCarregarLista(ex, imagemAguarde, dtPeriodoInicial, dtPeriodoFinal, cmbFocoMes, cmbFocoAno1)
                Return
            End Try
            List1.DataSource = ListaValores
            imagemAguarde.Visible = False

            Help_Movimentos(Filtros, MovimentosTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
        End If
    End Function


    ''' <summary>
    ''' Clicking a value in the list checks it and adds it to the filters (clicking again takes it out); once a value is
    ''' chosen the second row of buttons opens.
    ''' </summary>
    Private Sub List1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles List1.CellClick
        ' AlternaFiltroDaLista adds or removes the clicked row's value in Filtros. When it returns
        ' False, nothing else changes.
        If Not AlternaFiltroDaLista(List1, e.RowIndex, MovimentosUltimoFiltro, Filtros) Then Return
        ' Every control in the second panel follows whether at least one filter exists, so
        ' removing the last value closes the row again.
        For Each botao As Control In FlowLayoutPanel2.Controls
            botao.Enabled = Filtros.Count > 0
        Next
        imgSetaAcima2.Visible = Filtros.Count > 0
        Help_Movimentos(Filtros, Nothing, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub


    Private Async Sub frmGrafico7_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' Order matters: frmGrafico7 sets yMovimentos_FocoMes and yMovimentos_FocoAno, which
            ' IniciaTela then receives.
            CarregaBotoes()
            frmGrafico7()
            IniciaTela(yMovimentos_FocoMes, yMovimentos_FocoAno)

            List1.Columns("colunaQuantidade").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            List1.Columns("colunaValor").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            ' The value column is hidden only when security is enabled and PermiteVisualizarValor
            ' is False.
            If Seguranca.SegurancaHabilitada Then List1.Columns("colunaValor").Visible = PermiteVisualizarValor

            Await TelemetriaStorage.RegistrarEventoAsync("Movimentos - Filtro")
        Catch ex As Exception
            ' Any failure during loading, including telemetry, is reported with its message, and
            ' the form stays open.
            MessageBox.Show("Ocorre um problema ao carregar este módulo." & vbNewLine & vbNewLine & "Detalhes: " & ex.Message)
        End Try
    End Sub

    Private Sub btnTudo_EnabledChanged(sender As Object, e As EventArgs) Handles btnTudo.EnabledChanged
        ' The up arrow next to "Tudo" is shown exactly while that button is enabled.
        imgSetaAcima1.Visible = btnTudo.Enabled
    End Sub

    Private Sub cmbFocoAno1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFocoAno1.SelectedIndexChanged
        imgSetaEsquerda1.Visible = True
        ' The combo holds only the integer years added in frmGrafico7, so the text converts
        ' directly.
        yMovimentos_FocoAno = CInt(cmbFocoAno1.Text)
    End Sub

    Private Sub cmbFocoMes_EnabledChanged(sender As Object, e As EventArgs) Handles cmbFocoMes.EnabledChanged
        ' The focus arrow is shown only while the focus month can still be changed; it is hidden
        ' once PreencheListaAsync locks it.
        setaFoco.Visible = cmbFocoMes.Enabled
    End Sub

    Private Sub dtPeriodoInicial_EnabledChanged(sender As Object, e As EventArgs) Handles dtPeriodoInicial.EnabledChanged
        ' The period arrow follows the start date's enabled state, so it disappears when the
        ' period is locked.
        setaPeriodo.Visible = dtPeriodoInicial.Enabled
    End Sub

End Class

Imports Cyreren.Core.Model
Imports Cyreren.Analises.Model
Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Analises.Utils

Partial Friend Class frmFotografeFiltro
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    Private Sub frmGrafico6_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Closing this screen ends the whole application, so every other open form closes with it.
        Application.Exit()
    End Sub

    ' Desabilitar os botões

    Private Sub Desabilita_Botoes()
        ' Only the right arrow is left showing. The date pickers and the search box stay enabled.
        imgSetaEsquerda1.Visible = False
        imgSetaAcima2.Visible = False
        imgSetaDireita2.Visible = True

        ' All fifteen buttons of the first set are turned off, and the second set below is turned
        ' off the same way.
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
    End Sub

    Private Sub txtPesquisa_TextChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles txtPesquisa.TextChanged

        ' Leading and trailing spaces are ignored, so " abc " searches the same as "ABC".
        Dim textoPesquisa = txtPesquisa.Text.Trim().ToUpper()

        ' Se texto não existir, exibir todos os itens na lista
        If String.IsNullOrWhiteSpace(textoPesquisa) Then

            For Each row As DataGridViewRow In List1.Rows
                row.Visible = True

            Next

            ' Rebinding to the full ListaValores replaces any filtered list that the search below
            ' bound earlier. Blank or all-space text always shows every item.
            List1.DataSource = ListaValores
            Return

        End If

        ' Limpa a seleção atual
        List1.CurrentCell = Nothing

        ' The match is a substring match, with both sides upper-cased, so the search ignores case.
        ' Every item needs a Valor that is not Nothing, because ToUpper on Nothing throws. ToList
        ' binds a separate copy, so later changes to ListaValores show only after the text changes
        ' again.
        List1.DataSource = ListaValores.Where(Function(valor) valor.Valor.ToUpper.Contains(textoPesquisa)).ToList()

    End Sub

    Private Sub txtPesquisa_KeyPress(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtPesquisa.KeyPress
        Dim KeyAscii As Short = CShort(Asc(eventArgs.KeyChar))
        ' Esc clears the search box. That raises TextChanged, which brings back the full list.
        If KeyAscii = 27 Then
            txtPesquisa.Text = ""

        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        ' Only a character code of 0 is swallowed. Every other key, Esc included, still reaches
        ' the text box.
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' All four strings come from the pickers' values at the moment of the call, not from the
    ''' yDetecta fields set in the ValueChanged handlers. A date left at its initial value is still
    ''' picked up here. For example, 4 March 2021 becomes "2021-03-04".
    ''' </summary>
    Public Sub MontaData()

        ' O comando BETWEEN AND, que utiliza data, deve ter este formato AAAA-MM-DD pq deve estar em ordem crescente
        ' Por isto que o mês e dia devem ter dois dígitos pq se colocar de 1 a 9 ficaria errado
        ' Por exemplo dataInicial ficaria 2020-10-4 quando o certo é colocar dois dígitos ... 2020-10-04

        ' Periodo A

        'Verifica se há menos de 10 meses, e coloca '0' na frente

        If dtPeriodoAInicial.Value.Month < 10 Then
            ' The year needs no padding because a DateTimePicker cannot hold a year earlier than
            ' 1753, so it is always four digits. Month and day are padded so that text order
            ' matches date order.
            DataInicial = dtPeriodoAInicial.Value.Year & "-0" & dtPeriodoAInicial.Value.Month
        Else
            DataInicial = dtPeriodoAInicial.Value.Year & "-" & dtPeriodoAInicial.Value.Month
        End If

        'Verifica se há menos de 10 dias, e coloca '0' na frente

        If dtPeriodoAInicial.Value.Day < 10 Then
            DataInicial = DataInicial & "-0" & dtPeriodoAInicial.Value.Day
        Else
            DataInicial = DataInicial & "-" & dtPeriodoAInicial.Value.Day
        End If

        If dtPeriodoAFinal.Value.Month < 10 Then
            DataFinal = dtPeriodoAFinal.Value.Year & "-0" & dtPeriodoAFinal.Value.Month
        Else

            DataFinal = dtPeriodoAFinal.Value.Year & "-" & dtPeriodoAFinal.Value.Month
        End If

        If dtPeriodoAFinal.Value.Day < 10 Then
            DataFinal = DataFinal & "-0" & dtPeriodoAFinal.Value.Day
        Else
            DataFinal = DataFinal & "-" & dtPeriodoAFinal.Value.Day
        End If

        ' Periodo B

        'Verifica se há menos de 10 meses, e coloca '0' na frente
        If dtPeriodoBInicial.Value.Month < 10 Then
            DataAnteriorInicial = dtPeriodoBInicial.Value.Year & "-0" & dtPeriodoBInicial.Value.Month
        Else
            DataAnteriorInicial = dtPeriodoBInicial.Value.Year & "-" & dtPeriodoBInicial.Value.Month
        End If
        'Verifica se há menos de 10 dias, e coloca '0' na frente
        If dtPeriodoBInicial.Value.Day < 10 Then
            DataAnteriorInicial = DataAnteriorInicial & "-0" & dtPeriodoBInicial.Value.Day
        Else
            DataAnteriorInicial = DataAnteriorInicial & "-" & dtPeriodoBInicial.Value.Day
        End If

        If dtPeriodoBFinal.Value.Month < 10 Then
            DataAnteriorFinal = dtPeriodoBFinal.Value.Year & "-0" & dtPeriodoBFinal.Value.Month
        Else
            DataAnteriorFinal = dtPeriodoBFinal.Value.Year & "-" & dtPeriodoBFinal.Value.Month
        End If

        If dtPeriodoBFinal.Value.Day < 10 Then
            DataAnteriorFinal = DataAnteriorFinal & "-0" & dtPeriodoBFinal.Value.Day
        Else
            DataAnteriorFinal = DataAnteriorFinal & "-" & dtPeriodoBFinal.Value.Day
        End If

    End Sub

    ''' <summary>
    ''' This handler runs only when the value changes. A picker the user never touches leaves its
    ''' yDetecta fields with whatever they held before.
    ''' </summary>
    Private Sub dtAntInicio_ValueChanged(sender As Object, e As EventArgs) Handles dtPeriodoBInicial.ValueChanged

        ' Any date change shows this arrow again, while Desabilita_Botoes hides it.
        imgSetaEsquerda1.Visible = True

        'Verifica se há menos de 10 dias, e coloca '0' na frente
        If dtPeriodoBInicial.Value.Day < 10 Then
            ' Day and month are kept as two-digit text, so 7 becomes "07". The year is kept as a
            ' plain number.
            yDetecta_AntDiaInicial = "0" & dtPeriodoBInicial.Value.Day
        Else
            yDetecta_AntDiaInicial = dtPeriodoBInicial.Value.Day.ToString
        End If

        'Verifica se há menos de 10 meses, e coloca '0' na frente
        If dtPeriodoBInicial.Value.Month < 10 Then
            yDetecta_AntInicial1 = "0" & dtPeriodoBInicial.Value.Month
        Else
            yDetecta_AntInicial1 = dtPeriodoBInicial.Value.Month.ToString
        End If

        ' Determina o ano
        yDetecta_AntAnoInicial = dtPeriodoBInicial.Value.Year

        ' Resgata o literal do mês

        If dtPeriodoBInicial.Value.Month = 1 Then
            yDetecta_AntInicial2 = "Janeiro"
        ElseIf dtPeriodoBInicial.Value.Month = 2 Then
            yDetecta_AntInicial2 = "Fevereiro"
        ElseIf dtPeriodoBInicial.Value.Month = 3 Then
            yDetecta_AntInicial2 = "Março"
        ElseIf dtPeriodoBInicial.Value.Month = 4 Then
            yDetecta_AntInicial2 = "Abril"
        ElseIf dtPeriodoBInicial.Value.Month = 5 Then
            yDetecta_AntInicial2 = "Maio"
        ElseIf dtPeriodoBInicial.Value.Month = 6 Then
            yDetecta_AntInicial2 = "Junho"
        ElseIf dtPeriodoBInicial.Value.Month = 7 Then
            yDetecta_AntInicial2 = "Julho"
        ElseIf dtPeriodoBInicial.Value.Month = 8 Then
            yDetecta_AntInicial2 = "Agosto"
        ElseIf dtPeriodoBInicial.Value.Month = 9 Then
            yDetecta_AntInicial2 = "Setembro"
        ElseIf dtPeriodoBInicial.Value.Month = 10 Then
            yDetecta_AntInicial2 = "Outubro"
        ElseIf dtPeriodoBInicial.Value.Month = 11 Then
            yDetecta_AntInicial2 = "Novembro"
        ElseIf dtPeriodoBInicial.Value.Month = 12 Then
            yDetecta_AntInicial2 = "Dezembro"
        End If

    End Sub

    Private Sub dtAtuInicio_ValueChanged(sender As Object, e As EventArgs) Handles dtPeriodoAInicial.ValueChanged

        imgSetaEsquerda1.Visible = True

        'Verifica se há menos de 10 dias, e coloca '0' na frente
        If dtPeriodoAInicial.Value.Day < 10 Then
            yDetecta_AtuDiaInicial = "0" & dtPeriodoAInicial.Value.Day
        Else
            yDetecta_AtuDiaInicial = dtPeriodoAInicial.Value.Day.ToString
        End If

        'Verifica se há menos de 10 meses, e coloca '0' na frente
        If dtPeriodoAInicial.Value.Month < 10 Then
            yDetecta_AtuInicial1 = "0" & dtPeriodoAInicial.Value.Month
        Else
            yDetecta_AtuInicial1 = dtPeriodoAInicial.Value.Month.ToString
        End If

        ' Determina o ano
        yDetecta_AtuAnoInicial = dtPeriodoAInicial.Value.Year

        ' Resgata o literal do mês

        If dtPeriodoAInicial.Value.Month = 1 Then
            yDetecta_AtuInicial2 = "Janeiro"
        ElseIf dtPeriodoAInicial.Value.Month = 2 Then
            yDetecta_AtuInicial2 = "Fevereiro"
        ElseIf dtPeriodoAInicial.Value.Month = 3 Then
            yDetecta_AtuInicial2 = "Março"
        ElseIf dtPeriodoAInicial.Value.Month = 4 Then
            yDetecta_AtuInicial2 = "Abril"
        ElseIf dtPeriodoAInicial.Value.Month = 5 Then
            yDetecta_AtuInicial2 = "Maio"
        ElseIf dtPeriodoAInicial.Value.Month = 6 Then
            yDetecta_AtuInicial2 = "Junho"
        ElseIf dtPeriodoAInicial.Value.Month = 7 Then
            yDetecta_AtuInicial2 = "Julho"
        ElseIf dtPeriodoAInicial.Value.Month = 8 Then
            yDetecta_AtuInicial2 = "Agosto"
        ElseIf dtPeriodoAInicial.Value.Month = 9 Then
            yDetecta_AtuInicial2 = "Setembro"
        ElseIf dtPeriodoAInicial.Value.Month = 10 Then
            yDetecta_AtuInicial2 = "Outubro"
        ElseIf dtPeriodoAInicial.Value.Month = 11 Then
            yDetecta_AtuInicial2 = "Novembro"
        ElseIf dtPeriodoAInicial.Value.Month = 12 Then
            yDetecta_AtuInicial2 = "Dezembro"
        End If

    End Sub

    Private Sub dtAtuFinal_ValueChanged(sender As Object, e As EventArgs) Handles dtPeriodoAFinal.ValueChanged

        imgSetaEsquerda1.Visible = True

        'Verifica se há menos de 10 dias, e coloca '0' na frente
        If dtPeriodoAFinal.Value.Day < 10 Then
            yDetecta_AtuDiaFinal = "0" & dtPeriodoAFinal.Value.Day
        Else
            yDetecta_AtuDiaFinal = dtPeriodoAFinal.Value.Day.ToString
        End If

        'Verifica se há menos de 10 meses, e coloca '0' na frente
        If dtPeriodoAFinal.Value.Month < 10 Then
            yDetecta_AtuFinal1 = "0" & dtPeriodoAFinal.Value.Month
        Else
            yDetecta_AtuFinal1 = dtPeriodoAFinal.Value.Month.ToString
        End If

        ' Determina o ano
        yDetecta_AtuAnoFinal = dtPeriodoAFinal.Value.Year

        ' Resgata o literal do mês

        If dtPeriodoAFinal.Value.Month = 1 Then
            yDetecta_AtuFinal2 = "Janeiro"
        ElseIf dtPeriodoAFinal.Value.Month = 2 Then
            yDetecta_AtuFinal2 = "Fevereiro"
        ElseIf dtPeriodoAFinal.Value.Month = 3 Then
            yDetecta_AtuFinal2 = "Março"
        ElseIf dtPeriodoAFinal.Value.Month = 4 Then
            yDetecta_AtuFinal2 = "Abril"
        ElseIf dtPeriodoAFinal.Value.Month = 5 Then
            yDetecta_AtuFinal2 = "Maio"
        ElseIf dtPeriodoAFinal.Value.Month = 6 Then
            yDetecta_AtuFinal2 = "Junho"
        ElseIf dtPeriodoAFinal.Value.Month = 7 Then
            yDetecta_AtuFinal2 = "Julho"
        ElseIf dtPeriodoAFinal.Value.Month = 8 Then
            yDetecta_AtuFinal2 = "Agosto"
        ElseIf dtPeriodoAFinal.Value.Month = 9 Then
            yDetecta_AtuFinal2 = "Setembro"
        ElseIf dtPeriodoAFinal.Value.Month = 10 Then
            yDetecta_AtuFinal2 = "Outubro"
        ElseIf dtPeriodoAFinal.Value.Month = 11 Then
            yDetecta_AtuFinal2 = "Novembro"
        ElseIf dtPeriodoAFinal.Value.Month = 12 Then
            yDetecta_AtuFinal2 = "Dezembro"
        End If

    End Sub

    Private Sub dtAntFinal_ValueChanged(sender As Object, e As EventArgs) Handles dtPeriodoBFinal.ValueChanged

        imgSetaEsquerda1.Visible = True

        'Verifica se há menos de 10 dias, e coloca '0' na frente
        If dtPeriodoBFinal.Value.Day < 10 Then
            yDetecta_AntDiaFinal = "0" & dtPeriodoBFinal.Value.Day
        Else
            yDetecta_AntDiaFinal = dtPeriodoBFinal.Value.Day.ToString
        End If

        'Verifica se há menos de 10 meses, e coloca '0' na frente
        If dtPeriodoBFinal.Value.Month < 10 Then
            yDetecta_AntFinal1 = "0" & dtPeriodoBFinal.Value.Month
        Else
            yDetecta_AntFinal1 = dtPeriodoBFinal.Value.Month.ToString
        End If

        ' Determina o ano
        yDetecta_AntAnoFinal = dtPeriodoBFinal.Value.Year

        ' Resgata o literal do mês
        yDetecta_AntFinal2 = RetornaMesDeNumero(dtPeriodoBFinal.Value.Month)

    End Sub


    ''' <summary>
    ''' Lists the values of the dimension chosen in the first row, sold in either period under the
    ''' filters chosen so far; the periods are locked from then on. The model is Tendências's loader.
    ''' </summary>
    Private Async Function PreencheListaAsync(ByVal coluna As Cyreren.Core.Model.eTipoColuna) As Task
        LimpaLista()
        txtPesquisa.Text = ""
        txtPesquisa.Enabled = True
        List1.Enabled = True

        yDetecta_Prossegue = 0 : Consiste_Parametros()
        If yDetecta_Prossegue = 0 Then
            dtPeriodoAInicial.Enabled = False
            dtPeriodoAFinal.Enabled = False
            dtPeriodoBInicial.Enabled = False
            dtPeriodoBFinal.Enabled = False
            MontaData()

            imgSetaEsquerda1.Visible = False
            imgSetaAbaixo1.Visible = True
            imagemAguarde.Visible = True
            Try
                ListaValores = Await Pesquisa.RetornaListaAsync(Banco, Filtros, coluna, Tipos, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value, Nothing, Nothing,
                    dtPeriodoBInicial.Value, dtPeriodoBFinal.Value)
            Catch ex As Exception
                AvisaFalhaAoCarregarLista(ex, imagemAguarde, dtPeriodoAInicial, dtPeriodoAFinal, dtPeriodoBInicial, dtPeriodoBFinal)
                Return
            End Try
            List1.DataSource = ListaValores
            imagemAguarde.Visible = False

            Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)
        End If
    End Function

    ''' <summary>
    ''' Clicking a value in the list checks it and adds it to the filters (clicking again takes it
    ''' out); once a value is chosen the second row of buttons opens.
    ''' </summary>
    Private Sub List1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles List1.CellClick
        If Not AlternaFiltroDaLista(List1, e.RowIndex, FotografeUltimoFiltro.Value, Filtros) Then Return
        For Each botao As Control In FlowLayoutPanel2.Controls
            botao.Enabled = Filtros.Count > 0
        Next
        imgSetaAcima2.Visible = Filtros.Count > 0
        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)
    End Sub

    Private Async Sub frmGrafico6_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            carregaBotoes()
            frmGrafico6()
            IniciaTela()
            List1.Columns("colunaQuantidade").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            List1.Columns("colunaValor").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            If Seguranca.SegurancaHabilitada Then List1.Columns("colunaValor").Visible = PermiteVisualizarValor
            Await Cyreren.Analises.Services.TelemetriaStorage.RegistrarEventoAsync("Fotografe - Filtro")
        Catch ex As Exception
            MessageBox.Show("Ocorre um problema ao carregar este módulo." & vbNewLine & vbNewLine & "Detalhes: " & ex.Message)
        End Try
    End Sub

    Private Sub FlowLayoutPanel2_Resize(sender As Object, e As EventArgs) Handles FlowLayoutPanel2.Resize
        DistribuiBotoesEmDuasLinhas(FlowLayoutPanel2)
    End Sub

    Private Sub btnSubgrupo_Click(sender As Object, e As EventArgs) Handles btnSubgrupo.Click
        FotografeUltimoFiltro = Cyreren.Core.Model.eTipoColuna.Subgrupo
        PreencheListaAsync(Cyreren.Core.Model.eTipoColuna.Subgrupo)
    End Sub

    Private Sub btnSubgrupo2_Click(sender As Object, e As EventArgs) Handles btnSubgrupo2.Click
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
        FotografeTipo = Cyreren.Core.Model.eTipoColuna.Subgrupo
        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)
        Desabilita_Botoes()
    End Sub

    Private Sub btnTodos_EnabledChanged(sender As Object, e As EventArgs) Handles btnTodos.EnabledChanged
        setaTodos.Visible = btnTodos.Enabled
    End Sub

    Private Sub dtPeriodoAInicial_EnabledChanged(sender As Object, e As EventArgs) Handles dtPeriodoAInicial.EnabledChanged
        setaPeriodoA.Visible = dtPeriodoAInicial.Enabled
    End Sub

    Private Sub dtPeriodoBInicial_EnabledChanged(sender As Object, e As EventArgs) Handles dtPeriodoBInicial.EnabledChanged
        setaPeriodoB.Visible = dtPeriodoBInicial.Enabled
    End Sub

End Class

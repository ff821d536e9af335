' Drives the button panel of a filter form where each dimension has a pair of buttons: the first
' records the dimension as FotografeUltimoFiltro and fills the list asynchronously, and the second
' validates the two date periods, locks them when valid, sets FotografeTipo and calls
' Help_Fotografe with the shared Filtros list. btnTodos closes the selection using the last
' dimension picked. frmGrafico6 resets everything and derives period A as the month of xDataFim
' and period B as the month before it. The yDetecta_* pieces written by that reset are what
' Consiste_Parametros joins and compares, so the reset must run before any second-row button
' validates.
Option Compare Text

Imports Cyreren.Analises.Utils
Imports Cyreren.Core.Model

Partial Friend Class frmFotografeFiltro
    Inherits Form
    Implements iFormFilho

    ''' <summary>
    ''' Finishes the selection: clears the list, derives FotografeTipo from the last first-row
    ''' dimension clicked, calls Help_Fotografe with period A and activates botaoGerar. It then
    ''' hides itself and disables all fifteen first-row buttons, so FotografeUltimoFiltro can no
    ''' longer be changed through them.
    ''' </summary>
    Private Sub btnTodos_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnTodos.Click
        LimpaLista()
        ' For the customer dimension the user chooses: Yes groups branches under
        ' eTipoColuna.ClienteFilial, No keeps eTipoColuna.Cliente.
        If FotografeUltimoFiltro = eTipoColuna.Cliente Then
            If MessageBox.Show("Deseja visualizar os clientes agrupando suas filiais?",
                               "Agrupar filiais",
                               MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question) = DialogResult.Yes Then
                FotografeTipo = eTipoColuna.ClienteFilial
            Else
                FotografeTipo = eTipoColuna.Cliente
            End If
        Else
            ' Any other dimension is used as is. If no first-row button was clicked since
            ' frmGrafico6 cleared it, FotografeUltimoFiltro still holds its default, and that
            ' default becomes FotografeTipo.
            FotografeTipo = FotografeUltimoFiltro
        End If
        ' Only period A is passed here; period B takes no part in this call.
        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)
        botaoGerar.Ativo = True
        btnTodos.Visible = False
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

        ' This leaves only imgSetaDireita2 visible among these arrows, the reverse of the
        ' arrangement frmGrafico6 sets up.
        setaTodos.Visible = False
        imgSetaAbaixo1.Visible = False
        imgSetaEsquerda1.Visible = False
        imgSetaDireita2.Visible = True

    End Sub

    ''' <summary>
    ''' First-row handlers only record the dimension and start the asynchronous fill.
    ''' FotografeUltimoFiltro is what btnTodos later reads, so each handler sets it before
    ''' preencheListaAsync.
    ''' </summary>
    Private Sub btnProduto_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnProduto.Click
        FotografeUltimoFiltro = eTipoColuna.Produto
        preencheListaAsync(eTipoColuna.Produto)
    End Sub
    ''' <summary>
    ''' Second-row handlers share one sequence: reset the flag and validate, then lock the date
    ''' pickers and call MontaData only when valid. After that they clear the list, activate
    ''' botaoGerar, set FotografeTipo to this button's dimension, call Help_Fotografe with period A
    ''' and call Desabilita_Botoes.
    ''' </summary>
    Private Sub btnProduto2_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnProduto2.Click
        ' The flag must be zeroed first because Consiste_Parametros only ever sets it to 1;
        ' without this, one failed check would block every later click.
        yDetecta_Prossegue = 0
        Consiste_Parametros()
        If yDetecta_Prossegue = 0 Then
            dtPeriodoAInicial.Enabled = False
            dtPeriodoAFinal.Enabled = False
            dtPeriodoBInicial.Enabled = False
            dtPeriodoBFinal.Enabled = False
            ' The pickers are locked before this call, so from here on the user cannot change
            ' either period.
            MontaData()
        End If
        ' These steps run whether or not validation passed; only the locking and MontaData depend
        ' on the flag.
        LimpaLista()
        botaoGerar.Ativo = True
        ' Unlike btnTodos, the type here is this button's own dimension rather than
        ' FotografeUltimoFiltro, and no grouping question is asked.
        FotografeTipo = eTipoColuna.Produto
        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)
        Desabilita_Botoes()
    End Sub

    ''' <summary>
    ''' Same pattern as btnProduto_Click, recording eTipoColuna.Regiao.
    ''' </summary>
    Private Sub btnRegiao_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnRegiao.Click
        FotografeUltimoFiltro = eTipoColuna.Regiao
        preencheListaAsync(eTipoColuna.Regiao)
    End Sub
    ''' <summary>
    ''' Same sequence as btnProduto2_Click; the only difference is that FotografeTipo becomes
    ''' eTipoColuna.Regiao.
    ''' </summary>
    Private Sub btnRegiao2_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnRegiao2.Click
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
        FotografeTipo = eTipoColuna.Regiao
        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)
        Desabilita_Botoes()
    End Sub

    ''' <summary>
    ''' Wired to btnRepresentante through Handles, and records eTipoColuna.Representante as the last
    ''' filter.
    ''' </summary>
    Private Sub btnRepres_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnRepresentante.Click
        FotografeUltimoFiltro = eTipoColuna.Representante
        preencheListaAsync(eTipoColuna.Representante)
    End Sub
    ''' <summary>
    ''' Same sequence as btnProduto2_Click, wired to btnRepresentante2 and setting
    ''' eTipoColuna.Representante.
    ''' </summary>
    Private Sub btnRepres2_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnRepresentante2.Click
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
        FotografeTipo = eTipoColuna.Representante
        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)
        Desabilita_Botoes()
    End Sub

    ''' <summary>
    ''' Same pattern as btnProduto_Click, recording eTipoColuna.Segmento.
    ''' </summary>
    Private Sub btnSegmento_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnSegmento.Click
        FotografeUltimoFiltro = eTipoColuna.Segmento
        preencheListaAsync(eTipoColuna.Segmento)
    End Sub
    ''' <summary>
    ''' Same sequence as btnProduto2_Click, setting FotografeTipo to eTipoColuna.Segmento.
    ''' </summary>
    Private Sub btnSegmento2_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnSegmento2.Click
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
        FotografeTipo = eTipoColuna.Segmento
        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)
        Desabilita_Botoes()
    End Sub

    ''' <summary>
    ''' The Unidade buttons map to eTipoColuna.Filial, matching their pairing in carregaBotoes.
    ''' </summary>
    Private Sub btnUnidade_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnUnidade.Click
        FotografeUltimoFiltro = eTipoColuna.Filial
        preencheListaAsync(eTipoColuna.Filial)
    End Sub
    ''' <summary>
    ''' Same sequence as btnProduto2_Click, setting FotografeTipo to eTipoColuna.Filial.
    ''' </summary>
    Private Sub btnUnidade2_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles btnUnidade2.Click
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
        FotografeTipo = eTipoColuna.Filial
        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)
        Desabilita_Botoes()
    End Sub

    ''' <summary>
    ''' Pairs each eTipoColuna value with its first-row and second-row button through PreparaBotao,
    ''' passing the shared Tipos collection each time. Fifteen dimensions are registered, the same
    ''' fifteen first-row buttons that btnTodos disables.
    ''' </summary>
    Private Sub carregaBotoes()
        PreparaBotao(Tipos, eTipoColuna.Filial, btnUnidade, btnUnidade2)
        PreparaBotao(Tipos, eTipoColuna.Estado, btnEstado, btnEstado2)
        PreparaBotao(Tipos, eTipoColuna.Cidade, btnCidade, btnCidade2)
        PreparaBotao(Tipos, eTipoColuna.Regiao, btnRegiao, btnRegiao2)
        PreparaBotao(Tipos, eTipoColuna.Gerente, btnGerente, btnGerente2)
        PreparaBotao(Tipos, eTipoColuna.Representante, btnRepresentante, btnRepresentante2)
        PreparaBotao(Tipos, eTipoColuna.Canal, btnCanal, btnCanal2)
        PreparaBotao(Tipos, eTipoColuna.Segmento, btnSegmento, btnSegmento2)
        PreparaBotao(Tipos, eTipoColuna.Marca, btnMarca, btnMarca2)
        PreparaBotao(Tipos, eTipoColuna.Linha, btnLinha, btnLinha2)
        PreparaBotao(Tipos, eTipoColuna.Grupo, btnGrupo, btnGrupo2)
        PreparaBotao(Tipos, eTipoColuna.Subgrupo, btnSubgrupo, btnSubgrupo2)
        PreparaBotao(Tipos, eTipoColuna.Produto, btnProduto, btnProduto2)
        PreparaBotao(Tipos, eTipoColuna.Cliente, btnCliente, btnCliente2)
        PreparaBotao(Tipos, eTipoColuna.Coringa, btnCoringa, btnCoringa2)

    End Sub

    ''' <summary>
    ''' Returns the form to its starting state. It clears the list, hides btnTodos and disables the
    ''' second-row buttons, then sets period A to the whole month containing xDataFim and period B
    ''' to the whole previous month. It fills the yDetecta_* pieces that Consiste_Parametros later
    ''' joins, restores the arrows and pickers, and calls Help_Fotografe with no filters and no
    ''' type.
    ''' </summary>
    Public Sub frmGrafico6()
        LimpaLista()
        ' Filtros is replaced by a fresh empty list, so the Help_Fotografe call at the end of this
        ' method receives no filters.
        Filtros = New List(Of Filtro)
        btnTodos.Visible = False
        ' Second-row buttons start disabled; the first-row buttons are not touched by this reset.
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
        btnCoringa2.Enabled = False
        'DATA
        'ANO E MES = A DATA FINAL DO MES ATUAL CORRESPONDENTE AO ANO ATUAL
        'ANO E MES VIA componentOne  
        dtPeriodoAInicial.Value = New Date(Year(xDataFim), Month(xDataFim), 1)
        'ANO E MES FINAL VIA yDETECTA DO MES ATUAL
        If Month(xDataFim) < 10 Then
            ' Months below 10 get a leading zero so the month piece is always two characters, e.g.
            ' month 4 becomes "04" while month 11 stays "11". Initial and final use the same month
            ' because period A spans a single month.
            yDetecta_AtuInicial1 = "0" & Month(xDataFim)
            yDetecta_AtuFinal1 = "0" & Month(xDataFim)
        Else
            yDetecta_AtuInicial1 = Month(xDataFim)
            yDetecta_AtuFinal1 = Month(xDataFim)
        End If
        ' Start and end year of period A are both the year of xDataFim.
        yDetecta_AtuAnoInicial = Year(xDataFim)
        yDetecta_AtuAnoFinal = Year(xDataFim)
        ' Each branch sets the last day of period A's month and stores that month's Portuguese
        ' name. February takes its length from Date.DaysInMonth, so a leap year gives 29; the
        ' other months use fixed lengths, e.g. month 4 ends on day 30 and month 7 on day 31.
        If Month(xDataFim) = 1 Then
            'janeiro 
            dtPeriodoAFinal.Value = New Date(Year(xDataFim), Month(xDataFim), 31)
            yDetecta_AtuInicial2 = "Janeiro"
            yDetecta_AtuFinal2 = "Janeiro"
        ElseIf Month(xDataFim) = 2 Then
            'fevereiro 
            dtPeriodoAFinal.Value = New Date(Year(xDataFim), Month(xDataFim), Date.DaysInMonth(Year(xDataFim), Month(xDataFim)))
            yDetecta_AtuInicial2 = "Fevereiro"
            yDetecta_AtuFinal2 = "Fevereiro"
        ElseIf Month(xDataFim) = 3 Then
            'marco
            dtPeriodoAFinal.Value = New Date(Year(xDataFim), Month(xDataFim), 31)
            yDetecta_AtuInicial2 = "Março"
            yDetecta_AtuFinal2 = "Março"
        ElseIf Month(xDataFim) = 4 Then
            'abril
            dtPeriodoAFinal.Value = New Date(Year(xDataFim), Month(xDataFim), 30)
            yDetecta_AtuInicial2 = "Abril"
            yDetecta_AtuFinal2 = "Abril"
        ElseIf Month(xDataFim) = 5 Then
            'maio
            dtPeriodoAFinal.Value = New Date(Year(xDataFim), Month(xDataFim), 31)
            yDetecta_AtuInicial2 = "Maio"
            yDetecta_AtuFinal2 = "Maio"
        ElseIf Month(xDataFim) = 6 Then
            'junho
            dtPeriodoAFinal.Value = New Date(Year(xDataFim), Month(xDataFim), 30)
            yDetecta_AtuInicial2 = "Junho"
            yDetecta_AtuFinal2 = "Junho"
        ElseIf Month(xDataFim) = 7 Then
            'julho
            dtPeriodoAFinal.Value = New Date(Year(xDataFim), Month(xDataFim), 31)
            yDetecta_AtuInicial2 = "Julho"
            yDetecta_AtuFinal2 = "Julho"
        ElseIf Month(xDataFim) = 8 Then
            'agosto
            dtPeriodoAFinal.Value = New Date(Year(xDataFim), Month(xDataFim), 31)
            yDetecta_AtuInicial2 = "Agosto"
            yDetecta_AtuFinal2 = "Agosto"
        ElseIf Month(xDataFim) = 9 Then
            'setembro
            dtPeriodoAFinal.Value = New Date(Year(xDataFim), Month(xDataFim), 30)
            yDetecta_AtuInicial2 = "Setembro"
            yDetecta_AtuFinal2 = "Setembro"
        ElseIf Month(xDataFim) = 10 Then
            'outubro
            dtPeriodoAFinal.Value = New Date(Year(xDataFim), Month(xDataFim), 31)
            yDetecta_AtuInicial2 = "Outubro"
            yDetecta_AtuFinal2 = "Outubro"
        ElseIf Month(xDataFim) = 11 Then
            'novembro
            dtPeriodoAFinal.Value = New Date(Year(xDataFim), Month(xDataFim), 30)
            yDetecta_AtuInicial2 = "Novembro"
            yDetecta_AtuFinal2 = "Novembro"
        ElseIf Month(xDataFim) = 12 Then
            'dezembro
            dtPeriodoAFinal.Value = New Date(Year(xDataFim), Month(xDataFim), 31)
            yDetecta_AtuInicial2 = "Dezembro"
            yDetecta_AtuFinal2 = "Dezembro"
        End If

        'ANO E MES INICIAL = A DATA FINAL DO MES ATUAL CORRESPONDENTE AO ANO ATUAL     
        'MES INICIAL DD
        If dtPeriodoAInicial.Value.Day < 10 Then
            ' Period A always starts on day 1, so this is the branch taken and the piece becomes
            ' "01".
            yDetecta_AtuDiaInicial = "0" & dtPeriodoAInicial.Value.Day
        Else
            yDetecta_AtuDiaInicial = dtPeriodoAInicial.Value.Day.ToString
        End If
        'MES FINAL DD
        If dtPeriodoAFinal.Value.Day < 10 Then
            ' Reached only for a final day below 10; the month-end values set above are at least
            ' 28, so the else branch applies.
            yDetecta_AtuDiaFinal = "0" & dtPeriodoAFinal.Value.Day
        Else
            yDetecta_AtuDiaFinal = dtPeriodoAFinal.Value.Day.ToString
        End If

        'ANO E MES FINAL = A DATA FINAL DO MES ANTERIOR CORRESPONDENTE AO ANO ATUAL (TEM QUE PARTIR POR JANEIRO E TER D-1)
        'ANO E MES  XX   
        If dtPeriodoAInicial.Value.Month = 1 Then
            ' For January, period B falls in December of the previous year, e.g. period A in month
            ' 1 of year Y gives period B starting on day 1 of month 12 of year Y-1. Both B pickers
            ' start on day 1, and the month chain below moves the final one to the month's last
            ' day.
            dtPeriodoBInicial.Value = New Date(dtPeriodoAInicial.Value.Year - 1, 12, 1)
            dtPeriodoBFinal.Value = New Date(dtPeriodoAInicial.Value.Year - 1, 12, 1) 'ESTA DATA INICIAL SERA O ULTIMO DIA DO MES DE DEZEMBRO DO ANO ROLL
        Else
            ' Any other month steps back one month within the same year, e.g. month 5 gives month
            ' 4.
            dtPeriodoBInicial.Value = New Date(dtPeriodoAInicial.Value.Year, dtPeriodoAInicial.Value.Month - 1, 1)
            dtPeriodoBFinal.Value = New Date(dtPeriodoAInicial.Value.Year, dtPeriodoAInicial.Value.Month - 1, 1) 'ESTA DATA INICIAL SERA O ULTIMO DIA DO MES ANTERIOR AO ATUAl
        End If
        'ANO E MES FINAL MES INICIAL FINAL YY E MMMM
        If dtPeriodoBInicial.Value.Month < 10 Then
            ' Same two-digit month padding as for period A, taken from period B's start month.
            yDetecta_AntInicial1 = "0" & dtPeriodoBInicial.Value.Month
            yDetecta_AntFinal1 = "0" & dtPeriodoBInicial.Value.Month
        Else
            yDetecta_AntInicial1 = dtPeriodoBInicial.Value.Month.ToString
            yDetecta_AntFinal1 = dtPeriodoBInicial.Value.Month.ToString
        End If
        'ANO E MES FINAL MES FINAL FINAL YY E MMMM
        If dtPeriodoBInicial.Value.Month = 1 Then
            'janeiro 
            dtPeriodoBFinal.Value = New Date(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month, 31)
            ' Each branch of this chain moves period B's final date to the last day of its month,
            ' keeping the year and month already in dtPeriodoBFinal, and stores the Portuguese
            ' month name. For example, month 2 takes its length from Date.DaysInMonth and month 11
            ' ends on day 30.
            yDetecta_AntInicial2 = "Janeiro"
            yDetecta_AntFinal2 = "Janeiro"
        ElseIf dtPeriodoBInicial.Value.Month = 2 Then
            'fevereiro 
            dtPeriodoBFinal.Value = New Date(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month, Date.DaysInMonth(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month))
            yDetecta_AntInicial2 = "Fevereiro"
            yDetecta_AntFinal2 = "Fevereiro"
        ElseIf dtPeriodoBInicial.Value.Month = 3 Then
            'marco
            dtPeriodoBFinal.Value = New Date(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month, 31)
            yDetecta_AntInicial2 = "Março"
            yDetecta_AntFinal2 = "Março"
        ElseIf dtPeriodoBInicial.Value.Month = 4 Then
            'abril
            dtPeriodoBFinal.Value = New Date(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month, 30)
            yDetecta_AntInicial2 = "Abril"
            yDetecta_AntFinal2 = "Abril"
        ElseIf dtPeriodoBInicial.Value.Month = 5 Then
            'maio
            dtPeriodoBFinal.Value = New Date(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month, 31)
            yDetecta_AntInicial2 = "Maio"
            yDetecta_AntFinal2 = "Maio"
        ElseIf dtPeriodoBInicial.Value.Month = 6 Then
            'junho
            dtPeriodoBFinal.Value = New Date(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month, 30)
            yDetecta_AntInicial2 = "Junho"
            yDetecta_AntFinal2 = "Junho"
        ElseIf dtPeriodoBInicial.Value.Month = 7 Then
            'julho
            dtPeriodoBFinal.Value = New Date(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month, 31)
            yDetecta_AntInicial2 = "Julho"
            yDetecta_AntFinal2 = "Julho"
        ElseIf dtPeriodoBInicial.Value.Month = 8 Then
            'agosto
            dtPeriodoBFinal.Value = New Date(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month, 31)
            yDetecta_AntInicial2 = "Agosto"
            yDetecta_AntFinal2 = "Agosto"
        ElseIf dtPeriodoBInicial.Value.Month = 9 Then
            'setembro
            dtPeriodoBFinal.Value = New Date(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month, 30)
            yDetecta_AntInicial2 = "Setembro"
            yDetecta_AntFinal2 = "Setembro"
        ElseIf dtPeriodoBInicial.Value.Month = 10 Then
            'outubro
            dtPeriodoBFinal.Value = New Date(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month, 31)
            yDetecta_AntInicial2 = "Outubro"
            yDetecta_AntFinal2 = "Outubro"
        ElseIf dtPeriodoBInicial.Value.Month = 11 Then
            'novembro
            dtPeriodoBFinal.Value = New Date(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month, 30)
            yDetecta_AntInicial2 = "Novembro"
            yDetecta_AntFinal2 = "Novembro"
        ElseIf dtPeriodoBInicial.Value.Month = 12 Then
            'dezembro
            dtPeriodoBFinal.Value = New Date(dtPeriodoBFinal.Value.Year, dtPeriodoBFinal.Value.Month, 31)
            yDetecta_AntInicial2 = "Dezembro"
            yDetecta_AntFinal2 = "Dezembro"
        End If


        'MES INICIAL ANTERIOR DD
        If dtPeriodoBInicial.Value.Day < 10 Then
            ' Period B also starts on day 1, so this piece becomes "01".
            yDetecta_AntDiaInicial = "0" & dtPeriodoBInicial.Value.Day
        Else
            yDetecta_AntDiaInicial = dtPeriodoBInicial.Value.Day.ToString
        End If

        'MES INICIAL ANTERIO YYYY
        yDetecta_AntAnoInicial = dtPeriodoBInicial.Value.Year

        'MES FINAL ANTERIOR DD
        If dtPeriodoBFinal.Value.Day < 10 Then
            yDetecta_AntDiaFinal = "0" & dtPeriodoBFinal.Value.Day
        Else
            yDetecta_AntDiaFinal = dtPeriodoBFinal.Value.Day.ToString
        End If

        'MES INICIAL ANTERIO YYYY
        yDetecta_AntAnoInicial = dtPeriodoBInicial.Value.Year

        'MES FINAL ANTERIOR YYYY
        yDetecta_AntAnoFinal = dtPeriodoBFinal.Value.Year
        'exibe seta 1
        imgSetaEsquerda1.Visible = True
        ' Only imgSetaEsquerda1 is shown among these arrows; btnTodos later swaps this for
        ' imgSetaDireita2.
        imgSetaDireita2.Visible = False
        imgSetaAbaixo1.Visible = False
        setaTodos.Visible = False
        imgSetaAcima2.Visible = False
        ' Both periods become editable again, undoing the locking a second-row handler applies
        ' after a successful check.
        dtPeriodoAInicial.Enabled = True
        dtPeriodoAFinal.Enabled = True
        dtPeriodoBInicial.Enabled = True
        dtPeriodoBFinal.Enabled = True

        ' botaoGerar stays visible but inactive until btnTodos or a second-row button sets Ativo
        ' to True.
        botaoGerar.Ativo = False
        botaoGerar.Visible = True

        Barra1.Visible = False
        ' Clearing both values means that a btnTodos click right after a reset uses their default,
        ' not a dimension left over from the previous selection.
        FotografeUltimoFiltro = Nothing
        FotografeTipo = Nothing
        ' Called with the new empty Filtros and the period A just computed.
        Help_Fotografe(Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value)

    End Sub
    ''' <summary>
    ''' Joins year, two-digit month and two-digit day into one value per bound, and sets
    ''' yDetecta_Prossegue to 1 when either period starts after it ends. It never sets the flag back
    ''' to 0, so callers reset it first. For example, period A from Y, "03", "01" to Y, "03", "31"
    ''' gives Y0301 and Y0331, which pass.
    ''' </summary>
    Private Sub Consiste_Parametros()
        yDetecta_PeriodoAtuInicialPrincipal = yDetecta_AtuAnoInicial & (yDetecta_AtuInicial1 & yDetecta_AtuDiaInicial)
        yDetecta_PeriodoAtuFinalPrincipal = yDetecta_AtuAnoFinal & (yDetecta_AtuFinal1 & yDetecta_AtuDiaFinal)
        yDetecta_PeriodoAntInicialPrincipal = yDetecta_AntAnoInicial & (yDetecta_AntInicial1 & yDetecta_AntDiaInicial)
        yDetecta_PeriodoAntFinalPrincipal = yDetecta_AntAnoFinal & (yDetecta_AntFinal1 & yDetecta_AntDiaFinal)

        ' Zero padding keeps each piece at a fixed width, so comparing the joined values orders
        ' them as dates. B is checked only when A passes, and either failure produces the same
        ' flag.
        If yDetecta_PeriodoAtuInicialPrincipal > yDetecta_PeriodoAtuFinalPrincipal Then
            yDetecta_Prossegue = 1
        ElseIf yDetecta_PeriodoAntInicialPrincipal > yDetecta_PeriodoAntFinalPrincipal Then
            yDetecta_Prossegue = 1
        End If
        ' A failed check also hides imgSetaEsquerda1, which frmGrafico6 makes visible again.
        If yDetecta_Prossegue = 1 Then
            imgSetaEsquerda1.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Same joining and comparison as Consiste_Parametros, but the outcome is returned: True when
    ''' both periods are in order and False otherwise. It changes neither the flag nor the arrow,
    ''' though it still overwrites the four Principal period fields.
    ''' </summary>
    Private Function Consiste_Parametros2() As Boolean
        yDetecta_PeriodoAtuInicialPrincipal = yDetecta_AtuAnoInicial & (yDetecta_AtuInicial1 & yDetecta_AtuDiaInicial)
        yDetecta_PeriodoAtuFinalPrincipal = yDetecta_AtuAnoFinal & (yDetecta_AtuFinal1 & yDetecta_AtuDiaFinal)
        yDetecta_PeriodoAntInicialPrincipal = yDetecta_AntAnoInicial & (yDetecta_AntInicial1 & yDetecta_AntDiaInicial)
        yDetecta_PeriodoAntFinalPrincipal = yDetecta_AntAnoFinal & (yDetecta_AntFinal1 & yDetecta_AntDiaFinal)

        If yDetecta_PeriodoAtuInicialPrincipal > yDetecta_PeriodoAtuFinalPrincipal Then
            Return False
        ElseIf yDetecta_PeriodoAntInicialPrincipal > yDetecta_PeriodoAntFinalPrincipal Then
            Return False
        Else
            Return True
        End If
    End Function

End Class

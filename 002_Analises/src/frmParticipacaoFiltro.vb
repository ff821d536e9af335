' Drives a two-step filter screen for a participation analysis over a date period. frmGrafico3
' sets up the first step: it fills both date pickers and the period fields, empties the list and
' both filter lists, enables the first row of column buttons and disables the second.
' btnTotal_Click checks the parameters, locks the period and swaps which row is enabled. First-row
' buttons store their column in ParticipacaoUltimoFiltro1 and second-row buttons in
' ParticipacaoUltimoFiltro2, and each button loads List1 for its column through
' PreencheListaAsync. Help_Participa gets the current filters and period on a reset and when the
' total is chosen, and FlowLayoutPanel2_Resize sizes the visible buttons so they split into two
' lines.
Imports Cyreren.Analises.Utils
Imports Cyreren.Core.Model

Partial Friend Class frmParticipacaoFiltro
    Inherits System.Windows.Forms.Form

    Implements iFormFilho

    ''' <summary>
    ''' Second-row Subgrupo button; the first-row one follows. carregaBotoes pairs the two through
    ''' PreparaBotao, and btnTotal_Click and frmGrafico3 switch their Enabled state along with the
    ''' other buttons of their rows.
    ''' </summary>
    Public WithEvents btnSubgrupo2 As Button
    Public WithEvents btnSubgrupo As Button
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
    ''' <summary>
    ''' Start of the period. frmGrafico3 loads it from xDataInicio and takes the start month and
    ''' year fields from it. btnTotal_Click disables it once the parameters pass, and its Value is
    ''' passed to Help_Participa.
    ''' </summary>
    Private WithEvents dtPeriodoInicial As DateTimePicker
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
    ''' <summary>
    ''' End of the period. frmGrafico3 moves it to the last day of its month before reading the
    ''' end-day field from it, so after a reset the period always closes on a month end.
    ''' </summary>
    Private WithEvents dtPeriodoFinal As DateTimePicker
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
#Enable Warning IDE1006 ' Estilos de Nomenclatura

    ''' <summary>
    ''' Data source of List1. LimpaLista replaces it with a new empty list instead of clearing the
    ''' old one, then binds List1 to the new instance.
    ''' </summary>
    Private Property ListaValores As List(Of Cyreren.Analises.Model.ItemLista)

    Private Sub FlowLayoutPanel2_Resize(sender As Object, e As EventArgs) Handles FlowLayoutPanel2.Resize
        ' Only visible buttons are counted and resized, so hidden buttons keep their current
        ' width.
        Dim Botoes1 = FlowLayoutPanel2.Controls.OfType(Of Button).Where(Function(botao) botao.Visible)
        Dim QtdeBotoes = Botoes1.Count
        ' An odd count is rounded up to the next even number so the buttons split evenly into two
        ' lines, with the second line one short when the count is odd.
        If QtdeBotoes Mod 2 = 1 Then
            QtdeBotoes += 1
        End If
        ' With no visible button the division would give an infinite Double and Convert.ToInt32
        ' would throw, so the loop is skipped and nothing is resized.
        If QtdeBotoes > 0 Then
            ' Panel width divided by half the button count, minus one pixel. Example: width 600
            ' with 5 visible buttons gives a count of 6, then 600 / 6 * 2 - 1 = 199, so three
            ' buttons share each line. Convert.ToInt32 rounds a fractional result to the nearest
            ' integer.
            Dim tamanho = Convert.ToInt32(FlowLayoutPanel2.Width / QtdeBotoes * 2 - 1)
            For Each botao1 In Botoes1
                botao1.Width = tamanho
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gives List1 a new empty list. btnTotal_Click and frmGrafico3 call it, and both call it
    ''' before Help_Participa.
    ''' </summary>
    Public Sub LimpaLista()
        ListaValores = New List(Of Cyreren.Analises.Model.ItemLista)
        List1.DataSource = ListaValores
    End Sub

    ''' <summary>
    ''' Each first-row button stores its column in ParticipacaoUltimoFiltro1 before
    ''' PreencheListaAsync loads the list for that column. The call is not awaited, so the handler
    ''' returns while the load may still be running.
    ''' </summary>
    Private Sub btnCanais_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCanal.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Canal
        PreencheListaAsync(eTipoColuna.Canal)
    End Sub

    ''' <summary>
    ''' Second-row counterpart: it writes ParticipacaoUltimoFiltro2 but loads the list with the same
    ''' column type as the first-row button.
    ''' </summary>
    Private Sub btnCanais2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCanal2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Canal
        PreencheListaAsync(eTipoColuna.Canal)
    End Sub

    Private Sub btnCidade_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCidade.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Cidade
        PreencheListaAsync(eTipoColuna.Cidade)
    End Sub

    Private Sub btnCidade2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCidade2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Cidade
        PreencheListaAsync(eTipoColuna.Cidade)
    End Sub

    Private Sub btnCliente_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCliente.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Cliente
        PreencheListaAsync(eTipoColuna.Cliente)
    End Sub

    Private Sub btnCliente2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCliente2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Cliente
        PreencheListaAsync(eTipoColuna.Cliente)
    End Sub

    ''' <summary>
    ''' btnCoringa maps to Coringa.
    ''' </summary>
    Private Sub btnCoringa_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCoringa.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Coringa
        PreencheListaAsync(eTipoColuna.Coringa)
    End Sub

    Private Sub btnCoringa2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnCoringa2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Coringa
        PreencheListaAsync(eTipoColuna.Coringa)
    End Sub

    ''' <summary>
    ''' The handler name differs from its button. The Handles clause ties this one to btnGrupo,
    ''' which maps to Grupo.
    ''' </summary>
    Private Sub btnGrupo_Click(eventSender As Object, eventArgs As EventArgs) Handles btnGrupo.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Grupo
        PreencheListaAsync(eTipoColuna.Grupo)
    End Sub

    Private Sub btnGrupo2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnGrupo2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Grupo
        PreencheListaAsync(eTipoColuna.Grupo)
    End Sub
    Private Sub btnEstado_Click(eventSender As Object, eventArgs As EventArgs) Handles btnEstado.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Estado
        PreencheListaAsync(eTipoColuna.Estado)
    End Sub

    Private Sub btnEstado2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnEstado2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Estado
        PreencheListaAsync(eTipoColuna.Estado)
    End Sub

    Private Sub btnGerente_Click(eventSender As Object, eventArgs As EventArgs) Handles btnGerente.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Gerente
        PreencheListaAsync(eTipoColuna.Gerente)
    End Sub

    Private Sub btnGerente2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnGerente2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Gerente
        PreencheListaAsync(eTipoColuna.Gerente)
    End Sub

    Private Sub btnLinha_Click(eventSender As Object, eventArgs As EventArgs) Handles btnLinha.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Linha
        PreencheListaAsync(eTipoColuna.Linha)
    End Sub

    Private Sub btnLinha2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnLinha2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Linha
        PreencheListaAsync(eTipoColuna.Linha)
    End Sub

    Private Sub btnMarca_Click(eventSender As Object, eventArgs As EventArgs) Handles btnMarca.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Marca
        PreencheListaAsync(eTipoColuna.Marca)
    End Sub

    Private Sub btnMarca2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnMarca2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Marca
        PreencheListaAsync(eTipoColuna.Marca)
    End Sub

    Private Sub btnProduto_Click(eventSender As Object, eventArgs As EventArgs) Handles btnProduto.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Produto
        PreencheListaAsync(eTipoColuna.Produto)
    End Sub

    Private Sub btnProduto2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnProduto2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Produto
        PreencheListaAsync(eTipoColuna.Produto)
    End Sub

    Private Sub btnRegiao_Click(eventSender As Object, eventArgs As EventArgs) Handles btnRegiao.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Regiao
        PreencheListaAsync(eTipoColuna.Regiao)
    End Sub

    Private Sub btnRegiao2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnRegiao2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Regiao
        PreencheListaAsync(eTipoColuna.Regiao)
    End Sub

    Private Sub btnRepres_Click(eventSender As Object, eventArgs As EventArgs) Handles btnRepresentante.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Representante
        PreencheListaAsync(eTipoColuna.Representante)
    End Sub

    Private Sub btnRepres2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnRepresentante2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Representante
        PreencheListaAsync(eTipoColuna.Representante)
    End Sub

    Private Sub btnSegmento_Click(eventSender As Object, eventArgs As EventArgs) Handles btnSegmento.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Segmento
        PreencheListaAsync(eTipoColuna.Segmento)
    End Sub

    Private Sub btnSegmento2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnSegmento2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Segmento
        PreencheListaAsync(eTipoColuna.Segmento)
    End Sub

    Private Sub btnTotal_Click(eventSender As Object, eventArgs As EventArgs) Handles btnTotal.Click
        ' Reset to 0 before the checks. The screen advances only if the value is still 0 after
        ' Consiste_Parametros and MontaData have run.
        yParticipa_Prossegue = 0
        List1.Enabled = True
        ' The list is emptied before the checks, so it stays empty even when they stop the step.
        LimpaLista()
        Consiste_Parametros()
        MontaData()
        If yParticipa_Prossegue = 0 Then
            ' The period is locked from here on. Only frmGrafico3 re-enables the date pickers.
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False

            ' No breakdown (0) as the first one is paired here with the caption "Todas as vendas".
            ParticipacaoUltimoFiltro1 = 0
            ' Caption paired with the 0 breakdown set just above.
            yParticipa_ListHelpCampo = "Todas as vendas"
            ' All first-row buttons are disabled, btnTotal included, and all second-row buttons
            ' are enabled. After the total is chosen, only a second breakdown can be picked until
            ' frmGrafico3 runs again.
            btnTotal.Enabled = False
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
            btnUnidade2.Enabled = True
            btnEstado2.Enabled = True
            btnCidade2.Enabled = True
            btnRegiao2.Enabled = True
            btnGerente2.Enabled = True
            btnRepresentante2.Enabled = True
            btnCanal2.Enabled = True
            btnSegmento2.Enabled = True
            btnMarca2.Enabled = True
            btnLinha2.Enabled = True
            btnGrupo2.Enabled = True
            btnSubgrupo2.Enabled = True
            btnProduto2.Enabled = True
            btnCliente2.Enabled = True
            btnCoringa2.Enabled = True

            ' The left arrow is hidden and the up arrow is shown, marking the move from the first
            ' row to the second.
            imgSetaEsquerda1.Visible = False
            imgSetaAcima1.Visible = True

            ' Runs with Filtros and Filtros2 as they stand and with the locked period.
            Help_Participa(Filtros, Filtros2, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
        End If
    End Sub

    ''' <summary>
    ''' btnUnidade stands for the Filial column. carregaBotoes links btnUnidade and btnUnidade2 to
    ''' Filial in the same way.
    ''' </summary>
    Private Sub btnUnidade_Click(eventSender As Object, eventArgs As EventArgs) Handles btnUnidade.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Filial
        PreencheListaAsync(eTipoColuna.Filial)
    End Sub


    Private Sub btnUnidade2_Click(eventSender As Object, eventArgs As EventArgs) Handles btnUnidade2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Filial
        PreencheListaAsync(eTipoColuna.Filial)
    End Sub

    ''' <summary>
    ''' Each call links one column type to its first-row and second-row button. btnSubgrupo and
    ''' btnSubgrupo2 take Subgrupo.
    ''' </summary>
    Private Sub carregaBotoes()
        ' Each call passes the same Tipos value, together with a column and its two buttons, to
        ' PreparaBotao.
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
    ''' Resets the screen to its first step. The period is loaded from xDataInicio and xDataFim,
    ''' both breakdowns are cleared to 0, the first row of buttons is enabled and the second
    ''' row is disabled. In this code only btnTotal_Click enables the second row.
    ''' </summary>
    Public Sub frmGrafico3()
        ' botaoGerar is made inactive at the start and again near the end, after Help_Participa
        ' has run.
        botaoGerar.Ativo = False
        dtPeriodoInicial.Value = xDataInicio
        ' The start-day field is always "01", whatever day the start picker holds.
        yParticipa_DiaInicial1 = "01"
        ' Pads the month to two digits. March gives "03" and November gives "11".
        If dtPeriodoInicial.Value.Month < 10 Then
            yParticipa_MesInicial1 = "0" & dtPeriodoInicial.Value.Month
        Else
            yParticipa_MesInicial1 = dtPeriodoInicial.Value.Month.ToString
        End If
        ' RetornaMesDeNumero turns the month number into the start-month name field.
        yParticipa_MesInicial2 = RetornaMesDeNumero(dtPeriodoInicial.Value.Month)
        yParticipa_AnoInicial1 = dtPeriodoInicial.Value.Year
        dtPeriodoFinal.Value = xDataFim
        If dtPeriodoFinal.Value.Month < 10 Then
            yParticipa_MesFinal1 = "0" & dtPeriodoFinal.Value.Month
        Else
            yParticipa_MesFinal1 = dtPeriodoFinal.Value.Month.ToString
        End If
        ' Moves the end date to the last day of its month and sets the month name. February uses
        ' DateTime.DaysInMonth to cover leap years, and the other months use a fixed 30 or 31.
        ' Example: xDataFim of 10 February 2024 becomes 29 February 2024, with end month "02" and
        ' name "Fevereiro".
        If dtPeriodoFinal.Value.Month = 1 Then
            dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, 31)
            yParticipa_MesFinal2 = "Janeiro"
        ElseIf dtPeriodoFinal.Value.Month = 2 Then
            dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, DateTime.DaysInMonth(dtPeriodoFinal.Value.Year, 2))
            yParticipa_MesFinal2 = "Fevereiro"
        ElseIf dtPeriodoFinal.Value.Month = 3 Then
            dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, 31)
            yParticipa_MesFinal2 = "Março"
        ElseIf dtPeriodoFinal.Value.Month = 4 Then
            dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, 30)
            yParticipa_MesFinal2 = "Abril"
        ElseIf dtPeriodoFinal.Value.Month = 5 Then
            dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, 31)
            yParticipa_MesFinal2 = "Maio"
        ElseIf dtPeriodoFinal.Value.Month = 6 Then
            dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, 30)
            yParticipa_MesFinal2 = "Junho"
        ElseIf dtPeriodoFinal.Value.Month = 7 Then
            dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, 31)
            yParticipa_MesFinal2 = "Julho"
        ElseIf dtPeriodoFinal.Value.Month = 8 Then
            dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, 31)
            yParticipa_MesFinal2 = "Agosto"
        ElseIf dtPeriodoFinal.Value.Month = 9 Then
            dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, 30)
            yParticipa_MesFinal2 = "Setembro"
        ElseIf dtPeriodoFinal.Value.Month = 10 Then
            dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, 31)
            yParticipa_MesFinal2 = "Outubro"
        ElseIf dtPeriodoFinal.Value.Month = 11 Then
            dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, 30)
            yParticipa_MesFinal2 = "Novembro"
        ElseIf dtPeriodoFinal.Value.Month = 12 Then
            dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, 31)
            yParticipa_MesFinal2 = "Dezembro"
        End If
        ' Read after the month-end move, so it is always 28 to 31 and never needs padding. In the
        ' February 2024 example it is "29".
        yParticipa_DiaFinal1 = dtPeriodoFinal.Value.Day.ToString
        ' Also read after the move. The year itself never changes, because only the day is
        ' adjusted.
        yParticipa_AnoFinal1 = dtPeriodoFinal.Value.Year
        Barra1.Visible = False

        ' Both breakdowns go back to 0, the same value btnTotal_Click gives the first breakdown.
        ParticipacaoUltimoFiltro1 = 0
        ParticipacaoUltimoFiltro2 = 0

        yParticipa_xUltimo = ""
        yParticipa_xUltimo1 = ""
        LimpaLista()
        ' New filter lists replace the old ones, so Help_Participa below runs with no filters over
        ' the reset period.
        Filtros = New List(Of Filtro)
        Filtros2 = New List(Of Filtro)
        Help_Participa(Filtros, Filtros2, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
        ' Undoes the lock that btnTotal_Click applies to the period.
        dtPeriodoInicial.Enabled = True
        dtPeriodoFinal.Enabled = True
        ' Opposite of btnTotal_Click: the whole first row, btnTotal included, is enabled, and the
        ' whole second row is disabled.
        btnTotal.Enabled = True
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

        botaoGerar.Ativo = False
        ' botaoGerar is shown, but it stays inactive from the reset.
        botaoGerar.Visible = True
        ' The arrows go back to their starting state, with only the left arrow visible.
        imgSetaEsquerda1.Visible = True
        imgSetaAbaixo1.Visible = False
        imgSetaAcima1.Visible = False
    End Sub

End Class

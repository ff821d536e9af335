' Handles the buttons of the trends filter form that pick the eTipoColuna column the trend is
' broken down by, along with the button panel layout and the help pane. Each handler for a button
' ending in 2 follows one sequence: reset yFrequencia_Prossegue to 0, run Consiste_Parametros,
' lock the period pickers and run MontaData, then, if the flag is still 0, clear the list,
' activate botaoGerar, store the type in TendenciasTipo, refresh the help and call
' Desabilita_Botoes. Help_Tendencias reads TendenciasUltimoFiltro, Filtros and TendenciasTipo to
' pick a help step and renders it in NetControl1. btnTudo takes its own route, reusing the last
' filter as the type. carregaBotoes ties each type to its two buttons through Tipos.
Imports Cyreren.Analises.Model.Pesquisas.Tendencias
Imports Cyreren.Core.Model

Partial Friend Class frmTendenciasFiltro
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    ''' <summary>
    ''' Declared WithEvents so Handles clauses can bind to them; carregaBotoes passes both buttons
    ''' together for eTipoColuna.Subgrupo.
    ''' </summary>
    Public WithEvents btnSubgrupo2 As System.Windows.Forms.Button
    Public WithEvents btnSubgrupo As System.Windows.Forms.Button
    ''' <summary>
    ''' Each selection handler disables both pickers before MontaData and then passes their Value to
    ''' Help_Tendencias.
    ''' </summary>
    Private WithEvents dtPeriodoInicial As System.Windows.Forms.DateTimePicker
    Private WithEvents dtPeriodoFinal As System.Windows.Forms.DateTimePicker

    ''' <summary>
    ''' Backing source for List1; LimpaLista replaces the list rather than clearing it.
    ''' </summary>
    Private Property ListaValores As List(Of Cyreren.Analises.Model.ItemLista)

    ''' <summary>
    ''' Help_Tendencias uses its Count to choose between help steps, and every handler forwards it
    ''' to the help page.
    ''' </summary>
    Public Property Filtros As List(Of Filtro)

    ''' <summary>
    ''' A new empty list is assigned and rebound, so List1 is emptied in one step; btnTudo calls
    ''' this both before validation and after the help is shown.
    ''' </summary>
    Public Sub LimpaLista()
        ListaValores = New List(Of Cyreren.Analises.Model.ItemLista)
        List1.DataSource = ListaValores
    End Sub

    ''' <summary>
    ''' Gives every visible button the same width: the panel width divided by half the visible count
    ''' rounded up to even, minus one pixel. For example, a 600 px panel with 5 visible buttons
    ''' gives c = 6 and 600 / 6 * 2 - 1 = 199 px.
    ''' </summary>
    Private Sub FlowLayoutPanel2_Resize(sender As Object, e As System.EventArgs) Handles FlowLayoutPanel2.Resize
        ' The query is run again by Count and by the For Each; hidden buttons keep whatever width
        ' they had.
        Dim buttons = From botao As Button In FlowLayoutPanel2.Controls.OfType(Of Button) Where botao.Visible = True
        Dim c As Integer = buttons.Count
        ' Odd counts are padded to the next even number, so 3 visible buttons are sized as if
        ' there were 4.
        If (c Mod 2) = 1 Then c = c + 1
        ' With no visible buttons c stays 0 and the division is skipped.
        If c > 0 Then
            ' The / operator divides as Double, and Convert.ToInt32 rounds to the nearest integer,
            ' with ties going to even: a 500 px panel with c = 6 gives 166.67 - 1 = 165.67, stored
            ' as 166.
            Dim tamanhoBotao As Integer = Convert.ToInt32(FlowLayoutPanel2.Width / c * 2 - 1)
            For Each botao As Button In buttons
                botao.Width = tamanhoBotao
            Next
        End If
    End Sub

    ''' <summary>
    ''' The method name differs from the button; the Handles clause binds it to btnCanal2.
    ''' </summary>
    Private Sub btnCanais2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCanal2.Click
        ' The flag is reset before validation; a nonzero value after Consiste_Parametros skips
        ' MontaData and everything after it.
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            ' The pickers are disabled only when validation passed, so a failed check leaves the
            ' dates editable.
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        ' The flag is tested again because MontaData runs between the two tests, and the selection
        ' proceeds only if the flag is still 0 afterwards.
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            ' TendenciasTipo must be set before Help_Tendencias, which tests
            ' TendenciasTipo.HasValue to reach the TipoSelecionado step.
            TendenciasTipo = eTipoColuna.Canal
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub

    Private Sub btnCidade2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCidade2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            TendenciasTipo = eTipoColuna.Cidade
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub

    ''' <summary>
    ''' The step is chosen from form state, not from the arguments: the tests read
    ''' TendenciasUltimoFiltro, the Filtros property and TendenciasTipo, while filtros1, tipo and
    ''' the dates are only passed on to RetornaHtmlHelp. The first test that matches wins.
    ''' </summary>
    Private Sub Help_Tendencias(filtros1 As List(Of Filtro), tipo As eTipoColuna?, dataInicial As Date, dataFinal As Date)
        Dim passo As PassoAjudaTendencias

        ' Without a last filter, the initial screen is shown whatever else is set.
        If Not TendenciasUltimoFiltro.HasValue Then
            passo = PassoAjudaTendencias.TelaInicial
        ElseIf Filtros.Count = 0 And Not TendenciasTipo.HasValue Then
            passo = PassoAjudaTendencias.DataBloqueadas
        ElseIf Not TendenciasTipo.HasValue Then
            passo = PassoAjudaTendencias.FiltrosPrimariosSelecionados
        Else
            ' Reached whenever both a last filter and a type exist, whatever Filtros holds.
            passo = PassoAjudaTendencias.TipoSelecionado
        End If

        ' The generated HTML is loaded into NetControl1, and Tipos is passed along with the chosen
        ' step.
        NetControl1.Navigate(Cyreren.Analises.Model.Pesquisas.Tendencias.RetornaHtmlHelp(passo, dataInicial, dataFinal, filtros1, tipo, Tipos))
    End Sub

    Private Sub btnCliente2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCliente2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            ' Unlike the other type handlers in this file, the client handler hides these arrow
            ' images.
            imgSetaAbaixo1.Visible = False
            imgSetaEsquerda1.Visible = False
            imgSetaAcima2.Visible = False

            ' Yes groups the branches under ClienteFilial. No, or closing the box, analyses each client
            ' separately.
            If MessageBox.Show("Deseja analisar os clientes agrupando suas filiais?", "Agrupar clientes", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                TendenciasTipo = eTipoColuna.ClienteFilial
            Else
                TendenciasTipo = eTipoColuna.Cliente
            End If

            ' Activated only after the type is settled, which here depends on the dialog answer.
            botaoGerar.Ativo = True
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub
    Private Sub btnCoringa2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnCoringa2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            ' Same sequence as the other type handlers, with eTipoColuna.Coringa as the stored
            ' type.
            TendenciasTipo = eTipoColuna.Coringa
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub
    ''' <summary>
    ''' This handler is wired to btnGrupo2 and selects Grupo.
    ''' </summary>
    Private Sub btnGrupo2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnGrupo2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            TendenciasTipo = eTipoColuna.Grupo
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub
    Private Sub btnEstado2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnEstado2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            TendenciasTipo = eTipoColuna.Estado
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub
    Private Sub btnGerente2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnGerente2.Click

        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            TendenciasTipo = eTipoColuna.Gerente
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub
    ''' <summary>
    ''' This handler is wired to btnLinha2 and selects Linha.
    ''' </summary>
    Private Sub btnLinha2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnLinha2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            TendenciasTipo = eTipoColuna.Linha
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub
    Private Sub btnMarca2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnMarca2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            TendenciasTipo = eTipoColuna.Marca
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub
    ''' <summary>
    ''' Runs Consiste_Parametros but not MontaData, and on success disables every button without the
    ''' 2 suffix along with the period pickers.
    ''' </summary>
    Private Sub btnTudo_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnTudo.Click
        ' When the last filter is Cliente, the same grouping question as the client button is
        ' asked. Otherwise the type is copied from TendenciasUltimoFiltro.
        If TendenciasUltimoFiltro = eTipoColuna.Cliente Then
            ' Hidden before the dialog, and hidden again with the other arrows when validation
            ' passes.
            imgSetaAcima1.Visible = False

            If MessageBox.Show("Deseja analisar os clientes agrupando suas filiais?", "Agrupar clientes", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
                TendenciasTipo = eTipoColuna.ClienteFilial
            Else
                TendenciasTipo = eTipoColuna.Cliente
            End If
        Else
            ' TendenciasUltimoFiltro is nullable; when it has no value, the comparison above
            ' yields Nothing, If treats that as False, and this branch copies Nothing into
            ' TendenciasTipo.
            TendenciasTipo = TendenciasUltimoFiltro
        End If

        ' Both flags are reset here; in this file, yFrequencia_Prossegue5 is reset only by this
        ' handler.
        yFrequencia_Prossegue5 = 0
        yFrequencia_Prossegue = 0
        Call LimpaLista()
        ' Enabled before validation, so List1 stays enabled even if Consiste_Parametros leaves the
        ' flag nonzero.
        List1.Enabled = True
        ' TendenciasTipo was assigned above, before this check, so the new type stays stored even
        ' when validation fails.
        Consiste_Parametros()

        If yFrequencia_Prossegue = 0 Then
            botaoGerar.Ativo = True
            ' The tipo argument is TendenciasUltimoFiltro rather than TendenciasTipo: if Cliente
            ' is the last filter and grouping is accepted, the help receives Cliente while
            ' TendenciasTipo holds ClienteFilial. The help step itself is still chosen from
            ' TendenciasTipo.
            Help_Tendencias(Filtros, TendenciasUltimoFiltro, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            LimpaLista()

            ' btnTudo is both disabled and hidden, so it cannot be pressed again until other code
            ' restores it.
            btnTudo.Enabled = False
            btnTudo.Visible = False

            ' These fifteen buttons are exactly the first-button arguments of the PreparaBotao
            ' calls in carregaBotoes.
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

            ' Unlike the type handlers, the pickers are locked only after validation and the help
            ' update.
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False

            imgSetaAcima1.Visible = False
            imgSetaAbaixo1.Visible = False
            imgSetaEsquerda1.Visible = False

        End If
    End Sub
    Private Sub btnProduto2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnProduto2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            TendenciasTipo = eTipoColuna.Produto
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub
    Private Sub btnRegiao2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnRegiao2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            TendenciasTipo = eTipoColuna.Regiao
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub
    ''' <summary>
    ''' The method name is abbreviated; the Handles clause binds it to btnRepresentante2.
    ''' </summary>
    Private Sub btnRepres2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnRepresentante2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            TendenciasTipo = eTipoColuna.Representante
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub
    Private Sub btnSegmento2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnSegmento2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            TendenciasTipo = eTipoColuna.Segmento
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub
    Private Sub btnUnidade2_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnUnidade2.Click
        yFrequencia_Prossegue = 0
        Consiste_Parametros()
        If yFrequencia_Prossegue = 0 Then
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()
        End If
        If yFrequencia_Prossegue = 0 Then
            LimpaLista()
            botaoGerar.Ativo = True
            ' The unit button stores eTipoColuna.Filial, the same type carregaBotoes assigns to
            ' btnUnidade and btnUnidade2.
            TendenciasTipo = eTipoColuna.Filial
            Help_Tendencias(Filtros, TendenciasTipo, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
            Desabilita_Botoes()
        End If
    End Sub


    ''' <summary>
    ''' Makes 15 calls, one per type, each passing Tipos, the type and its two buttons (without and
    ''' with the 2 suffix) to Cyreren.Analises.Utils.PreparaBotao. The order matches the disable
    ''' list in btnTudo.
    ''' </summary>
    Private Sub carregaBotoes()
        ' Unidade buttons map to Filial rather than to a type of their own name.
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Filial, btnUnidade, btnUnidade2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Estado, btnEstado, btnEstado2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Cidade, btnCidade, btnCidade2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Regiao, btnRegiao, btnRegiao2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Gerente, btnGerente, btnGerente2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Representante, btnRepresentante, btnRepresentante2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Canal, btnCanal, btnCanal2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Segmento, btnSegmento, btnSegmento2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Marca, btnMarca, btnMarca2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Linha, btnLinha, btnLinha2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Grupo, btnGrupo, btnGrupo2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Subgrupo, btnSubgrupo, btnSubgrupo2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Produto, btnProduto, btnProduto2)
        ' The Cliente pair is registered only under Cliente; the ClienteFilial type is reached
        ' through the grouping dialog in the click handlers.
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Cliente, btnCliente, btnCliente2)
        Cyreren.Analises.Utils.PreparaBotao(Tipos, eTipoColuna.Coringa, btnCoringa, btnCoringa2)
    End Sub
End Class

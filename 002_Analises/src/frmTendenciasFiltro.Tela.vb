' Sets up and resets a trends filter screen, keeping the chosen period in step across its two date
' pickers and the shared yFrequencia fields. IniciaTela runs frmGrafico8, which snaps the period
' to whole months, stores the zero-padded day, month and year parts, enables the first row of
' filter buttons, disables the second row and clears the filter state. The pickers' ValueChanged
' handlers rewrite the same parts whenever a date changes, including the assignments made during
' setup. Consiste_Parametros joins the parts into yyyymmdd strings and restores the setup state
' when the start is not before the end; MontaData builds dash-separated dates straight from the
' pickers.
Option Compare Text
Imports Cyreren.Analises.Model
Imports Cyreren.Core.Model

Partial Class frmTendenciasFiltro
    Inherits System.Windows.Forms.Form
    Implements iFormFilho


    ''' <summary>
    ''' Puts the screen into its starting state: period from xDataInicio to xDataFim widened to
    ''' whole months, first-level filter buttons on, second-level ones off, Gerar inactive, and no
    ''' filter or type chosen.
    ''' </summary>
    Public Sub frmGrafico8()

        LimpaLista()
        ' A fresh list drops any filters chosen before, so Help_Tendencias below receives an empty
        ' list.
        Filtros = New List(Of Filtro)

        'MONTA DATAS***************************************************************************************************************
        Me.dtPeriodoInicial.Value = xDataInicio
        ' Moves the start to day 1 of its month, for example 17 Mar 2024 becomes 1 Mar 2024. When
        ' the value changes, this also raises dtInicio_ValueChanged, which refreshes the start
        ' parts.
        Me.dtPeriodoInicial.Value = New DateTime(dtPeriodoInicial.Value.Year, dtPeriodoInicial.Value.Month, 1)
        yFrequencia_DiaInicial1 = "01"

        ' Months are zero-padded so the yyyymmdd strings in Consiste_Parametros compare in date
        ' order. Unpadded, March gives "202431" and October "2024101", and the text comparison
        ' would put March after October.
        If Me.dtPeriodoInicial.Value.Month < 10 Then
            yFrequencia_MesInicial1 = "0" & Me.dtPeriodoInicial.Value.Month
        Else
            yFrequencia_MesInicial1 = Me.dtPeriodoInicial.Value.Month.ToString
        End If
        yFrequencia_AnoInicial1 = Me.dtPeriodoInicial.Value.Year

        ' The end is not moved to day 1 but to the last day of its month, computed below.
        Me.dtPeriodoFinal.Value = xDataFim
        If Me.dtPeriodoFinal.Value.Month < 10 Then
            yFrequencia_MesFinal1 = "0" & Me.dtPeriodoFinal.Value.Month
        Else
            yFrequencia_MesFinal1 = Me.dtPeriodoFinal.Value.Month.ToString
        End If

        ' The day count depends on month and year, for example 29 for February 2024, so the end
        ' becomes 29 Feb 2024.
        Dim dDiasFimPeriodo As Integer = System.DateTime.DaysInMonth(dtPeriodoFinal.Value.Year, Me.dtPeriodoFinal.Value.Month)

        Me.dtPeriodoFinal.Value = New DateTime(dtPeriodoFinal.Value.Year, dtPeriodoFinal.Value.Month, dDiasFimPeriodo)
        ' No padding is needed here, because the last day of a month is always 28 or higher.
        yFrequencia_DiaFinal1 = dtPeriodoFinal.Value.Day.ToString
        yFrequencia_AnoFinal1 = Me.dtPeriodoFinal.Value.Year

        ' Both tolerances start at 20 on every reset.
        yFrequencia_ToleraMais = 20
        TendenciaToleraMenos = 20
        yFrequencia_xUltimo = " "

        ' Only the left arrow is shown at the start; the other arrows stay hidden.
        Me.imgSetaEsquerda1.Visible = True
        Me.imgSetaAbaixo1.Visible = False
        Me.imgSetaAcima1.Visible = False
        Me.imgSetaAcima2.Visible = False


        Me.dtPeriodoInicial.Enabled = True
        Me.dtPeriodoFinal.Enabled = True
        botaoGerar.Ativo = False
        Me.Barra1.Visible = False

        TendenciasUltimoFiltro = Nothing
        TendenciasTipo = Nothing

        Me.btnUnidade.Enabled = True
        Me.btnEstado.Enabled = True
        Me.btnCidade.Enabled = True
        Me.btnRegiao.Enabled = True
        Me.btnGerente.Enabled = True
        Me.btnRepresentante.Enabled = True
        Me.btnCanal.Enabled = True
        Me.btnSegmento.Enabled = True
        Me.btnMarca.Enabled = True
        Me.btnLinha.Enabled = True
        Me.btnGrupo.Enabled = True
        Me.btnSubgrupo.Enabled = True
        Me.btnProduto.Enabled = True
        Me.btnCliente.Enabled = True
        Me.btnCoringa.Enabled = True
        Me.btnTudo.Enabled = False
        Me.btnTudo.Visible = False

        ' The second row of filter buttons starts disabled, while the first row is enabled above.
        Me.btnCoringa2.Enabled = False
        Me.btnUnidade2.Enabled = False
        Me.btnEstado2.Enabled = False
        Me.btnCidade2.Enabled = False
        Me.btnRegiao2.Enabled = False
        Me.btnGerente2.Enabled = False
        Me.btnRepresentante2.Enabled = False
        Me.btnCanal2.Enabled = False
        Me.btnSegmento2.Enabled = False
        Me.btnMarca2.Enabled = False
        Me.btnLinha2.Enabled = False
        Me.btnGrupo2.Enabled = False
        Me.btnSubgrupo2.Enabled = False
        Me.btnProduto2.Enabled = False
        Me.btnCliente2.Enabled = False

        yFrequencia_xUltimo = " "

        ' Receives the empty filter list, the cleared type and the month-aligned period set above.
        Help_Tendencias(Filtros, TendenciasTipo, Me.dtPeriodoInicial.Value, Me.dtPeriodoFinal.Value)

    End Sub


    ''' <summary>
    ''' Closing this form ends the whole application, not just this window.
    ''' </summary>
    Private Sub frmGrafico8_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Checks that the period runs forward and, if it does not, resets the screen to the state
    ''' frmGrafico8 builds.
    ''' </summary>
    Private Sub Consiste_Parametros()

        ' Joins year, month and day into yyyymmdd text, for example "2024" & "03" & "01" gives
        ' "20240301". This relies on the parts having been padded by frmGrafico8 or the
        ' ValueChanged handlers.
        yFrequencia_PeriodoInicialPrincipal = yFrequencia_AnoInicial1 & yFrequencia_MesInicial1 & yFrequencia_DiaInicial1
        yFrequencia_PeriodoFinalPrincipal = yFrequencia_AnoFinal1 & yFrequencia_MesFinal1 & yFrequencia_DiaFinal1

        yFrequencia_PeriodoInicialPrincipal = yFrequencia_AnoInicial1 & yFrequencia_MesInicial1 & yFrequencia_DiaInicial1
        yFrequencia_PeriodoFinalPrincipal = yFrequencia_AnoFinal1 & yFrequencia_MesFinal1 & yFrequencia_DiaFinal1


        ' Under Option Compare Text this < compares text, which matches date order for padded
        ' yyyymmdd strings. Equal dates also count as invalid, so a start of 20240301 with an end
        ' of 20240301 hides all arrows and sets both flags.
        If Not (yFrequencia_PeriodoInicialPrincipal < yFrequencia_PeriodoFinalPrincipal) Then
            Me.imgSetaAbaixo1.Visible = False
            Me.imgSetaAcima1.Visible = False
            Me.imgSetaAcima2.Visible = False
            Me.imgSetaEsquerda1.Visible = False
            yFrequencia_Prossegue = 1
            yFrequencia_Prossegue5 = 1
        End If
        ' This flag is set to 1 here; a list load and btnTudo clear it before their check. The reset below puts
        ' the buttons, list and filter state back to what frmGrafico8 sets up.
        If yFrequencia_Prossegue5 = 1 Then
            LimpaLista()

            Me.btnCoringa.Enabled = True
            Me.btnUnidade.Enabled = True
            Me.btnEstado.Enabled = True
            Me.btnCidade.Enabled = True
            Me.btnRegiao.Enabled = True
            Me.btnGerente.Enabled = True
            Me.btnRepresentante.Enabled = True
            Me.btnCanal.Enabled = True
            Me.btnSegmento.Enabled = True
            Me.btnMarca.Enabled = True
            Me.btnLinha.Enabled = True
            Me.btnGrupo.Enabled = True
            Me.btnSubgrupo.Enabled = True
            Me.btnProduto.Enabled = True
            Me.btnCliente.Enabled = True
            Me.btnTudo.Enabled = False
            Me.btnTudo.Visible = False

            Me.btnCoringa2.Enabled = False
            Me.btnUnidade2.Enabled = False
            Me.btnEstado2.Enabled = False
            Me.btnCidade2.Enabled = False
            Me.btnRegiao2.Enabled = False
            Me.btnGerente2.Enabled = False
            Me.btnRepresentante2.Enabled = False
            Me.btnCanal2.Enabled = False
            Me.btnSegmento2.Enabled = False
            Me.btnMarca2.Enabled = False
            Me.btnLinha2.Enabled = False
            Me.btnGrupo2.Enabled = False
            Me.btnSubgrupo2.Enabled = False
            Me.btnProduto2.Enabled = False
            Me.btnCliente2.Enabled = False
            Me.botaoGerar.Visible = True
            Me.botaoGerar.Ativo = False

            TendenciasUltimoFiltro = Nothing

            TendenciasTipo = Nothing
            yFrequencia_xUltimo = " "
        End If

    End Sub
    Private Sub txtPesquisa_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtPesquisa.TextChanged
        ' The search text is trimmed and upper-cased before filtering.
        Dim txt = txtPesquisa.Text.Trim.ToUpper
        ' An empty or blank search makes every row visible again and rebinds the full list.
        If String.IsNullOrWhiteSpace(txt) Then
            For Each linha As DataGridViewRow In List1.Rows
                linha.Visible = True
            Next
            List1.DataSource = ListaValores
        Else
            ' The current cell is dropped before the grid is bound to the filtered list.
            List1.CurrentCell = Nothing
            ' ToList builds a new list, so ListaValores is left intact and clearing the search
            ' restores every item. String.Contains is case-sensitive, so the upper-cased text only
            ' matches names held in upper case. Where throws if ListaValores is Nothing, and a
            ' Nothing Valor throws too.
            List1.DataSource = ListaValores.Where(Function(i) i.Valor.Contains(txt)).ToList
        End If
    End Sub

    ''' <summary>
    ''' Locks every filter button on both rows, hides the arrows and makes Gerar active, the reverse
    ''' of the setup in frmGrafico8.
    ''' </summary>
    Private Sub Desabilita_Botoes()

        Me.btnUnidade.Enabled = False
        Me.btnEstado.Enabled = False
        Me.btnCidade.Enabled = False
        Me.btnRegiao.Enabled = False
        Me.btnGerente.Enabled = False
        Me.btnRepresentante.Enabled = False
        Me.btnCanal.Enabled = False
        Me.btnSegmento.Enabled = False
        Me.btnMarca.Enabled = False
        Me.btnLinha.Enabled = False
        Me.btnGrupo.Enabled = False
        Me.btnSubgrupo.Enabled = False
        Me.btnProduto.Enabled = False
        Me.btnCliente.Enabled = False
        Me.btnCoringa.Enabled = False

        Me.btnUnidade2.Enabled = False
        Me.btnEstado2.Enabled = False
        Me.btnTudo.Enabled = False
        Me.btnTudo.Visible = False
        Me.btnCidade2.Enabled = False
        Me.btnRegiao2.Enabled = False
        Me.btnGerente2.Enabled = False
        Me.btnRepresentante2.Enabled = False
        Me.btnCanal2.Enabled = False
        Me.btnSegmento2.Enabled = False
        Me.btnCliente2.Enabled = False
        Me.btnMarca2.Enabled = False
        Me.btnLinha2.Enabled = False
        Me.btnGrupo2.Enabled = False
        Me.btnSubgrupo2.Enabled = False
        Me.btnProduto2.Enabled = False
        Me.btnCoringa2.Enabled = False
        Me.imgSetaAcima1.Visible = False
        Me.imgSetaAcima2.Visible = False
        Me.imgSetaEsquerda1.Visible = False
        botaoGerar.Ativo = True

    End Sub

    ''' <summary>
    ''' Builds DataInicial and DataFinal as year-month-day text with dashes, padding month and day
    ''' to two digits, so 5 Mar 2024 becomes "2024-03-05". It reads the pickers directly rather than
    ''' the yFrequencia parts.
    ''' </summary>
    Sub MontaData()
        If Me.dtPeriodoInicial.Value.Month < 10 Then
            DataInicial = Me.dtPeriodoInicial.Value.Year & "-" & "0" & Me.dtPeriodoInicial.Value.Month
        Else
            DataInicial = Me.dtPeriodoInicial.Value.Year & "-" & Me.dtPeriodoInicial.Value.Month
        End If
        If Me.dtPeriodoInicial.Value.Day < 10 Then
            DataInicial = DataInicial & "-" & "0" & Me.dtPeriodoInicial.Value.Day
        Else
            DataInicial = DataInicial & "-" & Me.dtPeriodoInicial.Value.Day
        End If

        If Me.dtPeriodoFinal.Value.Month < 10 Then
            DataFinal = Me.dtPeriodoFinal.Value.Year & "-" & "0" & Me.dtPeriodoFinal.Value.Month
        Else
            DataFinal = Me.dtPeriodoFinal.Value.Year & "-" & Me.dtPeriodoFinal.Value.Month
        End If
        If Me.dtPeriodoFinal.Value.Day < 10 Then
            DataFinal = DataFinal & "-" & "0" & Me.dtPeriodoFinal.Value.Day
        Else
            DataFinal = DataFinal & "-" & Me.dtPeriodoFinal.Value.Day
        End If


    End Sub

    ''' <summary>
    ''' Keeps the start parts used by Consiste_Parametros in step with the picker. The day is padded
    ''' here, so a day picked by hand such as 7 becomes "07", while frmGrafico8 sets "01" itself.
    ''' </summary>
    Private Sub dtInicio_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtPeriodoInicial.ValueChanged

        If Me.dtPeriodoInicial.Value.Month < 10 Then
            yFrequencia_MesInicial1 = "0" & Me.dtPeriodoInicial.Value.Month
        Else
            yFrequencia_MesInicial1 = Me.dtPeriodoInicial.Value.Month.ToString
        End If
        If Me.dtPeriodoInicial.Value.Day < 10 Then
            yFrequencia_DiaInicial1 = "0" & Me.dtPeriodoInicial.Value.Day
        Else
            yFrequencia_DiaInicial1 = Me.dtPeriodoInicial.Value.Day.ToString
        End If
        yFrequencia_AnoInicial1 = Me.dtPeriodoInicial.Value.Year

        Me.imgSetaEsquerda1.Visible = True
    End Sub

    ''' <summary>
    ''' The same as the start handler but for the end parts; it fires both for user edits and for
    ''' the end-of-month assignment in frmGrafico8.
    ''' </summary>
    Private Sub dtFinal_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtPeriodoFinal.ValueChanged

        If Me.dtPeriodoFinal.Value.Month < 10 Then
            yFrequencia_MesFinal1 = "0" & Me.dtPeriodoFinal.Value.Month
        Else
            yFrequencia_MesFinal1 = Me.dtPeriodoFinal.Value.Month.ToString
        End If


        If Me.dtPeriodoFinal.Value.Day < 10 Then
            yFrequencia_DiaFinal1 = "0" & Me.dtPeriodoFinal.Value.Day
        Else
            yFrequencia_DiaFinal1 = Me.dtPeriodoFinal.Value.Day.ToString
        End If
        yFrequencia_AnoFinal1 = Me.dtPeriodoFinal.Value.Year

        ' Any change of the end date shows the left arrow again.
        Me.imgSetaEsquerda1.Visible = True

    End Sub



    ''' <summary>
    ''' The filter screen's controls follow the window through their anchors and panels.
    ''' </summary>
    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
    End Sub

    ''' <summary>
    ''' This is the entry point the parent uses to start the screen, and it simply runs the full
    ''' reset in frmGrafico8.
    ''' </summary>
    Public Sub IniciaTela() Implements iFormFilho.IniciaTela
        frmGrafico8()
    End Sub

End Class

' Handles the period and value-list part of a participation filter screen. Each date picker's
' ValueChanged handler copies the chosen day, month (number and Portuguese name) and year into
' yParticipa_ fields and shows the arrow image. PreencheListaAsync checks that the period is in
' order, locks both pickers, builds the date strings with MontaData, loads the values for one
' column through Pesquisa.RetornaListaAsync into ListaValores, binds them to List1 and then picks
' a help page. Typing in txtPesquisa narrows the bound list, and closing the form ends the
' application.
Imports Cyreren.Core.Model
Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Analises
Partial Friend Class frmParticipacaoFiltro
	Inherits System.Windows.Forms.Form
#Region "Interface"

#End Region

#Region "Fechamento do Formulário"
	Private Sub frmGrafico3_FormClosed(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		' Closing this form ends the whole application, not just the form.
		Application.Exit()
	End Sub
#End Region

#Region "Validação dos Parâmetros Escolhidos"

	''' <summary>
	''' Reports a bad period only through yParticipa_Prossegue: start after end sets it to 1 and
	''' hides the arrow. A valid period leaves the field as it was, so callers must reset it to 0
	''' first. Equal dates count as valid.
	''' </summary>
	Private Sub Consiste_Parametros()
		If DateTime.Compare(dtPeriodoInicial.Value, dtPeriodoFinal.Value) > 0 Then
			imgSetaEsquerda1.Visible = False
			yParticipa_Prossegue = 1
		Exit Sub
		End If
	End Sub

	''' <summary>
	''' Same test as Consiste_Parametros, but returns the outcome: True when start is on or before
	''' end.
	''' </summary>
	Private Function Consiste_Parametros2() As Boolean
		If DateTime.Compare(dtPeriodoInicial.Value, dtPeriodoFinal.Value) > 0 Then
			Return False
		Else
			Return True
		End If
	End Function

#End Region

#Region "Inicialização"
	Private Sub txtPesquisa_TextChanged(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles txtPesquisa.TextChanged
        ' The search is trimmed and uppercased, and Contains compares case-sensitively, so only
        ' values whose Valor holds those uppercase letters match.
        Dim busca As String = txtPesquisa.Text.Trim().ToUpper()
        If String.IsNullOrWhiteSpace(busca) Then
            For Each item As DataGridViewRow In List1.Rows
                item.Visible = True
            Next
            List1.DataSource = ListaValores
        Else
            List1.CurrentCell = Nothing
            ' Filtering binds a new list, so ListaValores keeps every value and an empty search
            ' can rebind it whole.
            List1.DataSource = ListaValores.Where(Function(i) i.Valor.Contains(busca)).ToList()
        End If
	End Sub

	Private Sub txtPesquisa_KeyPress(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtPesquisa.KeyPress
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
		' Esc empties the search box, and TextChanged then restores the full list.
		If KeyAscii = 27 Then
			Me.txtPesquisa.Text = ""
		End If
		eventArgs.KeyChar = Chr(KeyAscii)
		' The key is written back unchanged, so only a null character is swallowed.
		If KeyAscii = 0 Then
			eventArgs.Handled = True
		End If
	End Sub
#End Region

#Region "Preparação das Datas"
	''' <summary>
	''' Builds DataInicial and DataFinal as zero-padded year-month-day text. For example, month 3
	''' and day 5 give "-03-05" after the year.
	''' </summary>
	Public Sub MontaData()
		'Preparando o MES inicial
		If dtPeriodoInicial.Value.Month < 10 Then
			DataInicial = dtPeriodoInicial.Value.Year & "-0" & dtPeriodoInicial.Value.Month
		Else
			DataInicial = dtPeriodoInicial.Value.Year & "-" & dtPeriodoInicial.Value.Month
		End If
		'preparando o DIA inicial
		If dtPeriodoInicial.Value.Day < 10 Then
			DataInicial = DataInicial & "-0" & dtPeriodoInicial.Value.Day
		Else
			DataInicial = DataInicial & "-" & dtPeriodoInicial.Value.Day
		End If
		'Preparando o MES final
		If dtPeriodoFinal.Value.Month < 10 Then
			DataFinal = dtPeriodoFinal.Value.Year & "-0" & dtPeriodoFinal.Value.Month
		Else
			DataFinal = dtPeriodoFinal.Value.Year & "-" & dtPeriodoFinal.Value.Month
		End If

		'preparando o DIA final
		If dtPeriodoFinal.Value.Day < 10 Then
			DataFinal = DataFinal & "-0" & dtPeriodoFinal.Value.Day
		Else
			DataFinal = DataFinal & "-" & dtPeriodoFinal.Value.Day
		End If
	End Sub

	Private Sub dtInicio_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtPeriodoInicial.ValueChanged
		' Shows the arrow again in case an earlier invalid period hid it.
		imgSetaEsquerda1.Visible = True
		'MÊS
		If dtPeriodoInicial.Value.Month < 10 Then
			yParticipa_MesInicial1 = "0" & dtPeriodoInicial.Value.Month
		Else
			yParticipa_MesInicial1 = dtPeriodoInicial.Value.Month.ToString()
		End If

		If dtPeriodoInicial.Value.Month = 1 Then
			yParticipa_MesInicial2 = "Janeiro"
		ElseIf dtPeriodoInicial.Value.Month = 2 Then
			yParticipa_MesInicial2 = "Fevereiro"
		ElseIf dtPeriodoInicial.Value.Month = 3 Then
			yParticipa_MesInicial2 = "Março"
		ElseIf dtPeriodoInicial.Value.Month = 4 Then
			yParticipa_MesInicial2 = "Abril"
		ElseIf dtPeriodoInicial.Value.Month = 5 Then
			yParticipa_MesInicial2 = "Maio"
		ElseIf dtPeriodoInicial.Value.Month = 6 Then
			yParticipa_MesInicial2 = "Junho"
		ElseIf dtPeriodoInicial.Value.Month = 7 Then
			yParticipa_MesInicial2 = "Julho"
		ElseIf dtPeriodoInicial.Value.Month = 8 Then
			yParticipa_MesInicial2 = "Agosto"
		ElseIf dtPeriodoInicial.Value.Month = 9 Then
			yParticipa_MesInicial2 = "Setembro"
		ElseIf dtPeriodoInicial.Value.Month = 10 Then
			yParticipa_MesInicial2 = "Outubro"
		ElseIf dtPeriodoInicial.Value.Month = 11 Then
			yParticipa_MesInicial2 = "Novembro"
		ElseIf dtPeriodoInicial.Value.Month = 12 Then
			yParticipa_MesInicial2 = "Dezembro"
		End If
		'DIA
		If dtPeriodoInicial.Value.Day < 10 Then
			yParticipa_DiaInicial1 = "0" & dtPeriodoInicial.Value.Day
		Else
			yParticipa_DiaInicial1 = dtPeriodoInicial.Value.Day.ToString()
		End If
		'ANO
		yParticipa_AnoInicial1 = dtPeriodoInicial.Value.Year

	End Sub

	Private Sub dtFinal_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtPeriodoFinal.ValueChanged
		imgSetaEsquerda1.Visible = True
		'MÊS
		If dtPeriodoFinal.Value.Month < 10 Then
			yParticipa_MesFinal1 = "0" & dtPeriodoFinal.Value.Month
		Else
			yParticipa_MesFinal1 = dtPeriodoFinal.Value.Month.ToString()
		End If
		' The final month name comes from Utils.RetornaMesDeNumero, while the start picker uses
		' its own chain of names.
		yParticipa_MesFinal2 = Utils.RetornaMesDeNumero(dtPeriodoFinal.Value.Month)
		'DIA
		If dtPeriodoFinal.Value.Day < 10 Then
			yParticipa_DiaFinal1 = "0" & dtPeriodoFinal.Value.Day
		Else
			yParticipa_DiaFinal1 = dtPeriodoFinal.Value.Day.ToString()
		End If
		'ANO
		yParticipa_AnoFinal1 = dtPeriodoFinal.Value.Year
	End Sub
#End Region


    ''' <summary>
    ''' Lists the values of the chosen dimension sold in the period, under the base filters and, in
    ''' the second row, the extra ones; the period is locked from then on.
    ''' </summary>
    Private Async Function PreencheListaAsync(ByVal coluna As eTipoColuna) As Task
        ' The search box and list are reset and enabled before validation, so this happens even
        ' when the period turns out to be invalid.
        LimpaLista()
        txtPesquisa.Text = ""
        txtPesquisa.Enabled = True
        List1.Enabled = True

        ' The reset is required because Consiste_Parametros only ever sets the flag to 1.
        yParticipa_Prossegue = 0 : Consiste_Parametros()
        If yParticipa_Prossegue = 0 Then
            ' Locking the pickers keeps the loaded list tied to the period it was queried with.
            dtPeriodoInicial.Enabled = False
            dtPeriodoFinal.Enabled = False
            MontaData()

            imgSetaEsquerda1.Visible = False
            imgSetaAbaixo1.Visible = True
            imagemAguarde.Visible = True
            Try
                ' The query uses both filter lists, the selected types, the requested column and
                ' the pickers' dates.
                ListaValores = Await Pesquisa.RetornaListaAsync(Banco, Filtros, coluna, Tipos, dtPeriodoInicial.Value, dtPeriodoFinal.Value, Filtros2, Nothing)
            Catch ex As Exception
                ' On failure the warning gets the wait image and pickers to restore, and the
                ' method returns before binding or showing help.
                AvisaFalhaAoCarregarLista(ex, imagemAguarde, dtPeriodoInicial, dtPeriodoFinal)
                Return
            End Try
            List1.DataSource = ListaValores
            imagemAguarde.Visible = False

            Help_Participa(Filtros, Filtros2, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
        End If
    End Function

    ''' <summary>
    ''' Shows the help step that matches the screen's state, as Help_Movimentos does.
    ''' </summary>
    Private Sub Help_Participa(filtros1 As List(Of Filtro), filtros2 As List(Of Filtro), dataInicial As Date, dataFinal As Date)
        Dim passo As Participacao.PassoAjudaParticipacao
        ' Checks run in order, so the first match wins. No first filter gives the initial page.
        ' Then an empty first list with no second filter gives the locked-dates page.
        If ParticipacaoUltimoFiltro1 = 0 Then
            passo = Participacao.PassoAjudaParticipacao.TelaInicial
        ElseIf filtros1.Count = 0 And ParticipacaoUltimoFiltro2 = 0 Then
            passo = Participacao.PassoAjudaParticipacao.DataBloqueadas
        ElseIf ParticipacaoUltimoFiltro2 = 0 Then
            passo = Participacao.PassoAjudaParticipacao.FiltrosPrimariosSelecionados
        ElseIf filtros2.Count = 0 Then
            passo = Participacao.PassoAjudaParticipacao.FiltrosSecundariosIniciados
        Else
            passo = Participacao.PassoAjudaParticipacao.FiltrosSecundariosSelecionados
        End If
        ' A missing second filter list is passed on as an empty list.
        NetControl1.Navigate(Participacao.RetornaHtmlHelp(passo, dataInicial, dataFinal, filtros1, If(filtros2, New List(Of Filtro)), ModuloGlobal.Tipos))
    End Sub

End Class

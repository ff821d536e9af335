' Builds the data for a two-series comparison chart when the generate button is clicked. The same
' period query runs once with Filtros and once with Filtros2, and each result set is copied into
' its own group of shared arrays (Primeiro and Segundo): display labels, numeric date keys and six
' measures. When the start and end pickers fall in the same year and month, the rows are per day;
' otherwise they are per month. Running totals over both series decide which measure types are
' offered in frmComparacaoResultado.cmbTipo. The chart is then generated and that form opened
' through frmIndex, unless neither query returned rows or no measure qualifies.
Option Compare Text

Imports Cyreren.Analises.Model

Friend Partial Class frmComparacaoFiltro
    Inherits Form

#Region "Sub e Function"

    Private Sub botaoGerar_Click(sender As System.Object, e As EventArgs) Handles botaoGerar.ClickBotao
        ' Switches the shell into result mode before any data is read: the back menu becomes
        ' visible, the current-form marker is set, and the result form's list button is enabled
        ' while its chart button is disabled.
        frmIndex.menuVoltar.Visible = True
        FormularioAtual = "frmGrafico4G"
        Barra1.Visible = True
        Barra1.Value = 30
        frmComparacaoResultado.imgGrafico.Enabled = False
        frmComparacaoResultado.imgLista.Enabled = True
        ' Lets the message loop repaint the progress bar and menu changes before the two queries
        ' block the UI thread.
        Application.DoEvents()
        TelaResultadoComparacaoVisivel = True

        xGrfLst4 = "1"
        ' The caption is built from the shared yCompara_* day, month and year variables, not from
        ' the date pickers, so those variables must already hold the period when this runs.
        xDescricaoGrafico44b = "Período de " & yCompara_DiaInicial1 & "/" & yCompara_MesInicial2 & "/" & yCompara_AnoInicial1 & "  a  " & yCompara_DiaFinal1 & "/" & yCompara_MesFinal2 & "/" & yCompara_AnoFinal1

        LimpaLista()

        Barra1.Visible = True
        Barra1.Value = 5

        ' These six sums are reset here and then accumulate across both queries. They are read
        ' only when cmbTipo is filled, so a series whose totals are zero in both results is not
        ' offered.
        yCompara_FazGrafValor = 0
        yCompara_FazGrafRentab = 0
        yCompara_FazGrafQuant = 0
        yCompara_FazGrafQuantLT = 0
        yCompara_FazGrafQuantKG = 0
        yCompara_FazGrafQuantMT = 0

        Dim xMesAux As String = ""
        Dim xDiaAux As String = ""
        yCompara_Contador = 0

        ' Both queries use the same two picker dates and differ only in the filter set, so the two
        ' series cover the same time axis and can be compared point by point.
        Dim Comando As String = Cyreren.Analises.Model.Pesquisas.Comparacao.RetornaQueryPesquisa(Me.dtPeriodoInicial.Value, Me.dtPeriodoFinal.Value, Me.Filtros)

        Dim Rst As IDataReader

        Dim xAno As String
        Dim xMes As String
        Dim xDia As String
        Dim xValor As String
        Dim xRentab As String
        Dim xQuant As String
        Dim xQuantLT As String
        Dim xQuantKG As String
        Dim xQuantMT As String

        Rst = Banco.RetornarLeitor(Comando)

        ' Each array has an upper bound of 999999. Because slot 0 is never written, at most 999999
        ' rows per query fit before the index runs past the end. The arrays are trimmed after the
        ' loop.
        ComparacaoPrimeiroDataNumerico = New Integer(999999) {}
        ComparacaoPrimeiroDataTexto = New String(999999) {}
        ComparacaoPrimeiroValorTotal = New Double(999999) {}
        ComparacaoPrimeiroRentabilidadeTotal = New Double(999999) {}
        ComparacaoPrimeiroQuantidadeTotal = New Double(999999) {}
        ComparacaoPrimeiroLitrosTotal = New Double(999999) {}
        ComparacaoPrimeiroQuilosTotal = New Double(999999) {}
        ComparacaoPrimeiroMetrosTotal = New Double(999999) {}
        ' Try/Finally guarantees the reader is closed even when a field conversion inside the loop
        ' throws. The reader variable is reused for the second query.
        Try
        Do While Rst.Read() = True

            ' Same year and month means a single-month period. The query is then expected to
            ' return a "dia" column and each row is one day. Otherwise rows are per month and the
            ' day is left blank.
            If Me.dtPeriodoInicial.Value.Year = Me.dtPeriodoFinal.Value.Year And Me.dtPeriodoInicial.Value.Month = Me.dtPeriodoFinal.Value.Month Then
                xAno = Rst("ano").ToString()
                xMes = Rst("mes").ToString()
                xDia = Rst("dia").ToString()
                xValor = Rst("valor").ToString()
                xRentab = Rst("rentab").ToString()
                xQuant = Rst("quantidade").ToString()
                xQuantLT = Rst("litros").ToString()
                xQuantKG = Rst("quilos").ToString()
                xQuantMT = Rst("metros").ToString()
            Else
                xAno = Rst("ano").ToString()
                xMes = Rst("mes").ToString()
                xDia = ""
                xValor = Rst("valor").ToString()
                xRentab = Rst("rentab").ToString()
                xQuant = Rst("quantidade").ToString()
                xQuantLT = Rst("litros").ToString()
                xQuantKG = Rst("quilos").ToString()
                xQuantMT = Rst("metros").ToString()
            End If

            ' The measures arrive as invariant-style text with a dot decimal point. They are later
            ' stored into Double arrays and summed through implicit conversion, which follows the
            ' current culture, so the dot is swapped for the comma decimal separator.
            xValor = Replace(xValor, ".", ",")
            xRentab = Replace(xRentab, ".", ",")
            xQuant = Replace(xQuant, ".", ",")
            xQuantLT = Replace(xQuantLT, ".", ",")
            xQuantKG = Replace(xQuantKG, ".", ",")
            xQuantMT = Replace(xQuantMT, ".", ",")

            ' The counter is incremented before the values are stored, so the first row lands at
            ' index 1 and index 0 keeps its default value. Consumers must start at 1 and treat the
            ' upper bound as the row count.
            yCompara_Contador = yCompara_Contador + 1

            If Me.dtPeriodoInicial.Value.Year = Me.dtPeriodoFinal.Value.Year And Me.dtPeriodoInicial.Value.Month = Me.dtPeriodoFinal.Value.Month Then
                ' xDia is a string compared with an integer, so VB converts it to a number first.
                ' Day "7" becomes "07", while "15" stays as is.
                If xDia < 10 Then
                    xDiaAux = "0" & xDia
                Else
                    xDiaAux = xDia
                End If
            End If

            ' Month is zero-padded so the numeric key sorts correctly: "3" becomes "03", while
            ' "11" stays "11".
            If CInt(xMes) < 10 Then
                xMesAux = "0" & CInt(xMes)
            Else
                xMesAux = xMes
            End If


            '------------------------BuscaPrimeiraComparacao

            ComparacaoPrimeiroValorTotal(yCompara_Contador) = xValor
            ' Assigning the comma-formatted strings to the Double arrays converts them implicitly.
            ' A value that does not parse in the current culture throws here, and the Finally
            ' still closes the reader.
            ComparacaoPrimeiroRentabilidadeTotal(yCompara_Contador) = xRentab
            ComparacaoPrimeiroQuantidadeTotal(yCompara_Contador) = xQuant
            ComparacaoPrimeiroLitrosTotal(yCompara_Contador) = xQuantLT
            ComparacaoPrimeiroQuilosTotal(yCompara_Contador) = xQuantKG
            ComparacaoPrimeiroMetrosTotal(yCompara_Contador) = xQuantMT

            If Me.dtPeriodoInicial.Value.Year = Me.dtPeriodoFinal.Value.Year And Me.dtPeriodoInicial.Value.Month = Me.dtPeriodoFinal.Value.Month Then
                ' The day key is year, month and day concatenated as text and converted to
                ' Integer. For example, month "3" and day "7" give the year followed by "0307".
                ' xDiaAux is only refreshed in this same-month branch.
                ComparacaoPrimeiroDataNumerico(yCompara_Contador) = xAno & xMesAux & xDiaAux
                ' The comparisons are numeric, so "1" and "01" both match. A month outside 1–12
                ' leaves the label as Nothing. Labels are day first for daily rows, as in "7/mar".
                If xMes = 1 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = xDia & "/jan"
                ElseIf xMes = 2 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = xDia & "/fev"
                ElseIf xMes = 3 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = xDia & "/mar"
                ElseIf xMes = 4 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = xDia & "/abr"
                ElseIf xMes = 5 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = xDia & "/mai"
                ElseIf xMes = 6 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = xDia & "/jun"
                ElseIf xMes = 7 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = xDia & "/jul"
                ElseIf xMes = 8 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = xDia & "/ago"
                ElseIf xMes = 9 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = xDia & "/set"
                ElseIf xMes = 10 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = xDia & "/out"
                ElseIf xMes = 11 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = xDia & "/nov"
                ElseIf xMes = 12 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = xDia & "/dez"
                End If
            Else
                ' Monthly rows get a year-plus-month key (year followed by "03" for March) and a
                ' "mmm/year" label, so points from different years stay distinct.
                ComparacaoPrimeiroDataNumerico(yCompara_Contador) = xAno & xMesAux
                If xMes = 1 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = "jan/" & xAno
                ElseIf xMes = 2 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = "fev/" & xAno
                ElseIf xMes = 3 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = "mar/" & xAno
                ElseIf xMes = 4 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = "abr/" & xAno
                ElseIf xMes = 5 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = "mai/" & xAno
                ElseIf xMes = 6 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = "jun/" & xAno
                ElseIf xMes = 7 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = "jul/" & xAno
                ElseIf xMes = 8 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = "ago/" & xAno
                ElseIf xMes = 9 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = "set/" & xAno
                ElseIf xMes = 10 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = "out/" & xAno
                ElseIf xMes = 11 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = "nov/" & xAno
                ElseIf xMes = 12 Then
                    ComparacaoPrimeiroDataTexto(yCompara_Contador) = "dez/" & xAno
                End If
            End If

            'somente para ver se será gerado o gráfico

            yCompara_FazGrafValor = yCompara_FazGrafValor + xValor
            ' The totals are summed from the same comma strings through implicit conversion and
            ' are never displayed. Only whether each sum is non-zero matters later.
            yCompara_FazGrafRentab = yCompara_FazGrafRentab + xRentab
            yCompara_FazGrafQuant = yCompara_FazGrafQuant + xQuant
            yCompara_FazGrafQuantLT = yCompara_FazGrafQuantLT + xQuantLT
            yCompara_FazGrafQuantKG = yCompara_FazGrafQuantKG + xQuantKG
            yCompara_FazGrafQuantMT = yCompara_FazGrafQuantMT + xQuantMT

        Loop
        Finally
            Rst.Close()
        End Try

        ' Trims each array so its upper bound equals the number of rows read. With zero rows, only
        ' the unused slot 0 remains.
        ReDim Preserve ComparacaoPrimeiroDataNumerico(yCompara_Contador)
        ReDim Preserve ComparacaoPrimeiroDataTexto(yCompara_Contador)
        ReDim Preserve ComparacaoPrimeiroValorTotal(yCompara_Contador)
        ReDim Preserve ComparacaoPrimeiroRentabilidadeTotal(yCompara_Contador)
        ReDim Preserve ComparacaoPrimeiroQuantidadeTotal(yCompara_Contador)
        ReDim Preserve ComparacaoPrimeiroLitrosTotal(yCompara_Contador)
        ReDim Preserve ComparacaoPrimeiroQuilosTotal(yCompara_Contador)
        ReDim Preserve ComparacaoPrimeiroMetrosTotal(yCompara_Contador)

        Barra1.Value = 20

        ' The second series gets its own counter and arrays but keeps adding into the same
        ' yCompara_FazGraf* totals, which deliberately span both queries.
        yCompara_Contador2 = 0

        'comparacao
        ComparacaoSegundoDataNumerico = New Integer(999999) {}
        ComparacaoSegundoDataTexto = New String(999999) {}
        ComparacaoSegundoValorTotal = New Double(999999) {}
        ComparacaoSegundoRentabilidadeTotal = New Double(999999) {}
        ComparacaoSegundoQuantidadeTotal = New Double(999999) {}
        ComparacaoSegundoLitrosTotal = New Double(999999) {}
        ComparacaoSegundoQuilosTotal = New Double(999999) {}
        ComparacaoSegundoMetrosTotal = New Double(999999) {}

        ' Same dates as the first query but with Filtros2. The first reader was already closed in
        ' its Finally block, so the variable can be reused.
        Comando = Cyreren.Analises.Model.Pesquisas.Comparacao.RetornaQueryPesquisa(Me.dtPeriodoInicial.Value, Me.dtPeriodoFinal.Value, Me.Filtros2)

        Rst = Banco.RetornarLeitor(Comando)
        Try
        Do While Rst.Read() = True

            If Me.dtPeriodoInicial.Value.Year = Me.dtPeriodoFinal.Value.Year And Me.dtPeriodoInicial.Value.Month = Me.dtPeriodoFinal.Value.Month Then
                xAno = Rst("ano").ToString()
                xMes = Rst("mes").ToString()
                xDia = Rst("dia").ToString()
                xValor = Rst("valor").ToString()
                xRentab = Rst("rentab").ToString()
                xQuant = Rst("quantidade").ToString()
                xQuantLT = Rst("litros").ToString()
                xQuantKG = Rst("quilos").ToString()
                xQuantMT = Rst("metros").ToString()
            Else
                xAno = Rst("ano").ToString()
                xMes = Rst("mes").ToString()
                xDia = ""
                xValor = Rst("valor").ToString()
                xRentab = Rst("rentab").ToString()
                xQuant = Rst("quantidade").ToString()
                xQuantLT = Rst("litros").ToString()
                xQuantKG = Rst("quilos").ToString()
                xQuantMT = Rst("metros").ToString()
            End If

            xValor = Replace(xValor, ".", ",")
            xRentab = Replace(xRentab, ".", ",")
            xQuant = Replace(xQuant, ".", ",")
            xQuantLT = Replace(xQuantLT, ".", ",")
            xQuantKG = Replace(xQuantKG, ".", ",")
            xQuantMT = Replace(xQuantMT, ".", ",")

            ' This loop repeats the first one step for step: same column reads, decimal swap,
            ' padding and labels. It writes into the Segundo arrays with its own 1-based counter.
            yCompara_Contador2 = yCompara_Contador2 + 1

            If Me.dtPeriodoInicial.Value.Year = Me.dtPeriodoFinal.Value.Year And Me.dtPeriodoInicial.Value.Month = Me.dtPeriodoFinal.Value.Month Then
                If xDia < 10 Then
                    xDiaAux = "0" & xDia
                Else
                    xDiaAux = xDia
                End If
            End If

            If CInt(xMes) < 10 Then
                xMesAux = "0" & CInt(xMes)
            Else
                xMesAux = xMes
            End If

            ComparacaoSegundoValorTotal(yCompara_Contador2) = xValor
            ComparacaoSegundoRentabilidadeTotal(yCompara_Contador2) = xRentab
            ComparacaoSegundoQuantidadeTotal(yCompara_Contador2) = xQuant
            ComparacaoSegundoLitrosTotal(yCompara_Contador2) = xQuantLT
            ComparacaoSegundoQuilosTotal(yCompara_Contador2) = xQuantKG
            ComparacaoSegundoMetrosTotal(yCompara_Contador2) = xQuantMT

            If Me.dtPeriodoInicial.Value.Year = Me.dtPeriodoFinal.Value.Year And Me.dtPeriodoInicial.Value.Month = Me.dtPeriodoFinal.Value.Month Then
                ' Same key and label rules as the first series. Both series follow the
                ' picker-based daily or monthly choice, so their keys share one format and can be
                ' matched.
                ComparacaoSegundoDataNumerico(yCompara_Contador2) = xAno & xMesAux & xDiaAux
                If xMes = 1 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = xDia & "/jan"
                ElseIf xMes = 2 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = xDia & "/fev"
                ElseIf xMes = 3 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = xDia & "/mar"
                ElseIf xMes = 4 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = xDia & "/abr"
                ElseIf xMes = 5 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = xDia & "/mai"
                ElseIf xMes = 6 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = xDia & "/jun"
                ElseIf xMes = 7 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = xDia & "/jul"
                ElseIf xMes = 8 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = xDia & "/ago"
                ElseIf xMes = 9 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = xDia & "/set"
                ElseIf xMes = 10 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = xDia & "/out"
                ElseIf xMes = 11 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = xDia & "/nov"
                ElseIf xMes = 12 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = xDia & "/dez"
                End If
            Else
                ComparacaoSegundoDataNumerico(yCompara_Contador2) = xAno & xMesAux
                If xMes = 1 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = "jan/" & xAno
                ElseIf xMes = 2 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = "fev/" & xAno
                ElseIf xMes = 3 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = "mar/" & xAno
                ElseIf xMes = 4 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = "abr/" & xAno
                ElseIf xMes = 5 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = "mai/" & xAno
                ElseIf xMes = 6 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = "jun/" & xAno
                ElseIf xMes = 7 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = "jul/" & xAno
                ElseIf xMes = 8 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = "ago/" & xAno
                ElseIf xMes = 9 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = "set/" & xAno
                ElseIf xMes = 10 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = "out/" & xAno
                ElseIf xMes = 11 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = "nov/" & xAno
                ElseIf xMes = 12 Then
                    ComparacaoSegundoDataTexto(yCompara_Contador2) = "dez/" & xAno
                End If
            End If

            'somente para ver se será gerado o gráfico
            yCompara_FazGrafValor = yCompara_FazGrafValor + xValor
            yCompara_FazGrafRentab = yCompara_FazGrafRentab + xRentab
            yCompara_FazGrafQuant = yCompara_FazGrafQuant + xQuant
            yCompara_FazGrafQuantLT = yCompara_FazGrafQuantLT + xQuantLT
            yCompara_FazGrafQuantKG = yCompara_FazGrafQuantKG + xQuantKG
            yCompara_FazGrafQuantMT = yCompara_FazGrafQuantMT + xQuantMT

        Loop
        Finally
            Rst.Close()
        End Try

        ' Trims the second series to its row count, just as the first was trimmed, so both arrays
        ' report their own length independently.
        ReDim Preserve ComparacaoSegundoDataNumerico(yCompara_Contador2)
        ReDim Preserve ComparacaoSegundoDataTexto(yCompara_Contador2)
        ReDim Preserve ComparacaoSegundoValorTotal(yCompara_Contador2)
        ReDim Preserve ComparacaoSegundoRentabilidadeTotal(yCompara_Contador2)
        ReDim Preserve ComparacaoSegundoQuantidadeTotal(yCompara_Contador2)
        ReDim Preserve ComparacaoSegundoLitrosTotal(yCompara_Contador2)
        ReDim Preserve ComparacaoSegundoQuilosTotal(yCompara_Contador2)
        ReDim Preserve ComparacaoSegundoMetrosTotal(yCompara_Contador2)

        ' Abandons only when both queries are empty. If just one series has rows, the chart still
        ' proceeds and the empty series keeps only slot 0. This exit also disables the generate
        ' button.
        If yCompara_Contador = 0 And yCompara_Contador2 = 0 Then
            LimpaLista()
            ListaValores.Add(New ItemLista() With {.Check = False, .Valor = "Não existem informações a serem analisadas no período"})
            Barra1.Visible = False
            TelaResultadoComparacaoVisivel = False
            Me.botaoGerar.Ativo = False
            Exit Sub
        End If

        Barra1.Value = 30


        frmComparacaoResultado.cmbTipo.Items.Clear()
        ' Values and profitability also require their permission flags, so a user without rights
        ' never sees those types even when the totals are non-zero. The quantity-based types need
        ' only a non-zero total.
        If yCompara_FazGrafValor <> 0 And PermiteVisualizarValor Then
            frmComparacaoResultado.cmbTipo.Items.Add("Valores")
        End If

        If yCompara_FazGrafRentab <> 0 And PermiteVisualizarRentabilidade Then
            frmComparacaoResultado.cmbTipo.Items.Add("Rentabilidade")
        End If

        If yCompara_FazGrafQuant <> 0 Then
            frmComparacaoResultado.cmbTipo.Items.Add("Quantidades")
        End If

        If yCompara_FazGrafQuantLT <> 0 Then
            frmComparacaoResultado.cmbTipo.Items.Add("Litros")
        End If

        If yCompara_FazGrafQuantKG <> 0 Then
            frmComparacaoResultado.cmbTipo.Items.Add("Quilos")
        End If

        If yCompara_FazGrafQuantMT <> 0 Then
            frmComparacaoResultado.cmbTipo.Items.Add("Metros")
        End If

        ' This needs at least one item in cmbTipo. If every total is zero or not permitted, the
        ' list is empty and the screen is abandoned as for an empty period.
        If frmComparacaoResultado.cmbTipo.Items.Count = 0 Then
            LimpaLista()
            ListaValores.Add(New ItemLista() With {.Check = False, .Valor = "Não existem informações a serem analisadas no período"})
            Barra1.Visible = False
            TelaResultadoComparacaoVisivel = False
            Exit Sub
        End If
        ' Items were added in a fixed order, so the first available type (Valores when it is
        ' present) becomes the initial selection before the chart is drawn.
        frmComparacaoResultado.cmbTipo.SelectedIndex = 0

        ' The chart is generated only after cmbTipo is filled and selected. Its size is derived
        ' from this form's size; an 800×600 form, for example, yields 750×500.
        frmComparacaoResultado.GeraGrafico(Me.Width - 50, Me.Height - 100)

        Barra1.Visible = False

        ' The progress bar is hidden just before this point, and the result form is opened through
        ' frmIndex only when all the checks above have passed.
        frmIndex.AbreFormulario(frmComparacaoResultado)

    End Sub

#End Region

End Class

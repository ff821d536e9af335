Imports ChartDirector

Partial Class frmEvolucaoResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    ''' <summary>
    ''' Builds the comparison chart at largura by altura pixels, then writes the on-screen table and
    ''' the printable report for the kind chosen in cmbTipo. It reads the form-level Inv_* arrays at
    ''' indexes 1 to yInvestiga_Contador. Rows with the same Inv_Escala2 must be adjacent, because
    ''' groups are found by comparing each row with the one before it.
    ''' </summary>
    Public Sub GeraGrafico(ByVal largura As Integer, ByVal altura As Integer)

        ' These four local arrays are indexed by group, not by source row. valuesM takes the
        ' label, valuesM1 the selected period, valuesR1 the previous year and valuesPorc the
        ' percentage. Each starts with a single slot. Only the quantity kinds resize and fill
        ' them, and because they are local, whatever they hold is discarded when the method
        ' returns.
        Dim valuesM(0) As Object
        Dim valuesPorc(0) As Object
        Dim valuesR1(0) As Object
        Dim valuesM1(0) As Object

        ' The bar stays visible for the whole method and is hidden only at the end.
        barraProgresso.Visible = True
        ' Unlike AtualizaGridDetalhado, this method does not call Application.DoEvents between its
        ' progress steps. The values 80, 85, 90 and 95 are set one after another on the UI thread
        ' while the work runs.
        barraProgresso.Value = 80

        ' IndMatriz2 is not declared in this method and walks the source rows of the Inv_* arrays
        ' starting at 1. It is therefore set back to 1 before each of the two passes instead of
        ' relying on whatever value an earlier call or the other pass left in it.
        IndMatriz2 = 1
        ' Counting starts at one group, because the first row always opens a group.
        yInvestiga_Trabalho1Conta = 1
        yInvestiga_Trabalho1Quebra = 0

        ' Quebra always holds the key of the row just before the current one. Priming it with row
        ' 1's own key makes the first comparison in the loop come out equal, so row 1 adds nothing
        ' to a count that already starts at 1.
        yInvestiga_Trabalho1Quebra = Inv_Escala2(IndMatriz2)

        ' Counts runs of equal Inv_Escala2, not distinct values. Keys A, A, B, B, C give 3. Keys
        ' A, B, A also give 3, because A appears in two separate runs. With yInvestiga_Contador at
        ' 0 the loop never runs and the count stays 1, although Inv_Escala2(1) is still read
        ' above.
        While IndMatriz2 <= yInvestiga_Contador
            ' A trace for keys 10, 10, 20, 20, 30: the test is false at rows 1 and 2, true at row
            ' 3 (Conta becomes 2), false at row 4 and true at row 5 (Conta becomes 3). That gives
            ' three groups, and so three table rows later.
            If yInvestiga_Trabalho1Quebra <> Inv_Escala2(IndMatriz2) Then
                yInvestiga_Trabalho1Conta = yInvestiga_Trabalho1Conta + 1
            End If
            ' Quebra moves on every row, not only on a break. Each row is therefore compared with
            ' its direct predecessor, never with the first row of its group, which is what makes
            ' this count runs of equal keys.
            yInvestiga_Trabalho1Quebra = Inv_Escala2(IndMatriz2)
            ' When the loop ends, IndMatriz2 stands at yInvestiga_Contador + 1. The second pass
            ' resets it to 1 before reusing it as the source-row index.
            IndMatriz2 = IndMatriz2 + 1
        End While

        ' Numpoints is the number of groups and sets the row count of the table arrays. The second
        ' pass must reach exactly this many groups, or it writes past their last row.
        Numpoints = yInvestiga_Trabalho1Conta

        ' ReDim without Preserve discards whatever the previous call left in these arrays, so
        ' every cell starts empty. Valores and Rentabilidade use the V/VI and R/RI pairs; every
        ' other caption falls into the Else and uses Values. cmbTipo.Text is compared with the
        ' same six captions here, in the data loops, in the titles and in the table writers. A
        ' caption that matches none of them yields an untitled chart of zeros and no HTML.
        If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
            ' The dimensions run 0..Numpoints by 0..3. Only rows 1..Numpoints and columns 1..3 are
            ' used: label, selected period and previous year.
            ReDim ValuesV(Numpoints, 3)
            ' Both the V pair and the R pair are resized for either of these two kinds. The pair
            ' the current kind does not fill is therefore an empty array of the right size rather
            ' than an older run's rows. FazExcel, in the other part of this class, reads these
            ' arrays over rows 1..yInvestiga_Trabalho1Conta, so what this method stores is also
            ' what the spreadsheet export shows.
            ReDim ValuesVI(Numpoints, 3)
            ReDim ValuesR(Numpoints, 3)
            ReDim ValuesRI(Numpoints, 3)
        Else
            ' Values is resized only for the four quantity kinds. A Valores or Rentabilidade run
            ' leaves it holding whatever the last quantity run stored, sized for that run's group
            ' count.
            ReDim Values(Numpoints, 3)
            ' Only this branch resizes the four local arrays, to 0..group count. For Valores and
            ' Rentabilidade they keep their single slot. That is enough, because only the quantity
            ' table writers index them by i.
            ReDim valuesM1(yInvestiga_Trabalho1Conta)
            ReDim valuesR1(yInvestiga_Trabalho1Conta)
            ReDim valuesPorc(yInvestiga_Trabalho1Conta)
            ReDim valuesM(yInvestiga_Trabalho1Conta)
        End If

        ' Restarts the scan for the second pass. Quebra is primed with the first key, so the first
        ' row stays in group 1 instead of advancing i.
        IndMatriz2 = 1
        yInvestiga_Trabalho1Quebra = Inv_Escala2(IndMatriz2)
        ' i is not declared here, and FazExcel also steps through rows with it, so it is shared
        ' state between the two methods. It starts at 1 so that the first source row lands in
        ' group 1.
        i = 1

        ' 85 marks the point where the data pass and the chart build begin.
        barraProgresso.Value = 85

        ' The license is registered on the static Chart class before the XYChart below is created.
        ' The call is repeated on every call of this method.
        Chart.setLicenseCode("YOUR-CHARTDIRECTOR-LICENSE-CODE")

        ' There is one slot per source row, plus slot 0, which keeps its default value and is
        ' still passed to the chart.
        Dim data0(yInvestiga_Contador) As Double
        ' data0 receives the selected-period series and data1 the comparison series of the current
        ' kind. As Double arrays they start at 0 in every slot, so if no data branch runs, the
        ' chart gets two all-zero series.
        Dim data1(yInvestiga_Contador) As Double
        ' labels has the same bounds as the data arrays. The x axis therefore gets
        ' yInvestiga_Contador + 1 positions, and each series value lines up with the label at the
        ' same index.
        Dim labels(yInvestiga_Contador) As String

        ''*********************************************************************************************************************
        ''Analise das Vendas
        '**********************************************************************************************************************
        If cmbTipo.Text = "Valores" Then
            ' One pass fills two structures at once. The chart arrays are indexed by the source
            ' row IndMatriz2, and the table arrays by the group index i, which moves only when the
            ' key changes.
            While IndMatriz2 <= yInvestiga_Contador

                ' The bar label comes from Inv_Escala21 while the grouping uses Inv_Escala2. The
                ' chart therefore shows one bar pair per source row, while the table below shows
                ' one row per group.
                labels(IndMatriz2) = Inv_Escala21(IndMatriz2)
                ' The chart series take every row's value, zero included, so a zero appears as a
                ' bar of zero height. Unlike the table cells below, a later row here never
                ' inherits an earlier row's value.
                data0(IndMatriz2) = Inv_Valor2(IndMatriz2)
                data1(IndMatriz2) = Inv_Valor21(IndMatriz2)

                ' This must use the same key and the same comparison as the counting loop. If the
                ' two differ, i can pass Numpoints and the assignments below fail with an index
                ' error.
                If Inv_Escala2(IndMatriz2) <> yInvestiga_Trabalho1Quebra Then
                    ' With keys 10, 10, 20, the three rows go to groups 1, 1 and 2. This matches
                    ' the count of 2 from the first pass, so i ends exactly at Numpoints.
                    i = i + 1
                End If

                ' Every row of a group writes this cell, so the group row keeps the label of its
                ' last source row.
                ValuesV(i, 1) = Inv_Escala21(IndMatriz2)
                ' A value is stored only when it is non-zero, so a later zero row in the same
                ' group leaves an earlier value in place. Each column therefore holds the last
                ' non-zero value of its group, not a sum. A cell that no row fills stays empty,
                ' and the table treats it as zero.
                If Inv_Valor2(IndMatriz2) <> 0 Then
                    ' The text copy is scaled to thousands, so 2500 becomes 2.5, and later only
                    ' its emptiness is tested. The unscaled number in ValuesVI is what the table
                    ' prints and totals.
                    ValuesV(i, 2) = CStr(Inv_Valor2(IndMatriz2) / 1000)
                    ' ValuesVI(i, 2) is written under the same test as ValuesV(i, 2). A non-empty
                    ' text cell therefore always has a non-zero number beside it. An empty text
                    ' cell leaves the number at whatever the ReDim above gave it.
                    ValuesVI(i, 2) = Inv_Valor2(IndMatriz2)
                End If
                ' For a group of two rows with previous-year values 500 then 0, column 3 keeps
                ' 500. With 500 then 700 it keeps 700, the last non-zero value.
                If Inv_Valor21(IndMatriz2) <> 0 Then
                    ValuesV(i, 3) = CStr(Inv_Valor21(IndMatriz2) / 1000)
                    ValuesVI(i, 3) = Inv_Valor21(IndMatriz2)
                End If

                yInvestiga_Trabalho1Quebra = Inv_Escala2(IndMatriz2)
                IndMatriz2 = IndMatriz2 + 1

            End While
            ''*********************************************************************************************************************
            ''Analise da rentabilidade
            '**********************************************************************************************************************
        ElseIf cmbTipo.Text = "Rentabilidade" Then
            ' Rentabilidade groups rows exactly as Valores does, with the same key, the same break
            ' test and the same label rule. It fills ValuesR and ValuesRI instead, and its second
            ' chart series is profitability.
            While IndMatriz2 <= yInvestiga_Contador
                labels(IndMatriz2) = Inv_Escala21(IndMatriz2)
                data0(IndMatriz2) = Inv_Valor2(IndMatriz2)
                ' Here data1 holds profitability rather than the previous year, yet the legend
                ' captions stay the same as for the other kinds.
                data1(IndMatriz2) = Inv_Valor22(IndMatriz2)
                If Inv_Escala2(IndMatriz2) <> yInvestiga_Trabalho1Quebra Then
                    i = i + 1
                End If
                ValuesR(i, 1) = Inv_Escala21(IndMatriz2)
                ' Profitability is kept only together with a non-zero sold value. A group with no
                ' sales therefore shows zero profitability in the table, whatever Inv_Valor22
                ' holds.
                If Inv_Valor2(IndMatriz2) <> 0 Then
                    ' Sales and profitability are copied together from the same row, so the
                    ' profitability kept for a group always belongs to the row whose sales were
                    ' kept. For example, rows with (sales 1000, profit 200) then (0, 50) leave
                    ' 1000 and 200, because the second row fails the sales test.
                    ValuesR(i, 2) = CStr(Inv_Valor2(IndMatriz2) / 1000)
                    ValuesR(i, 3) = CStr(Inv_Valor22(IndMatriz2) / 1000)
                    ' FazExcel reads columns 2 and 3 of ValuesRI as sold value and profitability.
                    ' It leaves out groups where both are 0, which here means groups whose rows
                    ' all had zero sales.
                    ValuesRI(i, 2) = Inv_Valor2(IndMatriz2)
                    ValuesRI(i, 3) = Inv_Valor22(IndMatriz2)
                End If
                yInvestiga_Trabalho1Quebra = Inv_Escala2(IndMatriz2)
                IndMatriz2 = IndMatriz2 + 1
            End While
            ''*********************************************************************************************************************
            ''Analise Mix Quantidade
            '**********************************************************************************************************************
        ElseIf cmbTipo.Text = "Quantidades" Then
            ' This follows the same grouping rules as the Valores loop, but both the chart series
            ' and the table cells hold unscaled quantities.
            While IndMatriz2 <= yInvestiga_Contador
                labels(IndMatriz2) = Inv_Escala21(IndMatriz2)
                data0(IndMatriz2) = Inv_Quant2(IndMatriz2)
                data1(IndMatriz2) = Inv_Quant22(IndMatriz2)
                If Inv_Escala2(IndMatriz2) <> yInvestiga_Trabalho1Quebra Then
                    i = i + 1
                End If
                ' Values stores numbers as text via CStr, and the table later converts them back
                ' with an implicit conversion. Both steps follow the current culture, so they must
                ' run under the same one.
                Values(i, 1) = Inv_Escala21(IndMatriz2)
                If Inv_Quant2(IndMatriz2) <> 0 Then
                    ' Unlike ValuesV, this text is not scaled to thousands. The table writers
                    ' below and FazExcel turn this same text back into the number they print and
                    ' total.
                    Values(i, 2) = CStr(Inv_Quant2(IndMatriz2))
                End If
                If Inv_Quant22(IndMatriz2) <> 0 Then
                    ' Column 3 follows the same non-zero rule. Previous-year quantities 4 then 0
                    ' within one group leave 4, and 4 then 6 leave 6.
                    Values(i, 3) = CStr(Inv_Quant22(IndMatriz2))
                End If
                yInvestiga_Trabalho1Quebra = Inv_Escala2(IndMatriz2)
                IndMatriz2 = IndMatriz2 + 1
            End While
            ''*********************************************************************************************************************
            ''Analise Litros
            '**********************************************************************************************************************
        ElseIf cmbTipo.Text = "Litros" Then
            ' Litros repeats the Quantidades loop with the Inv_QuantLT2 and Inv_QuantLT22 arrays.
            ' The same non-zero rule decides which cells of Values get text and which stay empty.
            While IndMatriz2 <= yInvestiga_Contador
                labels(IndMatriz2) = Inv_Escala21(IndMatriz2)
                data0(IndMatriz2) = Inv_QuantLT2(IndMatriz2)
                data1(IndMatriz2) = Inv_QuantLT22(IndMatriz2)
                If Inv_Escala2(IndMatriz2) <> yInvestiga_Trabalho1Quebra Then
                    i = i + 1
                End If
                Values(i, 1) = Inv_Escala21(IndMatriz2)
                If Inv_QuantLT2(IndMatriz2) <> 0 Then
                    Values(i, 2) = CStr(Inv_QuantLT2(IndMatriz2))
                End If
                If Inv_QuantLT22(IndMatriz2) <> 0 Then
                    Values(i, 3) = CStr(Inv_QuantLT22(IndMatriz2))
                End If
                yInvestiga_Trabalho1Quebra = Inv_Escala2(IndMatriz2)
                IndMatriz2 = IndMatriz2 + 1
            End While
            ''*********************************************************************************************************************
            ''Analise kilos
            '**********************************************************************************************************************
        ElseIf cmbTipo.Text = "Quilos" Then
            ' This is the same loop as Litros, reading the Inv_QuantKG2 and Inv_QuantKG22 arrays
            ' into the chart series and into Values.
            While IndMatriz2 <= yInvestiga_Contador
                labels(IndMatriz2) = Inv_Escala21(IndMatriz2)
                data0(IndMatriz2) = Inv_QuantKG2(IndMatriz2)
                data1(IndMatriz2) = Inv_QuantKG22(IndMatriz2)

                If Inv_Escala2(IndMatriz2) <> yInvestiga_Trabalho1Quebra Then
                    i = i + 1
                End If

                Values(i, 1) = Inv_Escala21(IndMatriz2)
                If Inv_QuantKG2(IndMatriz2) <> 0 Then
                    Values(i, 2) = CStr(Inv_QuantKG2(IndMatriz2))
                End If
                If Inv_QuantKG22(IndMatriz2) <> 0 Then
                    Values(i, 3) = CStr(Inv_QuantKG22(IndMatriz2))
                End If

                yInvestiga_Trabalho1Quebra = Inv_Escala2(IndMatriz2)
                IndMatriz2 = IndMatriz2 + 1
            End While
            ''*********************************************************************************************************************
            ''Analise Metros
            '**********************************************************************************************************************
        ElseIf cmbTipo.Text = "Metros" Then
            ' This is the same loop again, reading Inv_QuantMT2 and Inv_QuantMT22. A caption
            ' matching none of the six branches runs no loop at all, so i stays 1 and Values keeps
            ' only the empty cells from the ReDim above.
            While IndMatriz2 <= yInvestiga_Contador
                labels(IndMatriz2) = Inv_Escala21(IndMatriz2)
                data0(IndMatriz2) = Inv_QuantMT2(IndMatriz2)
                data1(IndMatriz2) = Inv_QuantMT22(IndMatriz2)

                If Inv_Escala2(IndMatriz2) <> yInvestiga_Trabalho1Quebra Then
                    i = i + 1
                End If

                Values(i, 1) = Inv_Escala21(IndMatriz2)
                If Inv_QuantMT2(IndMatriz2) <> 0 Then
                    Values(i, 2) = CStr(Inv_QuantMT2(IndMatriz2))
                End If
                If Inv_QuantMT22(IndMatriz2) <> 0 Then
                    Values(i, 3) = CStr(Inv_QuantMT22(IndMatriz2))
                End If

                yInvestiga_Trabalho1Quebra = Inv_Escala2(IndMatriz2)
                IndMatriz2 = IndMatriz2 + 1
            End While
        End If

        ' Every layout number below is an offset from largura and altura. A larger chart therefore
        ' keeps fixed margins and gives all the extra space to the plot area.
        Dim graph As New XYChart(largura, altura)
        ' ChartDirector takes the thousands separator first and the decimal point second, so axis
        ' numbers look like 1.234.567,5.
        graph.setNumberFormat("."c, ","c)
        ' Centres the chart control on the form. For example, a form width of 1000 and largura of
        ' 800 give Left = 100.
        Chart1.Left = (Me.Width - largura) / 2

        Dim textBox As ChartDirector.TextBox
        If cmbTipo.Text = "Valores" Then
            ' Mid returns an empty string when the start lies past the end of the text. These
            ' tests therefore ask whether yInvestiga_ListHelpCampo is at least 291 or at least 151
            ' characters long. The text is cut into pieces covering characters 1–150, 151–290 and
            ' 291–430. Anything past 430 is not shown.
            ' For example, a 200-character text gives two lines: 1–150 and 151–200.
            If Mid(yInvestiga_ListHelpCampo, 291, 140) <> "" Then
                ' With all three slices present, the period line is preceded by a blank line. The
                ' two-slice and one-slice forms below join it with a single line break.
                textBox = graph.addTitle("Evolução das vendas em valores" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & Mid(yInvestiga_ListHelpCampo, 151, 140) & vbLf & Mid(yInvestiga_ListHelpCampo, 291, 140) & vbLf & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
            Else
                If Mid(yInvestiga_ListHelpCampo, 151, 140) <> "" Then
                    ' A 200-character text takes this branch, because Mid from 291 is empty and
                    ' Mid from 151 gives characters 151 to 200. The title then has the caption, a
                    ' blank line, two text lines and the period.
                    textBox = graph.addTitle("Evolução das vendas em valores" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & Mid(yInvestiga_ListHelpCampo, 151, 140) & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
                Else
                    ' With 150 characters or fewer, only the first slice is used. An empty
                    ' yInvestiga_ListHelpCampo still contributes its line, so the caption and the
                    ' period are separated by two empty lines.
                    textBox = graph.addTitle("Evolução das vendas em valores" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
                End If
            End If
            ' textBox is set only inside these branches, so this call must stay inside them.
            ' Outside, a caption matching no branch would leave textBox as Nothing.
            textBox.setMargin2(0, 0, 0, 0)

        ElseIf cmbTipo.Text = "Rentabilidade" Then
            ' Rentabilidade uses the same three-way split on the length of
            ' yInvestiga_ListHelpCampo, with the same spacing as Valores. Only the first line of
            ' the caption changes.
            If Mid(yInvestiga_ListHelpCampo, 291, 140) <> "" Then
                textBox = graph.addTitle("Evolução das vendas em rentabilidade" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & Mid(yInvestiga_ListHelpCampo, 151, 140) & vbLf & Mid(yInvestiga_ListHelpCampo, 291, 140) & vbLf & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
            Else
                If Mid(yInvestiga_ListHelpCampo, 151, 140) <> "" Then
                    textBox = graph.addTitle("Evolução das vendas em rentabilidade" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & Mid(yInvestiga_ListHelpCampo, 151, 140) & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
                Else
                    textBox = graph.addTitle("Evolução das vendas em rentabilidade" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
                End If
            End If
            textBox.setMargin2(0, 0, 0, 0)

        ElseIf cmbTipo.Text = "Quantidades" Then
            ' The four quantity kinds follow the same split on length. They differ from Valores
            ' and Rentabilidade only in the one-slice case, which keeps a blank line before the
            ' period.
            If Mid(yInvestiga_ListHelpCampo, 291, 140) <> "" Then
                textBox = graph.addTitle("Evolução das vendas em quantidades" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & Mid(yInvestiga_ListHelpCampo, 151, 140) & vbLf & Mid(yInvestiga_ListHelpCampo, 291, 140) & vbLf & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
            Else
                If Mid(yInvestiga_ListHelpCampo, 151, 140) <> "" Then
                    textBox = graph.addTitle("Evolução das vendas em quantidades" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & Mid(yInvestiga_ListHelpCampo, 151, 140) & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
                Else
                    ' In the single-line case the quantity kinds put a blank line before the
                    ' description, unlike Valores and Rentabilidade.
                    textBox = graph.addTitle("Evolução das vendas em quantidades" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
                End If
            End If
            textBox.setMargin2(0, 0, 0, 0)
        ElseIf cmbTipo.Text = "Litros" Then
            ' Litros uses the same split and spacing as Quantidades, including the blank line
            ' before the period in the one-slice case.
            If Mid(yInvestiga_ListHelpCampo, 291, 140) <> "" Then
                textBox = graph.addTitle("Evolução das vendas em litros" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & Mid(yInvestiga_ListHelpCampo, 151, 140) & vbLf & Mid(yInvestiga_ListHelpCampo, 291, 140) & vbLf & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
            Else
                If Mid(yInvestiga_ListHelpCampo, 151, 140) <> "" Then
                    textBox = graph.addTitle("Evolução das vendas em litros" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & Mid(yInvestiga_ListHelpCampo, 151, 140) & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
                Else
                    textBox = graph.addTitle("Evolução das vendas em litros" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
                End If
            End If
            textBox.setMargin2(0, 0, 0, 0)
        ElseIf cmbTipo.Text = "Quilos" Then
            ' Quilos uses the same split and spacing as Quantidades and Litros. Only the caption
            ' text differs.
            If Mid(yInvestiga_ListHelpCampo, 291, 140) <> "" Then
                textBox = graph.addTitle("Evolução das vendas em quilos" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & Mid(yInvestiga_ListHelpCampo, 151, 140) & vbLf & Mid(yInvestiga_ListHelpCampo, 291, 140) & vbLf & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
            Else
                If Mid(yInvestiga_ListHelpCampo, 151, 140) <> "" Then
                    textBox = graph.addTitle("Evolução das vendas em quilos" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & Mid(yInvestiga_ListHelpCampo, 151, 140) & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
                Else
                    textBox = graph.addTitle("Evolução das vendas em quilos" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
                End If
            End If
            textBox.setMargin2(0, 0, 0, 0)
        ElseIf cmbTipo.Text = "Metros" Then
            ' Metros is the last of the six captions. A caption matching none of them adds no
            ' title, and textBox stays unset.
            If Mid(yInvestiga_ListHelpCampo, 291, 140) <> "" Then
                textBox = graph.addTitle("Evolução das vendas em metros" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & Mid(yInvestiga_ListHelpCampo, 151, 140) & vbLf & Mid(yInvestiga_ListHelpCampo, 291, 140) & vbLf & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
            Else
                If Mid(yInvestiga_ListHelpCampo, 151, 140) <> "" Then
                    textBox = graph.addTitle("Evolução das vendas em metros" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & Mid(yInvestiga_ListHelpCampo, 151, 140) & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
                Else
                    textBox = graph.addTitle("Evolução das vendas em metros" & vbLf & vbLf & Mid(yInvestiga_ListHelpCampo, 1, 150) & vbLf & vbLf & xDescricaoGrafico11c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
                End If
            End If
            textBox.setMargin2(0, 0, 0, 0)
        End If

        ' The plot starts 70 px from the left and 80 px from the top. It leaves 30 px at the right
        ' and 130 px at the bottom for the axis labels and the legend. For example, an 800 by 600
        ' chart gives a 700 by 390 plot ending at y = 470, with the legend at y = 540.
        graph.setPlotArea(70, 80, largura - 100, altura - 210)
        ' False lays the legend entries side by side rather than stacked. x = 0 puts the box at
        ' the chart's left edge, not aligned with the plot, which starts at x = 70.
        Dim legendObj As LegendBox = graph.addLegend(0, altura - 60, False, "arial.ttf", TAMANHO_FONTE_GRAFICO)
        ' In ChartDirector a colour with FF in the alpha byte is transparent, so the legend has no
        ' background box. The same value removes the bar borders below.
        legendObj.setBackground(&HFF000000)

        ' labels shares its indexes with the data arrays, so slot 0 appears as an unlabelled first
        ' position on the axis.
        graph.xAxis().setLabels(labels)
        ' Shifts the ticks half a slot so they fall between bar groups rather than through them.
        graph.xAxis().setTickOffset(0.5)
        ' After the data loop IndMatriz2 equals yInvestiga_Contador + 1. Twelve rows give 13 and
        ' keep the labels horizontal; thirteen rows give 14 and turn them 90 degrees. If no data
        ' branch ran, IndMatriz2 is still 1 and the labels stay horizontal.
        If IndMatriz2 > 13 Then
            ' At 90 degrees each label takes about one text height of width along the axis. This
            ' lets 13 or more slots share the plot width without their labels running into each
            ' other.
            graph.xAxis().setLabelStyle("arial.ttf", 8).setFontAngle(90)
        Else
            graph.xAxis().setLabelStyle("arial.ttf", 8)
        End If
        ' Both axes use the same 8-point Arial labels. These do not depend on
        ' TAMANHO_FONTE_GRAFICO, which sizes the title and the legend.
        graph.yAxis().setLabelStyle("arial.ttf", 8)

        ' Both axis lines are drawn one pixel wide.
        graph.xAxis().setWidth(1)
        graph.yAxis().setWidth(1)

        ' Side places the data sets next to each other within each slot, and 0 gives the bars no
        ' 3D depth.
        Dim barLayer As BarLayer = graph.addBarLayer2(Chart.Side, 0)
        ' Data sets are drawn and listed in the order they are added. The previous year's bar
        ' therefore sits left of the selected period's bar and comes first in the legend.
        barLayer.addDataSet(data1, ModuloGlobal.COR_GRAFICO_AMARELO_TRANSPARENTE, "Ano anterior à")
        barLayer.addDataSet(data0, ModuloGlobal.COR_GRAFICO_AZUL, "Período selecionado")
        barLayer.setBorderColor(&HFF000000)

        ' A gap of 0.2 leaves a fifth of the slot width between bar groups.
        barLayer.setBarGap(0.2)


        ' Assigning the chart to the viewer lays it out and draws it.
        Chart1.Chart = graph
        ' The image is written under the user's roaming AppData, and only if the html folder
        ' already exists.
        graph.makeChart(Environ("AppData") & "\Cyreren\Análises\html\TelaGrafico1.png")
        ' The image map needs the layout made by drawing the chart, so it must stay after the
        ' lines above. Each bar gets a tooltip built from the series name, the axis label and the
        ' value, such as "Período selecionado Jan: 1234".
        Chart1.ImageMap = graph.getHTMLImageMap("clickable", "", "title='{dataSetName} {xLabel}: {value}'")
        ' i is reused as the group index for the table writers, so it must start again at the
        ' first group.
        i = 1
        ' The table writers of every type use file numbers 1 and 2; numbers left open by an earlier
        ' call that stopped part way are closed first.
        FileClose(1, 2)
        ' Each kind has its own writer below. All of them open file numbers 1 and 2, print their
        ' rows into both, then close both. Valores and Rentabilidade show TelaValores.htm, the
        ' quantity kinds show temp.htm, and every kind rewrites relatorio1.htm, the printable
        ' report.
        If cmbTipo.Text = "Valores" Then

            ' Output mode creates or truncates the file, so each call rewrites the screen table.
            ' File numbers 1 and 2 stay open together until the end of the branch, so they must
            ' differ. FileOpen fails if either number is already open.
            FileOpen(1, Environ("AppData") & "\Cyreren\Análises\html\TelaValores.htm", OpenMode.Output)

            ' Grafico
            PrintLine(1, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
            ' These three tables nest. The last PrintLine of the heading opens the four-column
            ' table that the rows fill, and the closing markup after the total row ends them. Keep
            ' the two in step when changing either.
            PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & " <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            ' The first caption cell names the kind. yInvestiga_ListHelpCampo and the period text
            ' follow it in a smaller font, giving the table the same heading content the chart
            ' title carries.
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Evolução (Valores)</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
            PrintLine(1, "<font size='1' face='verdana'>" & yInvestiga_ListHelpCampo & "</font></strong></font><font size='1' face='verdana'><br>")
            PrintLine(1, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico11c & "</font></td></tr></table></td></tr></table></td></tr><tr>" _
                        & "<td colspan='2'>&nbsp;</td></tr><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            ' These four heading cells match the four cells that every data row and the total row
            ' write.
            PrintLine(1, "<tr><td><font size='1' face='verdana'><strong>Data</strong></font></td>")
            ' The headings use entities such as &iacute;, which render the same whatever encoding
            ' the browser assumes for the file. The title line, by contrast, writes its accented
            ' letters directly.
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Per&iacute;odo selecionado</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Ano anterior</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Evolu&ccedil;&atilde;o</font></strong></td></tr>")

            'Relatorio
            FileOpen(2, Environ("AppData") & "\Cyreren\Análises\html\relatorio1.htm", OpenMode.Output)
            ' The report's heading repeats the screen file's heading line for line. The two files
            ' differ only after the total row.
            PrintLine(2, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
            PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & " <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(2, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Evolução (Valores)</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
            PrintLine(2, "<font size='1' face='verdana'>" & yInvestiga_ListHelpCampo & "</font></strong></font><font size='1' face='verdana'><br>")
            PrintLine(2, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico11c & "</font></td></tr></table></td></tr></table></td></tr><tr>" _
                        & "<td colspan='2'>&nbsp;</td></tr><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(2, "<tr><td><font size='1' face='verdana'><strong>Data</strong></font></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Per&iacute;odo selecionado</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Ano anterior</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Evolu&ccedil;&atilde;o</font></strong></td></tr>")

            ' The totals are form-level and keep their values between calls, so they are cleared
            ' here before summing.
            yInvestiga_TotPeriodo = 0
            ' TotAnterior holds the sum of the previous-year column. Both totals are read after
            ' the loop for the total row and its percentage.
            yInvestiga_TotAnterior = 0

            ' The fixed steps 80, 85, 90 and 95 assume the bar's range covers them.
            ' ProgressBar.Value throws when it is set outside Minimum..Maximum.
            barraProgresso.Value = 90

            ' Writes one table row per group, from 1 to yInvestiga_Trabalho1Conta; source rows are
            ' not listed individually here.
            While i <= yInvestiga_Trabalho1Conta

                ' The List3 fields are form-level, so each one is reset to keep the previous
                ' group's values out of this one.
                yInvestiga_List3Data = ""
                yInvestiga_List3Periodo = 0
                yInvestiga_List3Anterior = 0
                yInvestiga_List3Porcentagem = 0

                yInvestiga_List3Data = ValuesV(i, 1)
                If yInvestiga_MesInicial1 <> yInvestiga_MesFinal1 Or yInvestiga_AnoInicial1 <> yInvestiga_AnoFinal1 Then
                    yInvestiga_List3Data = ValuesV(i, 1)
                End If
                ' The scaled text cell only signals that a value exists; the number used comes
                ' unscaled from ValuesVI.
                If ValuesV(i, 2) <> "" Then
                    yInvestiga_List3Periodo = ValuesVI(i, 2)
                End If
                If ValuesV(i, 3) <> "" Then
                    ' An empty previous-year cell leaves List3Anterior at the 0 set at the top of
                    ' the loop. That routes the row into one of the zero cases below.
                    yInvestiga_List3Anterior = ValuesVI(i, 3)
                End If

                ' Order matters here. The special cases come first, and the ratio below overwrites
                ' them only when both values are non-zero. A zero selected period gives -100 even
                ' when both values are zero; a zero previous year alone gives 100. For example,
                ' 1200 against 1000 gives 1200 * 100 / 1000 - 100 = 20, and 800 against 1000 gives
                ' -20.
                If yInvestiga_List3Periodo = 0 Then
                    yInvestiga_List3Porcentagem = -100
                ElseIf yInvestiga_List3Anterior = 0 Then
                    yInvestiga_List3Porcentagem = 100
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior <> 0 Then
                    ' The ratio is stored as Decimal. 1200 against 1000 stores 20, and 1000
                    ' against 1200 stores about -16.67, which is below zero and so is later
                    ' printed in red.
                    yInvestiga_List3Porcentagem = Convert.ToDecimal(yInvestiga_List3Periodo * 100 / yInvestiga_List3Anterior - 100)
                End If


                ' The four blocks below cover the four zero/non-zero combinations. Each group
                ' therefore prints exactly one row of four cells in each file.
                If yInvestiga_List3Periodo = 0 And yInvestiga_List3Anterior <> 0 Then
                    ' Every data row starts with a 200-pixel label cell holding the group's label
                    ' as stored in ValuesV column 1.
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    ' Zero is written literally because "###,###,###.00" would render it with no
                    ' integer digit, as .00 with the culture's decimal sign.
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ 0</font></td>")
                    ' Separators follow the current culture: 1234567.8 prints as 1,234,567.80 with
                    ' English settings and as 1.234.567,80 with Brazilian ones.
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(yInvestiga_List3Anterior, "###,###,###.00") & "</font></td>")
                    ' The report gets the same three cells. This block and the three below it
                    ' write the screen row and the report row in step, so both files list the same
                    ' groups in the same order.
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ 0</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(yInvestiga_List3Anterior, "###,###,###.00") & "</font></td>")
                    ' When either side is zero, the Valores table shows a dash in place of the
                    ' ±100 held in List3Porcentagem.
                    If yInvestiga_List3Porcentagem < 0 Then
                        ' In this block List3Periodo is 0, so List3Porcentagem was set to -100.
                        ' Only this red dash is written; the Else below is not reached.
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>-</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior = 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    ' A non-zero selected period with no previous year puts the amount in the
                    ' second cell and a literal R$ 0 in the third.
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(yInvestiga_List3Periodo, "###,###,###.00") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ 0</font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(yInvestiga_List3Periodo, "###,###,###.00") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ 0</font></td>")
                    ' Here List3Periodo is non-zero and List3Anterior is 0, so the percentage is
                    ' +100. The plain dash in the Else is the one written.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo = 0 And yInvestiga_List3Anterior = 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ 0</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ 0</font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ 0</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ 0</font></td>")
                    ' Both values are 0, so the first test set -100 and the red dash is written. A
                    ' group with no data in either period therefore shows a red dash.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior <> 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    ' Both amounts use the two-decimal currency format, so 1234.5 prints as R$
                    ' 1,234.50 under English settings.
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(yInvestiga_List3Periodo, "###,###,###.00") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(yInvestiga_List3Anterior, "###,###,###.00") & "</font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(yInvestiga_List3Periodo, "###,###,###.00") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(yInvestiga_List3Anterior, "###,###,###.00") & "</font></td>")
                    ' The colour follows the sign of the stored ratio. 800 against 1000 (-20) is
                    ' red; 1200 against 1000 (20) and 1000 against 1000 (0) are not.
                    If yInvestiga_List3Porcentagem < 0 Then
                        ' "###,###.##" prints up to two decimals and drops trailing zeros: -12.345
                        ' prints as -12.35 and 20 prints as 20. A change of exactly zero formats
                        ' as an empty string, which leaves only the % sign.
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    End If
                End If

                ' The totals add the unscaled group values, so rows shown with a dash still count.
                yInvestiga_TotPeriodo = yInvestiga_TotPeriodo + yInvestiga_List3Periodo
                yInvestiga_TotAnterior = yInvestiga_TotAnterior + yInvestiga_List3Anterior
                ' After the last group, i is one past yInvestiga_Trabalho1Conta, which ends the
                ' loop. It is set back to 1 before the table writer on the next call.
                i = i + 1

            End While

            ' 95 marks the step where the total percentage and the total rows are written.
            barraProgresso.Value = 95

            ' The total percentage comes from the totals, not from an average of the row
            ' percentages. For example, rows of 100 against 50 (+100%) and 100 against 150
            ' (-33.33%) total 200 against 200, which gives 0%.
            If yInvestiga_TotPeriodo = 0 Then
                yInvestiga_List3Porcentagem = -100
            ElseIf yInvestiga_TotAnterior = 0 Then
                yInvestiga_List3Porcentagem = 100
            End If
            If yInvestiga_TotPeriodo <> 0 And yInvestiga_TotAnterior <> 0 Then
                yInvestiga_List3Porcentagem = Convert.ToDecimal(yInvestiga_TotPeriodo * 100 / yInvestiga_TotAnterior - 100)
            End If

            ' This total row goes to the screen file; the report's total row is written after
            ' navigation.
            PrintLine(1, "<tr><td><b><font size='1' face='verdana'>" + "Total" + "</b></font></td>")
            ' Unlike the row cells, a zero total is not written as a literal. With this format it
            ' shows R$ followed by .00 with the culture's decimal sign.
            PrintLine(1, "<td><b><font size='1' face='verdana'>R$ " & Format(yInvestiga_TotPeriodo, "###,###,###.00") & "</b></font></td>")
            PrintLine(1, "<td><b><font size='1' face='verdana'>R$ " & Format(yInvestiga_TotAnterior, "###,###,###.00") & "</b></font></td>")
            If yInvestiga_List3Porcentagem < 0 Then
                PrintLine(1, "<td><b><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</b></font></b></td></tr>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</b></font></td></tr>")
            End If
            ' Closes the screen file's markup. The report file stays open for its own total row
            ' and footer.
            PrintLine(1, "<td width='20'>&nbsp;</td></tr></table></body></html>")
            FileClose(1)

            ' Navigate only after FileClose(1), so the browser reads the finished file.
            netControl1.Navigate(New Uri(Environ("AppData") & "\Cyreren\Análises\html\TelaValores.htm"))

            ' Relatorio

            PrintLine(2, "<tr><td><b><font size='1' face='verdana'>" + "Total" + "</font></b></td>")
            ' The report total repeats the screen total's figures. List3Porcentagem still holds
            ' the total percentage computed before the screen's total row.
            PrintLine(2, "<td><b><font size='1' face='verdana'>R$ " & Format(yInvestiga_TotPeriodo, "###,###,###.00") & "</font></b></td>")
            PrintLine(2, "<td><b><font size='1' face='verdana'>R$ " & Format(yInvestiga_TotAnterior, "###,###,###.00") & "</font></b></td>")
            If yInvestiga_List3Porcentagem < 0 Then
                PrintLine(2, "<td><b><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
            Else
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
            End If
            ' Only the report file gets this footer and the user name line; the screen table ends
            ' at the total row.
            PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr><tr>" _
                        & " <td><div align='right'><font color='#666666' size='1' face='verdana'>Relat&oacute;rio gerado pelo Cyreren Análises - </font><font size='1' face='verdana'><a href='http://www.cyreren.example' target='_blank'>www.cyreren.example</a></font></div></td>")
            ' The user name goes on its own right-aligned line after the report footer. An empty
            ' xNomeUsuario still writes the row, with nothing in it.
            PrintLine(2, "<tr><td><div align='right'><font color='#666666' size='1' face='verdana'>" & xNomeUsuario & "</td></tr>")
            ' The report's markup is closed only after the footer and user name lines, so the
            ' report ends with those two lines below its table.
            PrintLine(2, "<td width='20'>&nbsp;</td></tr></table></body></html>")

            FileClose(1)
            ' Closing file 2 finishes the report. After this both file numbers are free for the
            ' next call's FileOpen.
            FileClose(2)

        ElseIf cmbTipo.Text = "Rentabilidade" Then

            ' Rentabilidade writes the same TelaValores.htm as Valores, so whichever of the two
            ' ran last owns that file.
            FileOpen(1, Environ("AppData") & "\Cyreren\Análises\html\TelaValores.htm", OpenMode.Output)

            ' Grafico
            PrintLine(1, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
            PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & " <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Evolução (Rentabilidade)</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
            PrintLine(1, "<font size='1' face='verdana'>" & yInvestiga_ListHelpCampo & "</font></strong></font><font size='1' face='verdana'><br>")
            PrintLine(1, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico11c & "</font></td></tr></table></td></tr></table></td></tr><tr>" _
                        & "<td colspan='2'>&nbsp;</td></tr><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(1, "<tr><td><font size='1' face='verdana'><strong>Data</strong></font></td>")
            ' Rentabilidade uses different columns: sold value, profitability and margin for the
            ' selected period, with no previous-year comparison.
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Valor Vendido</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td>")
            ' The fourth heading is the margin column, matching the margin percentage that every
            ' printed row and the total row end with.
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Margem</strong></td></tr>")

            ' Relatorio
            FileOpen(2, Environ("AppData") & "\Cyreren\Análises\html\relatorio1.htm", OpenMode.Output)
            PrintLine(2, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
            PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & " <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(2, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Evolução (Rentabilidade)</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
            PrintLine(2, "<font size='1' face='verdana'>" & yInvestiga_ListHelpCampo & "</font></strong></font><font size='1' face='verdana'><br>")
            PrintLine(2, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico11c & "</font></td></tr></table></td></tr></table></td></tr><tr>" _
                        & "<td colspan='2'>&nbsp;</td></tr><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(2, "<tr><td><font size='1' face='verdana'><strong>Data</strong></font></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Valor Vendido</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Margem</strong></td></tr>")

            yInvestiga_TotPeriodo = 0
            ' Both totals are form-level and are cleared here before this branch sums them.
            yInvestiga_TotRentab = 0

            barraProgresso.Value = 90

            ' This loop writes at most one row per group, as in Valores. It reads only two source
            ' columns and leaves groups out rather than splitting them into four cases.
            While i <= yInvestiga_Trabalho1Conta

                yInvestiga_List3Data = ""
                yInvestiga_List3Periodo = 0
                yInvestiga_List3Anterior = 0
                ' Rentab and RentabMargem are reset with the other fields, so a group without
                ' sales carries neither value over from the previous group.
                yInvestiga_List3Rentab = 0
                yInvestiga_List3RentabMargem = 0

                yInvestiga_List3Data = ValuesR(i, 1)
                If yInvestiga_MesInicial1 <> yInvestiga_MesFinal1 Or yInvestiga_AnoInicial1 <> yInvestiga_AnoFinal1 Then
                    yInvestiga_List3Data = ValuesR(i, 1)
                End If
                ' Sales and profitability are read together under the sales test, matching how the
                ' data loop stored them. A group without sales keeps both at 0.
                If ValuesR(i, 2) <> "" Then
                    yInvestiga_List3Periodo = ValuesRI(i, 2)
                    yInvestiga_List3Rentab = ValuesRI(i, 3)
                End If
                If yInvestiga_List3Periodo <> 0 Then
                    ' The margin is profitability as a percentage of sold value, and it stays 0
                    ' when nothing was sold. For example, 250 on 1000 gives 25, printed as 25.00
                    ' %.
                    yInvestiga_List3RentabMargem = yInvestiga_List3Rentab * 100 / yInvestiga_List3Periodo
                End If

                ' List3Anterior is never set in this loop, so the test reduces to List3Periodo <>
                ' 0. Groups without sales print no row, and they add only zeros to the totals.
                If yInvestiga_List3Periodo <> 0 Or yInvestiga_List3Anterior <> 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    ' Sales and profitability both use the two-decimal currency format. A negative
                    ' profitability of -50 therefore prints as R$ -50.00.
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(yInvestiga_List3Periodo, "###,###,###.00") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(yInvestiga_List3Rentab, "###,###,###.00") & "</font></td>")
                    ' "###.00" always keeps two decimals and never cuts the integer part, so
                    ' 1234.5 prints as 1234.50.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3RentabMargem, "###.00") & " % </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(yInvestiga_List3Periodo, "###,###,###.00") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(yInvestiga_List3Rentab, "###,###,###.00") & "</font></td>")
                    ' The report cell carries the same margin. Only the spacing around the % sign
                    ' differs from the screen cell.
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3RentabMargem, "###.00") & " %</font></td>")
                End If

                yInvestiga_TotPeriodo = yInvestiga_TotPeriodo + yInvestiga_List3Periodo
                ' TotRentab adds profitability only from groups with sales, because for the other
                ' groups List3Rentab stays at 0.
                yInvestiga_TotRentab = yInvestiga_TotRentab + yInvestiga_List3Rentab
                i = i + 1

            End While

            barraProgresso.Value = 95

            ' Reset so that a zero total sold shows a zero margin instead of the last row's value.
            yInvestiga_List3RentabMargem = 0
            If yInvestiga_TotPeriodo <> 0 Then
                ' The total margin is weighted by sales, not an average of the row margins. For
                ' example, 100 on 1000 (10%) and 900 on 3000 (30%) give 1000 * 100 / 4000 = 25%,
                ' not 20%.
                yInvestiga_List3RentabMargem = yInvestiga_TotRentab * 100 / yInvestiga_TotPeriodo
            End If
            PrintLine(1, "<tr><td><b><font size='1' face='verdana'>" + "Total" + "</b></font></td>")
            ' The total row uses the same formats as the data rows. Its margin comes from the
            ' sales-weighted totals above, not from the rows' own margins.
            PrintLine(1, "<td><b><font size='1' face='verdana'>R$ " & Format(yInvestiga_TotPeriodo, "###,###,###.00") & "</b></font></td>")
            PrintLine(1, "<td><b><font size='1' face='verdana'>R$ " & Format(yInvestiga_TotRentab, "###,###,###.00") & "</b></font></td>")
            PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_List3RentabMargem, "###.00") & "%</b></font></td></tr>")
            PrintLine(1, "<td width='20'>&nbsp;</td></tr></table></body></html>")
            FileClose(1)

            ' As with Valores, the browser is pointed at the screen file only after FileClose(1)
            ' has finished it. The report file is still open at this point.
            netControl1.Navigate(New Uri(Environ("AppData") & "\Cyreren\Análises\html\TelaValores.htm"))

            ' Report
            PrintLine(2, "<tr><b><td><font size='1' face='verdana'>" + "Total" + "</font></b></td>")
            ' The report's total row carries the same sales, profitability and margin figures as
            ' the screen's total row.
            PrintLine(2, "<td><b><font size='1' face='verdana'>R$ " & Format(yInvestiga_TotPeriodo, "###,###,###.00") & "</font></b></td>")
            PrintLine(2, "<td><b><font size='1' face='verdana'>R$ " & Format(yInvestiga_TotRentab, "###,###,###.00") & "</font></b></td>")
            PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_List3RentabMargem, "###.00") & "%</font></b></td></tr>")
            PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr><tr>" _
                        & " <td><div align='right'><font color='#666666' size='1' face='verdana'>Relat&oacute;rio gerado pelo Cyreren Análises - </font><font size='1' face='verdana'><a href='http://www.cyreren.example' target='_blank'>www.cyreren.example</a></font></div></td>")
            PrintLine(2, "<tr><td><div align='right'><font color='#666666' size='1' face='verdana'>" & xNomeUsuario & "</td></tr>")
            PrintLine(2, "<td width='20'>&nbsp;</td></tr></table></body></html>")

            FileClose(1)
            FileClose(2)

        ElseIf cmbTipo.Text = "Quantidades" Then


            ' The quantity kinds show the table from temp.htm. TelaValores.htm keeps whatever the
            ' last Valores or Rentabilidade run wrote.
            FileOpen(1, Environ("AppData") & "\Cyreren\Análises\html\temp.htm", OpenMode.Output)
            PrintLine(1, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
            PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & " <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            ' The title and headings mirror the Valores table. The data cells differ: they carry
            ' plain numbers rounded to whole units, without the R$ prefix.
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Evolução (Quantidade) </font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
            PrintLine(1, "<font size='1' face='verdana'>" & yInvestiga_ListHelpCampo & "</font></strong></font><font size='1' face='verdana'><br>")
            PrintLine(1, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico11c & "</font></td></tr></table></td></tr></table></td></tr><tr>" _
                        & "<td colspan='2'>&nbsp;</td></tr><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(1, "<tr><td><font size='1' face='verdana'><strong>Data</strong></font></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Per&iacute;odo selecionado</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Ano anterior</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Evolu&ccedil;&atilde;o</font></strong></td></tr>")
            ' relatorio1.htm is shared by every kind, so the report always holds the last run,
            ' whatever its kind.
            FileOpen(2, Environ("AppData") & "\Cyreren\Análises\html\relatorio1.htm", OpenMode.Output)
            PrintLine(2, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
            PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & " <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(2, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Evolução (Quantidade) </font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
            PrintLine(2, "<font size='1' face='verdana'>" & yInvestiga_ListHelpCampo & "</font></strong></font><font size='1' face='verdana'><br>")
            PrintLine(2, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico11c & "</font></td></tr></table></td></tr></table></td></tr><tr>" _
                        & "<td colspan='2'>&nbsp;</td></tr><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(2, "<tr><td><font size='1' face='verdana'><strong>Data</strong></font></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Per&iacute;odo selecionado</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Ano anterior</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Evolu&ccedil;&atilde;o</font></strong></td></tr>")

            ' The two totals are cleared before this kind sums them. TotRentab is not touched by
            ' the quantity kinds.
            yInvestiga_TotPeriodo = 0
            yInvestiga_TotAnterior = 0

            barraProgresso.Value = 90

            ' This runs the same four-case row logic as Valores. It reads the text cells of Values
            ' and converts them back to numbers here.
            While i <= yInvestiga_Trabalho1Conta

                yInvestiga_List3Data = ""
                yInvestiga_List3Periodo = 0
                yInvestiga_List3Anterior = 0
                yInvestiga_List3Porcentagem = 0

                ' These four arrays are sized by the group count, so i stays within them for the
                ' whole loop.
                valuesM(i) = ""
                valuesM1(i) = 0
                valuesR1(i) = 0
                valuesPorc(i) = 0

                yInvestiga_List3Data = Values(i, 1)
                valuesM(i) = Values(i, 1)
                If yInvestiga_MesInicial1 <> yInvestiga_MesFinal1 Or yInvestiga_AnoInicial1 <> yInvestiga_AnoFinal1 Then
                    ' When the range spans more than one month or year, table labels are indented
                    ' by two spaces; valuesM keeps the plain label.
                    yInvestiga_List3Data = "  " & Values(i, 1)
                End If
                ' An empty text cell means no row of the group had a non-zero quantity in that
                ' column, so List3Periodo stays at the 0 set above.
                If Values(i, 2) <> "" Then
                    ' Values holds text written by CStr, and assigning it here converts it back
                    ' under the current culture.
                    yInvestiga_List3Periodo = Values(i, 2)
                    valuesM1(i) = Values(i, 2)
                End If
                If Values(i, 3) <> "" Then
                    yInvestiga_List3Anterior = Values(i, 3)
                    valuesR1(i) = Values(i, 3)
                End If

                If yInvestiga_List3Periodo = 0 Then
                    yInvestiga_List3Porcentagem = -100
                    ' valuesPorc follows each assignment to List3Porcentagem, so after this block
                    ' both carry the same percentage for group i.
                    valuesPorc(i) = -100
                ElseIf yInvestiga_List3Anterior = 0 Then
                    yInvestiga_List3Porcentagem = 100
                    valuesPorc(i) = 100
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior <> 0 Then
                    yInvestiga_List3Porcentagem = Convert.ToDecimal(yInvestiga_List3Periodo * 100 / yInvestiga_List3Anterior - 100)
                    ' valuesPorc receives the same expression as List3Porcentagem, without the
                    ' Decimal conversion.
                    valuesPorc(i) = yInvestiga_List3Periodo * 100 / yInvestiga_List3Anterior - 100
                End If

                ' Unlike the Valores table, a zero selected period against a non-zero previous
                ' year prints -100% here, in red, not a dash.
                If yInvestiga_List3Periodo = 0 And yInvestiga_List3Anterior <> 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    ' The literal zero carries the same trailing space as the formatted cells
                    ' beside it.
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    ' "###,###,##0" rounds to whole units and keeps a 0, so 1234.6 prints as
                    ' 1,235.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "###,###,##0") & " </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "###,###,##0") & " </font></td>")
                    ' In this block List3Periodo is 0, so the value is always -100 and the red
                    ' branch writes -100%. The Else is not reached here.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    End If
                End If

                ' A zero previous year prints a dash here, not the +100 held in List3Porcentagem.
                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior = 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    ' The selected quantity is rounded to whole units, so 12.4 prints as 12 and
                    ' 12.6 as 13.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "###,###,##0") & " </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "###,###,##0") & " </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    ' The percentage is +100 here, so the plain dash in the Else is written.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo = 0 And yInvestiga_List3Anterior = 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    ' Both quantities are 0, so the percentage is -100. This block writes a red
                    ' dash, not -100%.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior <> 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "###,###,##0") & " </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "###,###,##0") & " </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "###,###,##0") & " </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "###,###,##0") & " </font></td>")
                    ' For example, 150 units against 120 gives 25 and prints 25%. 90 against 120
                    ' gives -25 and prints -25% in red.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    End If
                End If

                yInvestiga_TotPeriodo = yInvestiga_TotPeriodo + yInvestiga_List3Periodo
                ' The totals add the converted numbers of every group, including groups printed
                ' with a dash.
                yInvestiga_TotAnterior = yInvestiga_TotAnterior + yInvestiga_List3Anterior
                i = i + 1

            End While

            barraProgresso.Value = 95

            ' The total percentage follows the same rule and order as the rows, applied to the
            ' summed quantities.
            If yInvestiga_TotPeriodo = 0 Then
                yInvestiga_List3Porcentagem = -100
            ElseIf yInvestiga_TotAnterior = 0 Then
                yInvestiga_List3Porcentagem = 100
            End If
            If yInvestiga_TotPeriodo <> 0 And yInvestiga_TotAnterior <> 0 Then
                yInvestiga_List3Porcentagem = Convert.ToDecimal(yInvestiga_TotPeriodo * 100 / yInvestiga_TotAnterior - 100)
            End If
            ' Unlike Valores and Rentabilidade, both files get the total row here, before either
            ' of them is closed.
            PrintLine(1, "<tr><td><b><font size='1' face='verdana'>" + "Total" + "</font></b></td>")
            PrintLine(2, "<tr><td><b><font size='1' face='verdana'>" + "Total" + "</font></b></td>")
            ' With "###,###,##0" a zero would print as 0 anyway; the literal keeps the same
            ' trailing space as the formatted cells.
            If yInvestiga_TotPeriodo <> 0 Then
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotPeriodo, "###,###,##0") & " </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotPeriodo, "###,###,##0") & " </font></b></td>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
            End If
            If yInvestiga_TotAnterior <> 0 Then
                ' A zero previous-year total gets the same literal 0 as a zero selected total.
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotAnterior, "###,###,##0") & " </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotAnterior, "###,###,##0") & " </font></b></td>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
            End If

            ' The total is red when its value is negative. That happens when the selected total is
            ' below the previous one, or when the selected total is 0, which gives -100 and prints
            ' -100%.
            If yInvestiga_List3Porcentagem < 0 Then
                PrintLine(1, "<td><b><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
                PrintLine(2, "<td><b><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
            End If
            ' This closing markup ends the screen file. The report continues with its footer
            ' lines.
            PrintLine(1, "<td width='20'>&nbsp;</td></tr></table></body></html>")
            FileClose(1)
            ' Report
            PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr><tr>" _
                        & " <td><div align='right'><font color='#666666' size='1' face='verdana'>Relat&oacute;rio gerado pelo Cyreren Análises - </font><font size='1' face='verdana'><a href='http://www.cyreren.example' target='_blank'>www.cyreren.example</a></font></div></td>")
            ' The user name line follows the footer in the report only.
            PrintLine(2, "<tr><td><div align='right'><font color='#666666' size='1' face='verdana'>" & xNomeUsuario & "</td></tr>")
            PrintLine(2, "<td width='20'>&nbsp;</td></tr></table></body></html>")
            FileClose(1)
            FileClose(2)

            ' Navigate only after both files are closed, so temp.htm is complete when it is read.
            netControl1.Navigate(New Uri(Environ("AppData") & "\Cyreren\Análises\html\temp.htm"))

        ElseIf cmbTipo.Text = "Litros" Then

            ' Litros, Quilos and Metros write to temp.htm and relatorio1.htm just like
            ' Quantidades, so each quantity kind overwrites the files of the last one that ran.
            FileOpen(1, Environ("AppData") & "\Cyreren\Análises\html\temp.htm", OpenMode.Output)
            PrintLine(1, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
            PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & " <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            ' This writer differs from the Quantidades one only in its caption and in its
            ' three-decimal number format.
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Evolução (Litros) </font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
            PrintLine(1, "<font size='1' face='verdana'>" & yInvestiga_ListHelpCampo & "</font></strong></font><font size='1' face='verdana'><br>")
            PrintLine(1, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico11c & "</font></td></tr></table></td></tr></table></td></tr><tr>" _
                        & "<td colspan='2'>&nbsp;</td></tr><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(1, "<tr><td><font size='1' face='verdana'><strong>Data</strong></font></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Per&iacute;odo selecionado</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Ano anterior</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Evolu&ccedil;&atilde;o</font></strong></td></tr>")

            FileOpen(2, Environ("AppData") & "\Cyreren\Análises\html\relatorio1.htm", OpenMode.Output)
            PrintLine(2, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
            PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & " <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(2, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Evolução (Litros) </font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
            PrintLine(2, "<font size='1' face='verdana'>" & yInvestiga_ListHelpCampo & "</font></strong></font><font size='1' face='verdana'><br>")
            PrintLine(2, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico11c & "</font></td></tr></table></td></tr></table></td></tr><tr>" _
                        & "<td colspan='2'>&nbsp;</td></tr><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(2, "<tr><td><font size='1' face='verdana'><strong>Data</strong></font></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Per&iacute;odo selecionado</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Ano anterior</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Evolu&ccedil;&atilde;o</font></strong></td></tr>")

            ' The totals are cleared for this run and sum litres from here on.
            yInvestiga_TotPeriodo = 0
            yInvestiga_TotAnterior = 0

            barraProgresso.Value = 90

            ' The rules match the Quantidades loop; only the number format differs, with three
            ' decimals.
            While i <= yInvestiga_Trabalho1Conta

                yInvestiga_List3Data = ""
                yInvestiga_List3Periodo = 0
                yInvestiga_List3Anterior = 0
                yInvestiga_List3Porcentagem = 0

                valuesM(i) = ""
                valuesM1(i) = 0
                valuesR1(i) = 0
                valuesPorc(i) = 0

                ' The label, its two-space indent and the valuesM copy follow the Quantidades
                ' rules.
                yInvestiga_List3Data = Values(i, 1)
                valuesM(i) = Values(i, 1)
                If yInvestiga_MesInicial1 <> yInvestiga_MesFinal1 Or yInvestiga_AnoInicial1 <> yInvestiga_AnoFinal1 Then
                    yInvestiga_List3Data = "  " & Values(i, 1)
                End If
                If Values(i, 2) <> "" Then
                    yInvestiga_List3Periodo = Values(i, 2)
                    valuesM1(i) = Values(i, 2)
                End If
                If Values(i, 3) <> "" Then
                    yInvestiga_List3Anterior = Values(i, 3)
                    valuesR1(i) = Values(i, 3)
                End If

                If yInvestiga_List3Periodo = 0 Then
                    yInvestiga_List3Porcentagem = -100
                    ' valuesPorc again mirrors List3Porcentagem for this group.
                    valuesPorc(i) = -100
                ElseIf yInvestiga_List3Anterior = 0 Then
                    yInvestiga_List3Porcentagem = 100
                    valuesPorc(i) = 100
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior <> 0 Then
                    yInvestiga_List3Porcentagem = Convert.ToDecimal(yInvestiga_List3Periodo * 100 / yInvestiga_List3Anterior - 100)
                    valuesPorc(i) = yInvestiga_List3Periodo * 100 / yInvestiga_List3Anterior - 100
                End If

                If yInvestiga_List3Periodo = 0 And yInvestiga_List3Anterior <> 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    ' "##,###,###.000" keeps three decimals, so 1234.5 prints as 1,234.500.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "##,###,###.000") & " </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "##,###,###.000") & " </font></td>")
                    ' List3Periodo is 0 in this block, so the value is -100 and the row ends with
                    ' a red -100%.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior = 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    ' The selected period uses three decimals, so 12.5 litres prints as 12.500.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "##,###,###.000") & " </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "##,###,###.000") & " </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    ' The percentage is +100 here, so the plain dash is written.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo = 0 And yInvestiga_List3Anterior = 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    ' Both sides are 0, so -100 selects the red dash.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior <> 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "##,###,###.000") & " </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "##,###,###.000") & " </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "##,###,###.000") & " </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "##,###,###.000") & " </font></td>")
                    ' For example, 12.5 against 10 gives 25%, and 7.5 against 10 gives -25% in
                    ' red.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    End If
                End If

                yInvestiga_TotPeriodo = yInvestiga_TotPeriodo + yInvestiga_List3Periodo
                yInvestiga_TotAnterior = yInvestiga_TotAnterior + yInvestiga_List3Anterior
                i = i + 1

            End While

            barraProgresso.Value = 95

            ' The total percentage is computed as in the rows: -100 for a zero selected total,
            ' +100 for a zero previous total, otherwise the ratio of the sums.
            If yInvestiga_TotPeriodo = 0 Then
                yInvestiga_List3Porcentagem = -100
            ElseIf yInvestiga_TotAnterior = 0 Then
                yInvestiga_List3Porcentagem = 100
            End If
            If yInvestiga_TotPeriodo <> 0 And yInvestiga_TotAnterior <> 0 Then
                yInvestiga_List3Porcentagem = Convert.ToDecimal(yInvestiga_TotPeriodo * 100 / yInvestiga_TotAnterior - 100)
            End If
            PrintLine(1, "<tr><td><b><font size='1' face='verdana'>" + "Total" + "</font></b></td>")
            PrintLine(2, "<tr><td><b><font size='1' face='verdana'>" + "Total" + "</font></b></td>")
            ' Zero is written literally because "##,###,###.000" would render it with no integer
            ' digit, as .000 with the culture's decimal sign.
            If yInvestiga_TotPeriodo <> 0 Then
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotPeriodo, "##,###,###.000") & " </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotPeriodo, "##,###,###.000") & " </font></b></td>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
            End If
            ' The previous-year total gets the same zero handling as the selected total.
            If yInvestiga_TotAnterior <> 0 Then
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotAnterior, "##,###,###.000") & " </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotAnterior, "##,###,###.000") & " </font></b></td>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
            End If

            If yInvestiga_List3Porcentagem < 0 Then
                PrintLine(1, "<td><b><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
                PrintLine(2, "<td><b><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
            End If
            ' The screen file ends here; the report footer follows.
            PrintLine(1, "<td width='20'>&nbsp;</td></tr></table></body></html>")
            FileClose(1)
            PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr><tr>" _
                        & " <td><div align='right'><font color='#666666' size='1' face='verdana'>Relat&oacute;rio gerado pelo Cyreren Análises - </font><font size='1' face='verdana'><a href='http://www.cyreren.example' target='_blank'>www.cyreren.example</a></font></div></td>")
            PrintLine(2, "<tr><td><div align='right'><font color='#666666' size='1' face='verdana'>" & xNomeUsuario & "</td></tr>")
            PrintLine(2, "<td width='20'>&nbsp;</td></tr></table></body></html>")
            FileClose(1)
            FileClose(2)

            ' The browser reads temp.htm only after both files have been closed.
            netControl1.Navigate(New Uri(Environ("AppData") & "\Cyreren\Análises\html\temp.htm"))

        ElseIf cmbTipo.Text = "Quilos" Then

            ' Quilos writes the same pair of files as Litros, with its own caption.
            FileOpen(1, Environ("AppData") & "\Cyreren\Análises\html\temp.htm", OpenMode.Output)
            PrintLine(1, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
            PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & " <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Evolução (Quilos) </font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
            PrintLine(1, "<font size='1' face='verdana'>" & yInvestiga_ListHelpCampo & "</font></strong></font><font size='1' face='verdana'><br>")
            PrintLine(1, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico11c & "</font></td></tr></table></td></tr></table></td></tr><tr>" _
                        & "<td colspan='2'>&nbsp;</td></tr><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(1, "<tr><td><font size='1' face='verdana'><strong>Data</strong></font></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Per&iacute;odo selecionado</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Ano anterior</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Evolu&ccedil;&atilde;o</font></strong></td></tr>")

            FileOpen(2, Environ("AppData") & "\Cyreren\Análises\html\relatorio1.htm", OpenMode.Output)
            PrintLine(2, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
            PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & " <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(2, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Evolução (Quilos) </font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
            PrintLine(2, "<font size='1' face='verdana'>" & yInvestiga_ListHelpCampo & "</font></strong></font><font size='1' face='verdana'><br>")
            PrintLine(2, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico11c & "</font></td></tr></table></td></tr></table></td></tr><tr>" _
                        & "<td colspan='2'>&nbsp;</td></tr><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(2, "<tr><td><font size='1' face='verdana'><strong>Data</strong></font></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Per&iacute;odo selecionado</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Ano anterior</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Evolu&ccedil;&atilde;o</font></strong></td></tr>")

            ' The totals are cleared and then sum kilograms for this run.
            yInvestiga_TotPeriodo = 0
            yInvestiga_TotAnterior = 0

            barraProgresso.Value = 90

            ' The rules match the Quantidades loop, with the three-decimal format used for Litros.
            While i <= yInvestiga_Trabalho1Conta

                yInvestiga_List3Data = ""
                yInvestiga_List3Periodo = 0
                yInvestiga_List3Anterior = 0
                yInvestiga_List3Porcentagem = 0

                valuesM(i) = ""
                valuesM1(i) = 0
                valuesR1(i) = 0
                valuesPorc(i) = 0

                ' The label gets the same two-space indent when the range spans more than one
                ' month or more than one year.
                yInvestiga_List3Data = Values(i, 1)
                valuesM(i) = Values(i, 1)
                If yInvestiga_MesInicial1 <> yInvestiga_MesFinal1 Or yInvestiga_AnoInicial1 <> yInvestiga_AnoFinal1 Then
                    yInvestiga_List3Data = "  " & Values(i, 1)
                End If
                If Values(i, 2) <> "" Then
                    yInvestiga_List3Periodo = Values(i, 2)
                    valuesM1(i) = Values(i, 2)
                End If
                If Values(i, 3) <> "" Then
                    yInvestiga_List3Anterior = Values(i, 3)
                    valuesR1(i) = Values(i, 3)
                End If

                ' The same percentage rules as the other quantity kinds apply, and each value is
                ' mirrored into valuesPorc.
                If yInvestiga_List3Periodo = 0 Then
                    yInvestiga_List3Porcentagem = -100
                    valuesPorc(i) = -100
                ElseIf yInvestiga_List3Anterior = 0 Then
                    yInvestiga_List3Porcentagem = 100
                    valuesPorc(i) = 100
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior <> 0 Then
                    yInvestiga_List3Porcentagem = Convert.ToDecimal(yInvestiga_List3Periodo * 100 / yInvestiga_List3Anterior - 100)
                    valuesPorc(i) = yInvestiga_List3Periodo * 100 / yInvestiga_List3Anterior - 100
                End If

                If yInvestiga_List3Periodo = 0 And yInvestiga_List3Anterior <> 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "##,###,###.000") & " </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "##,###,###.000") & " </font></td>")
                    ' List3Periodo is 0 here, so the red -100% is written.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior = 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "##,###,###.000") & " </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "##,###,###.000") & " </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    ' The percentage is +100 here, so the plain dash is written.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo = 0 And yInvestiga_List3Anterior = 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    ' Both sides are 0, so the red dash is written.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior <> 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "##,###,###.000") & " </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "##,###,###.000") & " </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "##,###,###.000") & " </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "##,###,###.000") & " </font></td>")
                    ' A fall in kilograms against the previous year prints in red. A rise prints
                    ' in the default colour.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    End If
                End If

                yInvestiga_TotPeriodo = yInvestiga_TotPeriodo + yInvestiga_List3Periodo
                yInvestiga_TotAnterior = yInvestiga_TotAnterior + yInvestiga_List3Anterior
                i = i + 1

            End While

            barraProgresso.Value = 95

            If yInvestiga_TotPeriodo = 0 Then
                yInvestiga_List3Porcentagem = -100
            ElseIf yInvestiga_TotAnterior = 0 Then
                yInvestiga_List3Porcentagem = 100
            End If
            If yInvestiga_TotPeriodo <> 0 And yInvestiga_TotAnterior <> 0 Then
                yInvestiga_List3Porcentagem = Convert.ToDecimal(yInvestiga_TotPeriodo * 100 / yInvestiga_TotAnterior - 100)
            End If
            PrintLine(1, "<tr><td><b><font size='1' face='verdana'>" + "Total" + "</font></b></td>")
            PrintLine(2, "<tr><td><b><font size='1' face='verdana'>" + "Total" + "</font></b></td>")
            ' A zero total is written as a literal 0 rather than through the three-decimal format.
            If yInvestiga_TotPeriodo <> 0 Then
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotPeriodo, "##,###,###.000") & " </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotPeriodo, "##,###,###.000") & " </font></b></td>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
            End If
            If yInvestiga_TotAnterior <> 0 Then
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotAnterior, "##,###,###.000") & " </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotAnterior, "##,###,###.000") & " </font></b></td>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
            End If

            If yInvestiga_List3Porcentagem < 0 Then
                PrintLine(1, "<td><b><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
                PrintLine(2, "<td><b><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
            End If
            ' The screen file ends here; the report footer follows.
            PrintLine(1, "<td width='20'>&nbsp;</td></tr></table></body></html>")
            FileClose(1)
            PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr><tr>" _
                        & " <td><div align='right'><font color='#666666' size='1' face='verdana'>Relat&oacute;rio gerado pelo Cyreren Análises - </font><font size='1' face='verdana'><a href='http://www.cyreren.example' target='_blank'>www.cyreren.example</a></font></div></td>")
            PrintLine(2, "<tr><td><div align='right'><font color='#666666' size='1' face='verdana'>" & xNomeUsuario & "</td></tr>")
            PrintLine(2, "<td width='20'>&nbsp;</td></tr></table></body></html>")
            FileClose(1)
            FileClose(2)

            ' Navigation happens only after both files are closed.
            netControl1.Navigate(New Uri(Environ("AppData") & "\Cyreren\Análises\html\temp.htm"))

        ElseIf cmbTipo.Text = "Metros" Then

            ' Metros writes the same pair of files as Litros and Quilos, with its own caption.
            FileOpen(1, Environ("AppData") & "\Cyreren\Análises\html\temp.htm", OpenMode.Output)
            PrintLine(1, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
            PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & " <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Evolução (Metros) </font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
            PrintLine(1, "<font size='1' face='verdana'>" & yInvestiga_ListHelpCampo & "</font></strong></font><font size='1' face='verdana'><br>")
            PrintLine(1, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico11c & "</font></td></tr></table></td></tr></table></td></tr><tr>" _
                        & "<td colspan='2'>&nbsp;</td></tr><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(1, "<tr><td><font size='1' face='verdana'><strong>Data</strong></font></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Per&iacute;odo selecionado</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Ano anterior</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Evolu&ccedil;&atilde;o</font></strong></td></tr>")

            FileOpen(2, Environ("AppData") & "\Cyreren\Análises\html\relatorio1.htm", OpenMode.Output)
            PrintLine(2, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
            PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr>" _
                        & " <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(2, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Evolução (Metros) </font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
            PrintLine(2, "<font size='1' face='verdana'>" & yInvestiga_ListHelpCampo & "</font></strong></font><font size='1' face='verdana'><br>")
            PrintLine(2, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico11c & "</font></td></tr></table></td></tr></table></td></tr><tr>" _
                        & "<td colspan='2'>&nbsp;</td></tr><tr>" _
                        & "<td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
            PrintLine(2, "<tr><td><font size='1' face='verdana'><strong>Data</strong></font></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Per&iacute;odo selecionado</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Ano anterior</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Evolu&ccedil;&atilde;o</font></strong></td></tr>")

            ' The totals are cleared and then sum metres for this run.
            yInvestiga_TotPeriodo = 0
            yInvestiga_TotAnterior = 0

            barraProgresso.Value = 90

            ' The rules match the Quantidades loop, with the three-decimal format used for Litros.
            While i <= yInvestiga_Trabalho1Conta

                yInvestiga_List3Data = ""
                yInvestiga_List3Periodo = 0
                yInvestiga_List3Anterior = 0
                yInvestiga_List3Porcentagem = 0

                valuesM(i) = ""
                valuesM1(i) = 0
                valuesR1(i) = 0
                valuesPorc(i) = 0

                ' The label rules match the other quantity kinds, including the two-space indent
                ' for multi-month or multi-year ranges.
                yInvestiga_List3Data = Values(i, 1)
                valuesM(i) = Values(i, 1)
                If yInvestiga_MesInicial1 <> yInvestiga_MesFinal1 Or yInvestiga_AnoInicial1 <> yInvestiga_AnoFinal1 Then
                    yInvestiga_List3Data = "  " & Values(i, 1)
                End If
                If Values(i, 2) <> "" Then
                    yInvestiga_List3Periodo = Values(i, 2)
                    valuesM1(i) = Values(i, 2)
                End If
                If Values(i, 3) <> "" Then
                    yInvestiga_List3Anterior = Values(i, 3)
                    valuesR1(i) = Values(i, 3)
                End If

                ' The same percentage rules apply, with each value mirrored into valuesPorc.
                If yInvestiga_List3Periodo = 0 Then
                    yInvestiga_List3Porcentagem = -100
                    valuesPorc(i) = -100
                ElseIf yInvestiga_List3Anterior = 0 Then
                    yInvestiga_List3Porcentagem = 100
                    valuesPorc(i) = 100
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior <> 0 Then
                    yInvestiga_List3Porcentagem = Convert.ToDecimal(yInvestiga_List3Periodo * 100 / yInvestiga_List3Anterior - 100)
                    valuesPorc(i) = yInvestiga_List3Periodo * 100 / yInvestiga_List3Anterior - 100
                End If

                If yInvestiga_List3Periodo = 0 And yInvestiga_List3Anterior <> 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "##,###,###.000") & " </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "##,###,###.000") & " </font></td>")
                    ' List3Periodo is 0 here, so the red -100% is written.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior = 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "##,###,###.000") & " </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "##,###,###.000") & " </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    ' The percentage is +100 here, so the plain dash is written.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo = 0 And yInvestiga_List3Anterior = 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>0 </font></td>")
                    ' Both sides are 0, so the red dash is written.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & "-" & "</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td></tr>")
                    End If
                End If

                If yInvestiga_List3Periodo <> 0 And yInvestiga_List3Anterior <> 0 Then
                    PrintLine(1, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "##,###,###.000") & " </font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "##,###,###.000") & " </font></td>")
                    PrintLine(2, "<tr><td style=""width: 200px;""><font size='1' face='verdana'>" & yInvestiga_List3Data & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Periodo, "##,###,###.000") & " </font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Anterior, "##,###,###.000") & " </font></td>")
                    ' A fall in metres against the previous year prints in red. A rise prints in
                    ' the default colour.
                    If yInvestiga_List3Porcentagem < 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></td></tr>")
                    End If
                End If

                yInvestiga_TotPeriodo = yInvestiga_TotPeriodo + yInvestiga_List3Periodo
                yInvestiga_TotAnterior = yInvestiga_TotAnterior + yInvestiga_List3Anterior
                i = i + 1

            End While

            barraProgresso.Value = 95

            ' The total percentage uses the summed metres with the same order of tests as the
            ' rows.
            If yInvestiga_TotPeriodo = 0 Then
                yInvestiga_List3Porcentagem = -100
            ElseIf yInvestiga_TotAnterior = 0 Then
                yInvestiga_List3Porcentagem = 100
            End If
            If yInvestiga_TotPeriodo <> 0 And yInvestiga_TotAnterior <> 0 Then
                yInvestiga_List3Porcentagem = Convert.ToDecimal(yInvestiga_TotPeriodo * 100 / yInvestiga_TotAnterior - 100)
            End If
            PrintLine(1, "<tr><td><b><font size='1' face='verdana'>" + "Total" + "</font></b></td>")
            PrintLine(2, "<tr><td><b><font size='1' face='verdana'>" + "Total" + "</font></b></td>")
            ' A zero total is written as a literal 0 rather than through the three-decimal format.
            If yInvestiga_TotPeriodo <> 0 Then
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotPeriodo, "##,###,###.000") & " </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotPeriodo, "##,###,###.000") & " </font></b></td>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
            End If
            If yInvestiga_TotAnterior <> 0 Then
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotAnterior, "##,###,###.000") & " </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_TotAnterior, "##,###,###.000") & " </font></b></td>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>0 </font></b></td>")
            End If

            If yInvestiga_List3Porcentagem < 0 Then
                PrintLine(1, "<td><b><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
                PrintLine(2, "<td><b><font size='1' face='verdana' color='#FF0000'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
            Else
                PrintLine(1, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
                PrintLine(2, "<td><b><font size='1' face='verdana'>" & Format(yInvestiga_List3Porcentagem, "###,###.##") & "%</font></b></td></tr>")
            End If
            ' The screen file ends here; the report footer follows.
            PrintLine(1, "<td width='20'>&nbsp;</td></tr></table></body></html>")
            FileClose(1)
            PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr><tr>" _
                        & " <td><div align='right'><font color='#666666' size='1' face='verdana'>Relat&oacute;rio gerado pelo Cyreren Análises - </font><font size='1' face='verdana'><a href='http://www.cyreren.example' target='_blank'>www.cyreren.example</a></font></div></td>")
            PrintLine(2, "<tr><td><div align='right'><font color='#666666' size='1' face='verdana'>" & xNomeUsuario & "</td></tr>")
            PrintLine(2, "<td width='20'>&nbsp;</td></tr></table></body></html>")
            FileClose(1)
            FileClose(2)

            ' Navigation happens only after both files are closed.
            netControl1.Navigate(New Uri(Environ("AppData") & "\Cyreren\Análises\html\temp.htm"))
        End If

        ' xDescricaoGrafico11c was already used above in the chart title and in both HTML files.
        ' The period text set here therefore appears only from the next call on.
        If CDbl(xGrfLst1) = 1 Then
            ' The months come from the MesInicial2 and MesFinal2 fields, and the years from
            ' AnoInicial1 and AnoFinal1.
            xDescricaoGrafico11c = "Período de " & yInvestiga_MesInicial2 & "/" & yInvestiga_AnoInicial1 & "  a  " & yInvestiga_MesFinal2 & "/" & yInvestiga_AnoFinal1
            ' Mode 1 shows the chart and hides the table; mode 2 shows the table and hides the
            ' chart. Any other value leaves visibility as it was.
            Chart1.Visible = True
            ' CDbl converts the text in xGrfLst1 and throws on text that is not numeric.
            ' AtualizaGridDetalhado sets it to "3", which matches neither mode here. In mode 1 the
            ' chart is the only view: the table browser is hidden, and so are comboDetalhes and
            ' labelAnalisar.
            netControl1.Visible = False
            comboDetalhes.Visible = False
            labelAnalisar.Visible = False
        ElseIf CDbl(xGrfLst1) = 2 Then
            ' Mode 2 sets the same period text as mode 1.
            xDescricaoGrafico11c = "Período de " & yInvestiga_MesInicial2 & "/" & yInvestiga_AnoInicial1 & "  a  " & yInvestiga_MesFinal2 & "/" & yInvestiga_AnoFinal1
            ' netControl1 shows the HTML table that this method navigated to above.
            netControl1.Visible = True
            ' In mode 2, comboDetalhes keeps its current visibility.
            labelAnalisar.Visible = False
            ' Chart1 keeps the chart assigned above; only its visibility changes.
            Chart1.Visible = False
        End If
        ' This is reached only when nothing above threw. On an exception the bar stays visible and
        ' any open file number stays open, so the next FileOpen on that number fails.
        barraProgresso.Visible = False

    End Sub

End Class

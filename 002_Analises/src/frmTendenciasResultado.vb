Imports System.IO
Imports System.Text
Imports Cyreren.Analises

Partial Friend Class frmTendenciasResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    ''' <summary>
    ''' Writes the trend report three ways from the same arrays. TelaValores.htm (file number 1) is
    ''' shown in netControl1, relrelatorio8.htm (file number 2) is the printable page, and
    ''' tempxls8.dat, built in sb, is the spreadsheet export. It reads the yFrequencia_, Frq3_ and
    ''' Tendencia state as it stands, so those must be filled first. Customers go out in four passes
    ''' in fixed order: below, within, above, no history. Every call overwrites all three files. It
    ''' reads cmbTipo and drives netControl1, so it has to run on the form's UI thread.
    ''' </summary>
    Private Sub GeraExcel()

        ' TendenciaToleraMenos holds the lower tolerance as a positive number, and every
        ' comparison below negates it with "* -1". Storing it already negative would flip the
        ' bands and print "--" in this caption. With 10 and 15 the caption ends "(-10%   +15%)".
        xDescricaoGrafico8b = "Tolerância da variação do histórico de vendas  (-" & TendenciaToleraMenos & "%   +" & yFrequencia_ToleraMais & "%)"

        ' OpenMode.Output replaces any earlier content. The html folder under AppData must already
        ' exist, or FileOpen raises an error. File numbers 1 and 2 left open by an earlier call
        ' that stopped part way are closed first.
        ' Both files stay open through all four passes and are closed only at the end.
        FileClose(1, 2)
        ' File number 1 is the screen page. Environ("AppData") gives the roaming application-data
        ' folder of the current user, so each Windows user gets a separate copy of the three
        ' files. Each PrintLine(1, ...) below appends one line and a line break to this file in
        ' the order the calls run. The page's markup is therefore exactly the sequence of calls,
        ' and moving a call moves its markup.
        FileOpen(1, Environ("AppData") & "\Cyreren\Análises\html\TelaValores.htm", OpenMode.Output)

        ' Zero body margins let the nested tables reach the edges of netControl1. The embedded
        ' style turns links grey, but the screen page writes no links, so on this page the style
        ' has no visible effect.
        PrintLine(1, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
        ' Three tables are opened here and none is closed on this line. The title and date rows
        ' that follow go inside the innermost one, which has cellpadding 3. The header's last
        ' PrintLine closes the inner two and keeps the outermost open for the band rows.
        PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr> <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
        ' cmbTipo.Text is shown as the unit caption exactly as the user sees it in the combo box.
        PrintLine(1, "<tr>" & _
                    "<td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Tendência (Expresso em " & cmbTipo.Text & ")</font></strong></font></p>" & _
                    "<font color='#333333' size='2' face='arial'><strong>")

        ' The reference date is printed day/month/year from three separate fields, in the same
        ' order in all three outputs.
        PrintLine(1, "<font size='1' face='verdana'>" & xDescricaoGrafico8a & " em " & _
            yFrequencia_DiaFinal1 & "/" & yFrequencia_MesFinal1 & "/" & yFrequencia_AnoFinal1 & "</font></strong></font><font size='1' face='verdana'><br>")

        ' The header ends with an open full-width table. The band sections write their rows into
        ' it, and the final PrintLine closes it.
        PrintLine(1, "<font color='#333333'>" & yFrequencia_ListHelpCampo & "</font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico8b & "</font></td></tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")



        ' File number 2 is the printable page. It repeats the screen layout and header and adds a
        ' footer with the user name.
        FileOpen(2, Environ("AppData") & "\Cyreren\Análises\html\relatorio8.htm", OpenMode.Output)
        ' The printable page opens with the same markup as the screen page, except that its body
        ' tag has no rightmargin attribute.
        PrintLine(2, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0'>")
        ' Same nesting as the screen page, but the innermost table also opens a row here. The next
        ' lines fill that row with a fixed-height cell instead of the unit caption.
        PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr> <td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr>")
        ' This 27-pixel cell holds an empty inner table. The printable page leaves a blank strip
        ' where the screen page shows "Tendência (Expresso em ...)", and cmbTipo.Text appears
        ' nowhere in file 2.
        PrintLine(2, "<td height='27'><table width='100%' border='0' cellspacing='0' cellpadding='0'>")

        ' Closes the placeholder table and its row, then opens the cell that holds the date line
        ' and the help text. From here on the printable header matches the screen header.
        PrintLine(2, "</tr></table></td></tr>" & _
                    "<tr><td> <font color='#333333' size='2' face='arial'><strong>")
        ' The date line matches the screen page. xDescricaoGrafico8a is used as it was set
        ' elsewhere, because this method assigns only xDescricaoGrafico8b.
        PrintLine(2, "<font size='1' face='verdana'>" & xDescricaoGrafico8a & " em " & _
            yFrequencia_DiaFinal1 & "/" & yFrequencia_MesFinal1 & "/" & yFrequencia_AnoFinal1 & "</font></strong></font><font size='1' face='verdana'><br>")

        ' This is the same open-table ending as on the screen page, so both pages take the band
        ' markup written below unchanged.
        PrintLine(2, "<font color='#333333'>" & yFrequencia_ListHelpCampo & "</font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico8b & "</font></td></tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")


        ' The export is kept in memory and written only after both pages are done. If anything
        ' fails before then, the previous tempxls8.dat is left as it was.
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        ' The writer is declared here but created only at the end, after both pages are closed and
        ' any old export file has been deleted.
        Dim file As System.IO.StreamWriter

        ' The export is an HTML table that spreadsheet programs can open, with five columns per
        ' data row.
        sb.AppendLine("<html><body><table>")
        ' The title row is bold through its style attribute and has a single cell. The data rows
        ' below use up to five cells, so in a spreadsheet the title sits in the first column.
        sb.AppendLine("<tr style=""font-weight: bold;"">")
        ' The 600px width widens only the first column, where the title and the customer names go.
        sb.AppendLine("<td style=""width: 600px;"">Cyreren Análises  -  TENDÊNCIAS expresso em (" & cmbTipo.Text & ")</td></tr>")
        ' The empty row is a spacer in the export. The same line opens each band in the export for
        ' the same reason.
        sb.AppendLine("<tr></tr>")

        ' The export's date line has no font markup. It is a plain one-cell row, so a spreadsheet
        ' places it in the first column like the title.
        sb.AppendLine("<tr><td>" & xDescricaoGrafico8a & " em " & _
                      yFrequencia_DiaFinal1 & "/" & yFrequencia_MesFinal1 & "/" & yFrequencia_AnoFinal1 & "</td></tr>")
        ' This row reuses the tolerance caption built at the top of the method, so the export
        ' states the same limits as both pages.
        sb.AppendLine("<tr><td>" & xDescricaoGrafico8b & "</td></tr>")

        '--------------------   Calculo Abaixo
        yFrequencia_Somando = 1
        ' i counts the customers printed in this pass. Headings go out when i first reaches 1, so
        ' a band with no customers prints no heading at all. yFrequencia_Somando restarts at 1
        ' because the arrays are read from index 1 through yFrequencia_SomaArray2 inclusive, and
        ' index 0 is never read. When yFrequencia_SomaArray2 is 0 the loop body never runs.
        i = 0
        ' Do Until tests before each iteration. With yFrequencia_SomaArray2 = 4 the body runs for
        ' indexes 1, 2, 3 and 4, and the loop exits when the counter reaches 5.
        Do Until yFrequencia_Somando > yFrequencia_SomaArray2

            ' The six measure tests are joined with Or inside the parentheses, and "And
            ' Frq3_NumCompras >= 3" is applied after them, so the purchase-count rule holds
            ' whichever measure is selected. VB's And and Or evaluate both operands. Every
            ' Tendencia array is therefore indexed at yFrequencia_Somando on every pass, not only
            ' the one that matches TendenciaTipoGrafico, so all six must reach index
            ' yFrequencia_SomaArray2. A row lands here when its variation is below minus
            ' TendenciaToleraMenos and is not zero. With TendenciaToleraMenos = 10, -10.5 is below
            ' and -10 is not.
            If (TendenciaTipoGrafico = Model.eTipoValor.Valor And TendenciaValores(yFrequencia_Somando) < TendenciaToleraMenos * -1 And TendenciaValores(yFrequencia_Somando) <> 0 Or TendenciaTipoGrafico = Model.eTipoValor.Rentabilidade And TendenciaRentabilidades(yFrequencia_Somando) < TendenciaToleraMenos * -1 And TendenciaRentabilidades(yFrequencia_Somando) <> 0 Or TendenciaTipoGrafico = Model.eTipoValor.Quantidade And TendenciaQuantidades(yFrequencia_Somando) < TendenciaToleraMenos * -1 And TendenciaQuantidades(yFrequencia_Somando) <> 0 Or TendenciaTipoGrafico = Model.eTipoValor.Litros And TendenciaLitros(yFrequencia_Somando) < TendenciaToleraMenos * -1 And TendenciaLitros(yFrequencia_Somando) <> 0 Or TendenciaTipoGrafico = Model.eTipoValor.Quilos And TendenciaQuilos(yFrequencia_Somando) < TendenciaToleraMenos * -1 And TendenciaQuilos(yFrequencia_Somando) <> 0 Or TendenciaTipoGrafico = Model.eTipoValor.Metros And TendenciaMetros(yFrequencia_Somando) < TendenciaToleraMenos * -1 And TendenciaMetros(yFrequencia_Somando) <> 0) And Frq3_NumCompras(yFrequencia_Somando) >= 3 Then

                ' i is not declared in this method, so its value outlives the call. That is why
                ' each of the four passes sets it back to 0 right before its loop, and a new pass
                ' must do the same.
                i = i + 1
                ' Only the first matching row takes this branch. The second and later customers of
                ' the band go straight to their own lines, so each band gets one heading.
                If i = 1 Then
                    sb.AppendLine("<tr></tr>")
                    ' The grey heading spans all five columns. With TendenciaToleraMenos = 10 the
                    ' export caption reads "Abaixo da média histórica (-10%", while the page
                    ' headings below read "(- 10%)" with a space after the minus.
                    sb.AppendLine("<tr style=""background-color: #bebebe;""><td colspan=""5"">Abaixo da média histórica (-" & TendenciaToleraMenos & "%</td></tr>")
                    ' This opens the grey band heading and leaves the inner table open for the
                    ' customer rows. The next band's closing run, or the end of the page, closes
                    ' it.
                    PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Abaixo da média histórica (- " & TendenciaToleraMenos & "%)</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                    ' The printable page gets the same heading markup and, like the screen page,
                    ' keeps the same inner table open for its customer rows.
                    PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Abaixo da média histórica (- " & TendenciaToleraMenos & "%)</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")


                    ' Five header cells match the five-column data rows written below. The "Média
                    ' histórica" column holds the interval on the first row and the average amount
                    ' on the second.
                    sb.AppendLine("<tr><td><b>" & yFrequencia_ElementoList & "</b></td>")
                    ' These column labels go into the export once per band that has customers, not
                    ' once for the whole report. A band with no customers adds none of them.
                    sb.AppendLine("<td><b>Nº compras</b></td>")
                    sb.AppendLine("<td><b>Média histórica</b></td>")
                    sb.AppendLine("<td><b>Última compra</b></td>")
                    sb.AppendLine("<td><b>Variação</b></td></tr>")

                    ' In this band only, the screen page starts its column headings with an extra
                    ' empty bold cell. The other bands and the printable page go straight to the
                    ' row that holds yFrequencia_ElementoList.
                    PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><td><strong><font size='1' face='verdana'></font></strong></td>")
                    ' yFrequencia_ElementoList is the first column title here, as it is in the
                    ' export and on the printable page.
                    PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><td><strong><font size='1' face='verdana'>" & yFrequencia_ElementoList & " </font></strong></td>")
                    ' The remaining four labels are fixed text and match the export headings word
                    ' for word, so the columns carry the same names in all three outputs.
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Nº compras</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Média histórica</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Última compra</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Variação</font></strong></td></tr>")
                    ' An empty row separates the column headings from the first customer entry on
                    ' the page.
                    PrintLine(1, "<tr><td><font size='1' face='verdana'><br></font></td></tr>")

                    ' The printable page repeats the five headings and the blank spacer row,
                    ' without the extra empty cell that the screen page has in this band.
                    PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><td><strong><font size='1' face='verdana'>" & yFrequencia_ElementoList & "</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Nº compras</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Média histórica</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Última compra</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Variação</font></strong></td></tr>")
                    PrintLine(2, "<tr><td><font size='1' face='verdana'><br></font></td></tr>")

                End If
                ' In this band only, the export writes a spacer row before each customer. The
                ' within, above and no-history passes write their customers one after another with
                ' no spacer.
                sb.AppendLine("<tr></tr>")
                ' In the export each customer takes two rows. The first has name, count, interval
                ' and days since the last purchase. The second, written by the measure branch,
                ' starts with two empty cells. That puts the average amount under "Média
                ' histórica", the last amount and date under "Última compra", and the variation in
                ' the fifth column.
                sb.AppendLine("<tr><td>" & Frq3_EscalaEle(yFrequencia_Somando) & "</td>")
                ' This is the same Frq3_NumCompras value that the band test required to be at
                ' least 3, so in the three band passes the count shown is 3 or more.
                sb.AppendLine("<td><p align=Left>" & Frq3_NumCompras(yFrequencia_Somando) & "</p></td>")

                ' On the pages the first line of an entry holds name, count, interval and days
                ' since the last purchase. The last-purchase cell is left open. The measure branch
                ' then writes the variation cell and ends the row. After that it writes blank
                ' cells and the average and last-purchase amounts.
                PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Frq3_EscalaEle(yFrequencia_Somando) & "</font></td>")
                ' Each page cell goes to the printable page right after the screen page, so the
                ' two files grow in step, one entry at a time.
                PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Frq3_EscalaEle(yFrequencia_Somando) & "</font></td>")
                ' "####0" always shows at least one digit, so zero purchases prints "0". The
                ' export writes the same count without Format.
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_NumCompras(yFrequencia_Somando), "####0") & " </td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_NumCompras(yFrequencia_Somando), "####0") & " </td>")
                ' The export writes the interval and days without Format, so a fractional value
                ' keeps its decimals in the current culture. On the pages "###0" drops them: 12.4
                ' prints as "12".
                sb.AppendLine("<td>a cada " & Frq3_PadraoIntervaloDias(yFrequencia_Somando) & " dias compra</td>")

                ' This closing </tr> ends the first export row of the entry. The measure branch
                ' then starts the second row on its own, so the two rows always come in this
                ' order.
                sb.AppendLine("<td>" & Frq3_UltimaVendaNumDias(yFrequencia_Somando) & " dias atrás comprou</td></tr>")


                ' The interval cell reads "a cada N dias compra". With an interval of 30.6, "###0"
                ' rounds to "31" on both pages, while the export shows the raw value.
                PrintLine(1, "<td><font size='1' face='verdana'>a cada " & Format(Frq3_PadraoIntervaloDias(yFrequencia_Somando), "###0") & " dias compra</font></td>")
                ' "####0" also rounds the days since the last purchase. A purchase made today, 0
                ' days, prints "0" and not an empty cell.
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaNumDias(yFrequencia_Somando), "####0") & " dias atrás comprou ")
                PrintLine(2, "<td><font size='1' face='verdana'>a cada " & Format(Frq3_PadraoIntervaloDias(yFrequencia_Somando), "###0") & " dias compra</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaNumDias(yFrequencia_Somando), "####0") & " dias atrás comprou ")

                ' Each branch must read the same arrays its condition tested: Valor with
                ' TendenciaValores, Rentab with TendenciaRentabilidades, Quant with
                ' TendenciaQuantidades, then Litros, Quilos and Metros. A new eTipoValor needs a
                ' term in all four conditions and a branch in all four passes. Without them a
                ' customer of that type with 3 or more purchases matches no section and is left
                ' out of the report.
                If TendenciaTipoGrafico = Model.eTipoValor.Valor Then

                    ' "###,###,###" rounds to whole units and uses the current culture's group
                    ' separator: 1234567.8 prints as "1.234.568" under pt-BR and "1,234,568" under
                    ' en-US. Because only "#" placeholders are used, zero prints as nothing and
                    ' leaves "R$ " alone.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>R$ " & Format(Frq3_PadraoIntervaloValor(yFrequencia_Somando), "###,###,###") & "</p></td>")

                    ' The date is added with ToString, so it shows in the default text form of
                    ' whatever Frq3_UltimaData holds at this index.
                    sb.AppendLine("<td>R$ " & Format(Frq3_UltimaVendaValor(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando).ToString & "</td>")

                    ' "##,##0.0" keeps one decimal and at least one integer digit: -12.34 prints
                    ' as "-12.3" and 0.04 as "0.0".
                    sb.AppendLine("<td>" & Format(TendenciaValores(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")
                    ' This cell ends the first page row of the entry. On the screen page the
                    ' variation appears only here.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaValores(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")


                    ' Two blank cells under the name and count columns move the average and the
                    ' last amount into the third and fourth columns of the screen page.
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    ' Frq3_PadraoIntervaloValor is the amount shown under "Média histórica". It
                    ' uses the same whole-unit pattern as the export, so 1234.9 shows as "R$
                    ' 1.235" in both under pt-BR.
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_PadraoIntervaloValor(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    ' The last purchase amount and its date share one cell. Here the date is
                    ' joined with & rather than ToString.
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaValor(yFrequencia_Somando), "###,###,###") & " em " & _
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    ' The printable page uses the same "##,##0.0" pattern. A variation of -25.06
                    ' shows as "-25.1%" in all three outputs.
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaValores(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    ' The printable page writes only one blank cell here. Its average therefore
                    ' lands in the second column, one column to the left of where the screen page
                    ' puts it.
                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_PadraoIntervaloValor(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaValor(yFrequencia_Somando), "###,###,###") & " em " & _
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")


                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Rentabilidade Then

                    ' Profitability is shown as a currency amount with the same whole-unit pattern
                    ' as sales value.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>R$ " & Format(Frq3_PadraoIntervaloRentab(yFrequencia_Somando), "###,###,###") & "</p></td>")

                    ' Same layout as the sales-value branch, reading the Rentab arrays instead.
                    ' The last profitability amount and the date share the fourth export column.
                    sb.AppendLine("<td>R$ " & Format(Frq3_UltimaVendaRentab(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando).ToString & "</td>")

                    ' The variation comes from TendenciaRentabilidades, the same array the band
                    ' condition tested for this measure, so the printed value always agrees with
                    ' the band it appears in.
                    sb.AppendLine("<td>" & Format(TendenciaRentabilidades(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")

                    ' Screen page variation cell for profitability. It closes the first page row
                    ' of the entry, as in the other branches.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaRentabilidades(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    ' Two blank cells, as in the sales-value branch, keep the profitability
                    ' average and last amount under their headings on the screen page.
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_PadraoIntervaloRentab(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaRentab(yFrequencia_Somando), "###,###,###") & " em " & _
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaRentabilidades(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    ' One blank cell on the printable page, the same as for every other measure
                    ' there.
                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_PadraoIntervaloRentab(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaRentab(yFrequencia_Somando), "###,###,###") & " em " & _
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Quantidade Then

                    ' Units use the whole-number pattern with no "R$" prefix.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>" & Format(Frq3_PadraoIntervaloQuant(yFrequencia_Somando), "###,###,###") & "</p></td>")

                    ' Quantities have no currency prefix. The last quantity and its date share the
                    ' fourth export column.
                    sb.AppendLine("<td>" & Format(Frq3_UltimaVendaQuant(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando).ToString & "</td>")

                    ' The variation comes from TendenciaQuantidades, which matches the quantity
                    ' term of the band test.
                    sb.AppendLine("<td>" & Format(TendenciaQuantidades(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaQuantidades(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    ' Quantities use whole units on the pages too. 1500.4 prints as "1,500" under
                    ' en-US and "1.500" under pt-BR.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloQuant(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuant(yFrequencia_Somando), "###,###,###") & " em " & _
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaQuantidades(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    ' Printable page average and last quantity, after its single blank cell.
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloQuant(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuant(yFrequencia_Somando), "###,###,###") & " em " & _
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Litros Then
                    ' In this pass the export uses "###,###.###", which drops trailing zeros,
                    ' while the pages use ".000". The same 2.5 litres shows as "2.5" in the export
                    ' and "2.500" on the pages.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>" & Format(Frq3_PadraoIntervaloLitros(yFrequencia_Somando), "###,###.###") & "</p></td>")

                    ' With 1234.5678 litres, "###,###.###" gives "1,234.568" under en-US: at most
                    ' three decimals, rounded, with trailing zeros dropped.
                    sb.AppendLine("<td>" & Format(Frq3_UltimaVendaLitros(yFrequencia_Somando), "###,###.###") & " em " & Frq3_UltimaData(yFrequencia_Somando).ToString & "</td>")

                    ' The litres variation keeps the shared one-decimal percentage pattern, so
                    ' only the amounts differ between measures, not the variation format.
                    sb.AppendLine("<td>" & Format(TendenciaLitros(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")

                    ' Screen page variation for litres. It closes the first page row, as in the
                    ' other branches.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaLitros(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    ' ".000" always prints three decimals: 2.5 prints as "2.500" and 1234.5 as
                    ' "1.234.500" under pt-BR.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloLitros(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    ' The last litres value also gets three fixed decimals on the pages, followed
                    ' by its date in the same cell.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaLitros(yFrequencia_Somando), "###,###.000") & " em " & _
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaLitros(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloLitros(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaLitros(yFrequencia_Somando), "###,###.000") & " em " & _
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Quilos Then

                    ' Quilos follow the Litros layout exactly, including the export's
                    ' "###,###.###" in this band against ".000" on the pages.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>" & Format(Frq3_PadraoIntervaloQuilos(yFrequencia_Somando), "###,###.###") & "</p></td>")

                    sb.AppendLine("<td>" & Format(Frq3_UltimaVendaQuilos(yFrequencia_Somando), "###,###.###") & " em " & Frq3_UltimaData(yFrequencia_Somando).ToString & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaQuilos(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")

                    ' Screen page variation for kilos, from TendenciaQuilos, the array the Quilos
                    ' term of the band test used.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaQuilos(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloQuilos(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuilos(yFrequencia_Somando), "###,###.000") & " em " & _
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaQuilos(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloQuilos(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuilos(yFrequencia_Somando), "###,###.000") & " em " & _
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Metros Then
                    ' Metros use the same layout. Only the array names differ from the Litros and
                    ' Quilos branches.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>" & Format(Frq3_PadraoIntervaloMetros(yFrequencia_Somando), "###,###.###") & "</p></td>")

                    sb.AppendLine("<td>" & Format(Frq3_UltimaVendaMetros(yFrequencia_Somando), "###,###.###") & " em " & Frq3_UltimaData(yFrequencia_Somando).ToString & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaMetros(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")

                    ' Screen page variation for metres, from TendenciaMetros, the array the Metros
                    ' term of the band test used.
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaMetros(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloMetros(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaMetros(yFrequencia_Somando), "###,###.000") & " em " & _
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaMetros(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloMetros(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaMetros(yFrequencia_Somando), "###,###.000") & " em " & _
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                End If

            End If

            ' The increment sits outside the If, so rows that fail the test still advance. Moving
            ' it inside would leave the loop stuck on the first row that does not match.
            yFrequencia_Somando = yFrequencia_Somando + 1

        Loop

        '--------------------   Calculo Dentro
        yFrequencia_Somando = 1
        ' Same counter rule as the first pass: i restarts so this band prints its own heading
        ' once, and only if it has at least one customer.
        i = 0
        ' Second full scan over the same indexes. Each pass reads every row again and keeps only
        ' the rows of its own band, so the order of sections on the pages comes from the order of
        ' the passes, not from the data.
        Do Until yFrequencia_Somando > yFrequencia_SomaArray2


            ' Both limits are inclusive. With TendenciaToleraMenos = 10 and yFrequencia_ToleraMais
            ' = 15 the band runs from -10 to 15. Zero is excluded because it belongs to the
            ' no-history section.
            If (TendenciaTipoGrafico = Model.eTipoValor.Valor And TendenciaValores(yFrequencia_Somando) >= TendenciaToleraMenos * -1 And TendenciaValores(yFrequencia_Somando) <= yFrequencia_ToleraMais And TendenciaValores(yFrequencia_Somando) <> 0 Or TendenciaTipoGrafico = Model.eTipoValor.Rentabilidade And TendenciaRentabilidades(yFrequencia_Somando) >= TendenciaToleraMenos * -1 And TendenciaRentabilidades(yFrequencia_Somando) <= yFrequencia_ToleraMais And TendenciaRentabilidades(yFrequencia_Somando) <> 0 Or TendenciaTipoGrafico = Model.eTipoValor.Quantidade And TendenciaQuantidades(yFrequencia_Somando) >= TendenciaToleraMenos * -1 And TendenciaQuantidades(yFrequencia_Somando) <= yFrequencia_ToleraMais And TendenciaQuantidades(yFrequencia_Somando) <> 0 Or TendenciaTipoGrafico = Model.eTipoValor.Litros And TendenciaLitros(yFrequencia_Somando) >= TendenciaToleraMenos * -1 And TendenciaLitros(yFrequencia_Somando) <= yFrequencia_ToleraMais And TendenciaLitros(yFrequencia_Somando) <> 0 Or TendenciaTipoGrafico = Model.eTipoValor.Quilos And TendenciaQuilos(yFrequencia_Somando) >= TendenciaToleraMenos * -1 And TendenciaQuilos(yFrequencia_Somando) <= yFrequencia_ToleraMais And TendenciaQuilos(yFrequencia_Somando) <> 0 Or TendenciaTipoGrafico = Model.eTipoValor.Metros And TendenciaMetros(yFrequencia_Somando) >= TendenciaToleraMenos * -1 And TendenciaMetros(yFrequencia_Somando) <= yFrequencia_ToleraMais And TendenciaMetros(yFrequencia_Somando) <> 0) And Frq3_NumCompras(yFrequencia_Somando) >= 3 Then

                ' Counts matches in the within band only, because i was reset just before this
                ' loop.
                i = i + 1

                ' First match of the within band: it closes what came before, then writes this
                ' band's headings once.
                If i = 1 Then
                    ' Spacer and grey heading in the export. With 10 and 15 the caption reads
                    ' "Dentro da média histórica (entre -10% e + 15%".
                    sb.AppendLine("<tr></tr>")
                    sb.AppendLine("<tr style=""background-color: #bebebe;""><td colspan=""5"">Dentro da média histórica (entre -" & _
                                  TendenciaToleraMenos & "% e + " & yFrequencia_ToleraMais & "%</td></tr>")
                    ' This closes the cells and tables left open by whatever was written before,
                    ' whether the page header or an earlier band. It then opens a spacer row and a
                    ' new full-width table, so every band heading sits in the same outer layout.
                    ' It is the same closing run that ends the page header, which is why the first
                    ' band needs no such line.
                    PrintLine(1, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'></font></td></tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                    ' The printable page gets the same closing run, so its band nesting matches
                    ' the screen page's.
                    PrintLine(2, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'></font></td></tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                    ' Screen heading for the within band. With 10 and 15 it reads "(entre -10%  e
                    ' +15%)".
                    PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Dentro da média histórica (entre -" & TendenciaToleraMenos & "%  e +" & yFrequencia_ToleraMais & "%)</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                    PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Dentro da média histórica (entre -" & TendenciaToleraMenos & "%  e +" & yFrequencia_ToleraMais & "%)</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")

                    ' The export column headings are repeated for this band, word for word the
                    ' same as the below band's.
                    sb.AppendLine("<tr><td><b>" & yFrequencia_ElementoList & "</b></td>")
                    sb.AppendLine("<td><b>Nº compras</b></td>")
                    sb.AppendLine("<td><b>Média histórica</b></td>")
                    sb.AppendLine("<td><b>Última compra</b></td>")
                    sb.AppendLine("<td><b>Variação</b></td></tr>")

                    ' Unlike the below band, the screen headings here start directly with the
                    ' yFrequencia_ElementoList cell, with no extra empty bold cell.
                    PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><td><strong><font size='1' face='verdana'>" & yFrequencia_ElementoList & "</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Nº compras</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Média histórica</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Última compra</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Variação</font></strong></td></tr>")
                    PrintLine(1, "<tr><td><font size='1' face='verdana'><br></font></td></tr>")


                    ' Printable page headings for the within band, in the same order as on the
                    ' screen page.
                    PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><td><strong><font size='1' face='verdana'>" & yFrequencia_ElementoList & "</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Nº compras</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Média histórica</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Última compra</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Variação</font></strong></td></tr>")
                    PrintLine(2, "<tr><td><font size='1' face='verdana'><br></font></td></tr>")

                End If
                ' From this pass on, the export writes no spacer row before each customer, so
                ' within-band entries follow one another directly.
                sb.AppendLine("<tr><td>" & Frq3_EscalaEle(yFrequencia_Somando) & "</td>")
                sb.AppendLine("<td><p align=Left>" & Frq3_NumCompras(yFrequencia_Somando) & "</p></td>")


                PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Frq3_EscalaEle(yFrequencia_Somando) & "</font></td>")
                PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Frq3_EscalaEle(yFrequencia_Somando) & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_NumCompras(yFrequencia_Somando), "####0") & " </td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_NumCompras(yFrequencia_Somando), "####0") & " </td>")
                ' The interval and the days since the last purchase go into the export without
                ' Format, as in the first pass, so they keep any decimals.
                sb.AppendLine("<td>a cada " & Frq3_PadraoIntervaloDias(yFrequencia_Somando) & " dias compra</td>")

                sb.AppendLine("<td>" & Frq3_UltimaVendaNumDias(yFrequencia_Somando) & " dias atrás comprou </td></tr>")


                ' The pages round the interval with "###0" and the days with "####0", the same as
                ' in the below band.
                PrintLine(1, "<td><font size='1' face='verdana'>a cada " & Format(Frq3_PadraoIntervaloDias(yFrequencia_Somando), "###0") & " dias compra</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaNumDias(yFrequencia_Somando), "####0") & " dias atrás comprou ")
                PrintLine(2, "<td><font size='1' face='verdana'>a cada " & Format(Frq3_PadraoIntervaloDias(yFrequencia_Somando), "###0") & " dias compra</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaNumDias(yFrequencia_Somando), "####0") & " dias atrás comprou ")

                ' The branch choice follows TendenciaTipoGrafico as in the first pass. A value
                ' that matches none of the six cases writes no second row and no variation cell
                ' for the entry.
                If TendenciaTipoGrafico = Model.eTipoValor.Valor Then
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>R$ " & Format(Frq3_PadraoIntervaloValor(yFrequencia_Somando), "###,###,###") & "</p></td>")

                    ' In this pass the export joins the date with & rather than ToString.
                    sb.AppendLine("<td>R$ " & Format(Frq3_UltimaVendaValor(yFrequencia_Somando), "###,###,###") & "em " & Frq3_UltimaData(yFrequencia_Somando) & "</td>")

                    ' Variation for sales value in the export's fifth column, with the shared
                    ' one-decimal pattern.
                    sb.AppendLine("<td>" & Format(TendenciaValores(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaValores(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")


                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_PadraoIntervaloValor(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaValor(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaValores(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_PadraoIntervaloValor(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaValor(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")


                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Rentabilidade Then

                    ' Profitability branch: the same cells as sales value, fed from the Rentab
                    ' arrays and TendenciaRentabilidades.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>R$ " & Format(Frq3_PadraoIntervaloRentab(yFrequencia_Somando), "###,###,###") & "</p></td>")

                    sb.AppendLine("<td>R$ " & Format(Frq3_UltimaVendaRentab(yFrequencia_Somando), "###,###,###") & "em " & Frq3_UltimaData(yFrequencia_Somando) & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaRentabilidades(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaRentabilidades(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_PadraoIntervaloRentab(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaRentab(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaRentabilidades(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_PadraoIntervaloRentab(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaRentab(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Quantidade Then

                    ' Quantity branch: whole-number formatting and no currency prefix, the same as
                    ' in the below band.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>" & Format(Frq3_PadraoIntervaloQuant(yFrequencia_Somando), "###,###,###") & "</p></td>")

                    sb.AppendLine("<td>" & Format(Frq3_UltimaVendaQuant(yFrequencia_Somando), "###,###,###") & "em " & Frq3_UltimaData(yFrequencia_Somando) & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaQuantidades(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaQuantidades(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloQuant(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuant(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaQuantidades(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloQuant(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuant(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Litros Then
                    ' In this pass and the next the export uses ".000" as the pages do, so 2.5
                    ' shows as "2.500" in all three outputs.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>" & Format(Frq3_PadraoIntervaloLitros(yFrequencia_Somando), "###,###.000") & "</p></td>")

                    ' The last litres value gets three fixed decimals here too, so the export and
                    ' the pages show the same figure in this band.
                    sb.AppendLine("<td>" & Format(Frq3_UltimaVendaLitros(yFrequencia_Somando), "###,###.000") & "em " & Frq3_UltimaData(yFrequencia_Somando) & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaLitros(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaLitros(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloLitros(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaLitros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaLitros(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloLitros(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaLitros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Quilos Then

                    ' In this band, kilos use the fixed three-decimal pattern in all three
                    ' outputs.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>" & Format(Frq3_PadraoIntervaloQuilos(yFrequencia_Somando), "###,###.000") & "</p></td>")

                    sb.AppendLine("<td>" & Format(Frq3_UltimaVendaQuilos(yFrequencia_Somando), "###,###.000") & "em " & Frq3_UltimaData(yFrequencia_Somando) & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaQuilos(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaQuilos(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloQuilos(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuilos(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaQuilos(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloQuilos(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuilos(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Metros Then
                    ' Metres also use ".000" in the export in this band.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>" & Format(Frq3_PadraoIntervaloMetros(yFrequencia_Somando), "###,###.000") & "</p></td>")

                    sb.AppendLine("<td>" & Format(Frq3_UltimaVendaMetros(yFrequencia_Somando), "###,###.000") & "em " & Frq3_UltimaData(yFrequencia_Somando) & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaMetros(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaMetros(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloMetros(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaMetros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaMetros(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloMetros(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaMetros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                End If
            End If

            ' Same increment rule as the first pass: it must stay outside the If.
            yFrequencia_Somando = yFrequencia_Somando + 1

        Loop

        '--------------------   Calculo acima
        yFrequencia_Somando = 1
        ' Same counter rule: the heading for this band appears only when at least one customer is
        ' above the upper tolerance.
        i = 0
        ' Third scan: customers whose selected variation is above the upper tolerance and who have
        ' at least 3 purchases.
        Do Until yFrequencia_Somando > yFrequencia_SomaArray2

            ' Unlike the other two bands there is no "<> 0" test. A zero variation stays out of
            ' this band only because zero is not greater than yFrequencia_ToleraMais while that
            ' tolerance is zero or positive. A value equal to the tolerance counts as within: with
            ' 15, a variation of 15.0 stays in the previous section and 15.05 comes here.
            If (TendenciaTipoGrafico = Model.eTipoValor.Valor And TendenciaValores(yFrequencia_Somando) > yFrequencia_ToleraMais Or TendenciaTipoGrafico = Model.eTipoValor.Rentabilidade And TendenciaRentabilidades(yFrequencia_Somando) > yFrequencia_ToleraMais Or TendenciaTipoGrafico = Model.eTipoValor.Quantidade And TendenciaQuantidades(yFrequencia_Somando) > yFrequencia_ToleraMais Or TendenciaTipoGrafico = Model.eTipoValor.Litros And TendenciaLitros(yFrequencia_Somando) > yFrequencia_ToleraMais Or TendenciaTipoGrafico = Model.eTipoValor.Quilos And TendenciaQuilos(yFrequencia_Somando) > yFrequencia_ToleraMais Or TendenciaTipoGrafico = Model.eTipoValor.Metros And TendenciaMetros(yFrequencia_Somando) > yFrequencia_ToleraMais) And Frq3_NumCompras(yFrequencia_Somando) >= 3 Then

                ' Counts above-band customers only, after the reset before the loop.
                i = i + 1

                ' The heading and the closing run are written only for the first above-band
                ' customer.
                If i = 1 Then
                    sb.AppendLine("<tr></tr>")
                    ' With yFrequencia_ToleraMais = 15 the export caption reads "Acima da média
                    ' histórica (+15%".
                    sb.AppendLine("<tr style=""background-color: #bebebe;""><td colspan=""5"">Acima da média histórica (+" & yFrequencia_ToleraMais & "%</td></tr>")

                    ' The same closing run as in the within band. If the within band printed
                    ' nothing, this run comes straight after the below band's rows or after the
                    ' page header.
                    PrintLine(1, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'></font></td></tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                    PrintLine(2, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'></font></td></tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")

                    ' Screen heading for the above band. With 15 it reads "(+15%)".
                    PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Acima da média histórica (+" & yFrequencia_ToleraMais & "%)</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                    PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Acima da média histórica (+" & yFrequencia_ToleraMais & "%)</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                    ' The export column headings are repeated once more for this band.
                    sb.AppendLine("<tr><td><b>" & yFrequencia_ElementoList & "</b></td>")
                    sb.AppendLine("<td><b>Nº compras</b></td>")
                    sb.AppendLine("<td><b>Média histórica</b></td>")
                    sb.AppendLine("<td><b>Última compra</b></td>")
                    sb.AppendLine("<td><b>Variação</b></td></tr>")

                    ' The screen headings start with yFrequencia_ElementoList, as in the within
                    ' band.
                    PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><td><strong><font size='1' face='verdana'>" & yFrequencia_ElementoList & "</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Nº compras</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Média histórica</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Última compra</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Variação</font></strong></td></tr>")
                    PrintLine(1, "<tr><td><font size='1' face='verdana'><br></font></td></tr>")

                    PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><td><strong><font size='1' face='verdana'>" & yFrequencia_ElementoList & "</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Nº compras</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Média histórica</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Última compra</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Variação</font></strong></td></tr>")
                    PrintLine(2, "<tr><td><font size='1' face='verdana'><br></font></td></tr>")

                End If

                ' Name and count cells for an above-band customer, laid out as in the other bands.
                sb.AppendLine("<tr><td>" & Frq3_EscalaEle(yFrequencia_Somando) & "</td>")
                sb.AppendLine("<td><p align=Left>" & Frq3_NumCompras(yFrequencia_Somando) & "</p></td>")

                PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Frq3_EscalaEle(yFrequencia_Somando) & "</font></td>")
                PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Frq3_EscalaEle(yFrequencia_Somando) & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_NumCompras(yFrequencia_Somando), "####0") & " </td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_NumCompras(yFrequencia_Somando), "####0") & " </td>")
                ' Raw interval and days-since text in the export, as in the earlier passes.
                sb.AppendLine("<td>a cada " & Frq3_PadraoIntervaloDias(yFrequencia_Somando) & " dias compra</td>")
                sb.AppendLine("<td>" & Frq3_UltimaVendaNumDias(yFrequencia_Somando) & " dias atrás comprou </td></tr>")

                ' On the pages the interval and days are rounded with the same patterns as in the
                ' earlier bands.
                PrintLine(1, "<td><font size='1' face='verdana'>a cada " & Format(Frq3_PadraoIntervaloDias(yFrequencia_Somando), "###0") & " dias compra</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaNumDias(yFrequencia_Somando), "####0") & " dias atrás comprou ")
                PrintLine(2, "<td><font size='1' face='verdana'>a cada " & Format(Frq3_PadraoIntervaloDias(yFrequencia_Somando), "###0") & " dias compra</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaNumDias(yFrequencia_Somando), "####0") & " dias atrás comprou ")

                ' The measure branches in this band mirror those of the within band. Only the
                ' source rows differ, not the layout.
                If TendenciaTipoGrafico = Model.eTipoValor.Valor Then

                    ' Second export row for sales value: two empty cells, then the average under
                    ' "Média histórica".
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>R$  " & Format(Frq3_PadraoIntervaloValor(yFrequencia_Somando), "###,###,###") & "</p></td>")

                    sb.AppendLine("<td>R$ " & Format(Frq3_UltimaVendaValor(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaValores(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaValores(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")


                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_PadraoIntervaloValor(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaValor(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaValores(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_PadraoIntervaloValor(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaValor(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Rentabilidade Then

                    ' The profitability average goes in the third export column.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>R$  " & Format(Frq3_PadraoIntervaloRentab(yFrequencia_Somando), "###,###,###") & "</p></td>")

                    sb.AppendLine("<td>R$ " & Format(Frq3_UltimaVendaRentab(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaRentabilidades(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaRentabilidades(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")


                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_PadraoIntervaloRentab(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaRentab(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaRentabilidades(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_PadraoIntervaloRentab(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaRentab(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Quantidade Then

                    ' The quantity average, in whole units with no prefix.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>" & Format(Frq3_PadraoIntervaloQuant(yFrequencia_Somando), "###,###,###") & "</p></td>")

                    sb.AppendLine("<td>" & Format(Frq3_UltimaVendaQuant(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaQuantidades(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaQuantidades(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")


                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloQuant(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuant(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaQuantidades(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloQuant(yFrequencia_Somando), "###,###,###") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuant(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Litros Then
                    ' In this band, litres also use ".000" in the export, as in the within band.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>" & Format(Frq3_PadraoIntervaloLitros(yFrequencia_Somando), "###,###.000") & "</p></td>")

                    sb.AppendLine("<td>" & Format(Frq3_UltimaVendaLitros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaLitros(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaLitros(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloLitros(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaLitros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaLitros(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloLitros(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaLitros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Quilos Then

                    ' Kilos, with three fixed decimals in all outputs.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>" & Format(Frq3_PadraoIntervaloQuilos(yFrequencia_Somando), "###,###.000") & "</p></td>")

                    sb.AppendLine("<td>" & Format(Frq3_UltimaVendaQuilos(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaQuilos(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaQuilos(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")


                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloQuilos(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuilos(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaQuilos(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloQuilos(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuilos(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Metros Then
                    ' Metres, with three fixed decimals in all outputs.
                    sb.AppendLine("<tr><td></td><td></td><td><p align=Left>" & Format(Frq3_PadraoIntervaloMetros(yFrequencia_Somando), "###,###.000") & "</p></td>")

                    sb.AppendLine("<td>" & Format(Frq3_UltimaVendaMetros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</td>")

                    sb.AppendLine("<td>" & Format(TendenciaMetros(yFrequencia_Somando), "##,##0.0") & "%</td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(TendenciaMetros(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloMetros(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaMetros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(TendenciaMetros(yFrequencia_Somando), "##,##0.0") & "%</font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_PadraoIntervaloMetros(yFrequencia_Somando), "###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaMetros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                End If
            End If

            ' Same increment rule as in the earlier passes.
            yFrequencia_Somando = yFrequencia_Somando + 1

        Loop

        '--------------------   Calculo Sem Media Historica, menos de 3 compras
        yFrequencia_Somando = 1
        ' Same counter rule. This pass is last so customers without a usable average appear after
        ' all three bands.
        i = 0
        ' Fourth and last scan over the same rows, for customers that fit none of the three bands.
        Do Until yFrequencia_Somando > yFrequencia_SomaArray2
            ' This condition has no outer parentheses. And binds tighter than Or, so it reads as
            ' "(selected measure is zero) Or fewer than 3 purchases". A customer with under 3
            ' purchases comes here whatever its variation. The "<> 0" and ">= 3" guards in the
            ' first three passes keep these customers out of the bands, so each customer appears
            ' in exactly one section when both tolerances are zero or positive. With tolerances 10
            ' and 15 and 5 purchases: -12 goes below, -10 within, 15 within, 15.1 above and 0
            ' here. With 2 purchases every value lands here.
            If TendenciaTipoGrafico = Model.eTipoValor.Valor And TendenciaValores(yFrequencia_Somando) = 0 Or TendenciaTipoGrafico = Model.eTipoValor.Rentabilidade And TendenciaRentabilidades(yFrequencia_Somando) = 0 Or TendenciaTipoGrafico = Model.eTipoValor.Quantidade And TendenciaQuantidades(yFrequencia_Somando) = 0 Or TendenciaTipoGrafico = Model.eTipoValor.Litros And TendenciaLitros(yFrequencia_Somando) = 0 Or TendenciaTipoGrafico = Model.eTipoValor.Quilos And TendenciaQuilos(yFrequencia_Somando) = 0 Or TendenciaTipoGrafico = Model.eTipoValor.Metros And TendenciaMetros(yFrequencia_Somando) = 0 Or Frq3_NumCompras(yFrequencia_Somando) < 3 Then

                ' Counts no-history customers, after the reset before the loop.
                i = i + 1

                ' The no-history heading and the closing run are written only for the first such
                ' customer.
                If i = 1 Then
                    sb.AppendLine("<tr></tr>")
                    ' The export heading is fixed text with no tolerance values, because this
                    ' section does not depend on them.
                    sb.AppendLine("<tr style=""background-color: #bebebe;""><td colspan=""5"">Sem média histórica (menos de 3 compras)</td></tr>")

                    ' The same closing run as in the other bands, so the no-history section sits
                    ' in its own full-width table.
                    PrintLine(1, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'></font></td></tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                    PrintLine(2, "<font color='#333333'></font></font><br><font size='1' face='verdana' color='#333333'></font></td></tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                    ' The screen and printable headings carry the same fixed text as the export
                    ' heading.
                    PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Sem média histórica (menos de 3 compras)</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                    PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Sem média histórica (menos de 3 compras)</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")

                    ' The export column headings are kept even though the "Média histórica" and
                    ' "Variação" columns stay empty in this section.
                    sb.AppendLine("<tr><td><b>" & yFrequencia_ElementoList & "</b></td>")
                    sb.AppendLine("<td><b>Nº compras</b></td>")
                    sb.AppendLine("<td><b>Média histórica</b></td>")
                    sb.AppendLine("<td><b>Última compra</b></td>")
                    sb.AppendLine("<td><b>Variação</b></td></tr>")

                    ' The screen page headings for this section, with the same five labels.
                    PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><td><strong><font size='1' face='verdana'>" & yFrequencia_ElementoList & "</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Nº compras</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Média histórica</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Última compra</font></strong></td>")
                    PrintLine(1, "<td><strong><font size='1' face='verdana'>Variação</font></strong></td></tr>")
                    PrintLine(1, "<tr><td><font size='1' face='verdana'><br></font></td></tr>")

                    PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><td><strong><font size='1' face='verdana'>" & yFrequencia_ElementoList & "</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Nº compras</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Média histórica</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Última compra</font></strong></td>")
                    PrintLine(2, "<td><strong><font size='1' face='verdana'>Variação</font></strong></td></tr>")
                    PrintLine(2, "<tr><td><font size='1' face='verdana'><br></font></td></tr>")

                End If

                ' In this section the count is below 3, or 3 or more when the selected measure's
                ' variation is exactly zero.
                sb.AppendLine("<tr><td>" & Frq3_EscalaEle(yFrequencia_Somando) & "</td>")
                sb.AppendLine("<td><p align=Left>" & Frq3_NumCompras(yFrequencia_Somando) & "</p></td>")

                PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Frq3_EscalaEle(yFrequencia_Somando) & "</font></td>")
                PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Frq3_EscalaEle(yFrequencia_Somando) & "</font></td>")
                ' The count still uses "####0", so 2 purchases prints "2".
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_NumCompras(yFrequencia_Somando), "####0") & " </td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_NumCompras(yFrequencia_Somando), "####0") & " </td>")
                ' A customer here has no average, so the "Média histórica" cell stays empty and
                ' only the days since the last purchase are shown on the first row.
                sb.AppendLine("<td></td><td>" & Frq3_UltimaVendaNumDias(yFrequencia_Somando) & " dias atrás comprou </td>")

                ' On the pages the interval cell is empty here too, which keeps the days-since
                ' value in the fourth column.
                PrintLine(1, "<td><font size='1' face='verdana'></font></td>")
                ' The days since the last purchase are the only history figure this section shows
                ' on the first row.
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaNumDias(yFrequencia_Somando), "####0") & " dias atrás comprou ")
                PrintLine(2, "<td><font size='1' face='verdana'></font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaNumDias(yFrequencia_Somando), "####0") & " dias atrás comprou ")

                If TendenciaTipoGrafico = Model.eTipoValor.Valor Then

                    ' Three empty cells put the last amount and date under "Última compra". The
                    ' variation column stays empty for this section.
                    sb.AppendLine("<tr><td></td><td></td><td></td><td>R$ " & Format(Frq3_UltimaVendaValor(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "   </td></tr>")
                    ' On the pages this empty cell takes the place of the variation and ends the
                    ' first row of the entry.
                    PrintLine(1, "<td><font size='1' face='verdana'></font></td></tr>")

                    ' Screen page second row: two blank cells and an empty one put the last amount
                    ' in the fourth column, under "Última compra".
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaValor(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                    ' On the printable page the first row also ends with an empty variation cell,
                    ' as on the screen page.
                    PrintLine(2, "<td><font size='1' face='verdana'></font></td></tr>")

                    ' The printable page writes one blank and one empty cell, so its last amount
                    ' lands in the third column.
                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaValor(yFrequencia_Somando), "###,###,###") & " em " &
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Rentabilidade Then

                    ' Profitability: only the last amount and its date, in the fourth export
                    ' column.
                    sb.AppendLine("<tr><td></td><td></td><td></td><td>R$ " & Format(Frq3_UltimaVendaRentab(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "   </td></tr>")
                    PrintLine(1, "<td><font size='1' face='verdana'></font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaRentab(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                    PrintLine(2, "<td><font size='1' face='verdana'></font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Frq3_UltimaVendaRentab(yFrequencia_Somando), "###,###,###") & " em " &
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Quantidade Then

                    ' Quantity: the last amount in whole units, with no prefix.
                    sb.AppendLine("<tr><td></td><td></td><td></td><td>" & Format(Frq3_UltimaVendaQuant(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "   </td></tr>")
                    PrintLine(1, "<td><font size='1' face='verdana'></font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuant(yFrequencia_Somando), "###,###,###") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                    PrintLine(2, "<td><font size='1' face='verdana'></font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuant(yFrequencia_Somando), "###,###,###") & " em " &
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Litros Then

                    ' Litres: the last amount with three fixed decimals in the export, matching
                    ' the pages.
                    sb.AppendLine("<tr><td></td><td></td><td></td><td>" & Format(Frq3_UltimaVendaLitros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "   </td></tr>")
                    PrintLine(1, "<td><font size='1' face='verdana'></font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaLitros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                    PrintLine(2, "<td><font size='1' face='verdana'></font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaLitros(yFrequencia_Somando), "###,###.000") & " em " &
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Quilos Then

                    ' Kilos: the last amount with three fixed decimals.
                    sb.AppendLine("<tr><td></td><td></td><td></td><td>" & Format(Frq3_UltimaVendaQuilos(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "   </td></tr>")
                    PrintLine(1, "<td><font size='1' face='verdana'></font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuilos(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                    PrintLine(2, "<td><font size='1' face='verdana'></font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaQuilos(yFrequencia_Somando), "###,###.000") & " em " &
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                ElseIf TendenciaTipoGrafico = Model.eTipoValor.Metros Then
                    ' Metres: the last amount with three fixed decimals.
                    sb.AppendLine("<tr><td></td><td></td><td></td><td>" & Format(Frq3_UltimaVendaMetros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "   </td></tr>")
                    PrintLine(1, "<td><font size='1' face='verdana'></font></td></tr>")

                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'></font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaMetros(yFrequencia_Somando), "###,###.000") & " em " & Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")

                    PrintLine(2, "<td><font size='1' face='verdana'></font></td></tr>")

                    PrintLine(2, "<td><font size='1' face='verdana'><br></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'></font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Frq3_UltimaVendaMetros(yFrequencia_Somando), "###,###.000") & " em " &
                        Frq3_UltimaData(yFrequencia_Somando) & "</font></td>")
                End If

            End If

            ' Same increment rule: it sits outside the If, so every index from 1 to
            ' yFrequencia_SomaArray2 is visited once.
            yFrequencia_Somando = yFrequencia_Somando + 1
        Loop
        ' FileClose must come before Navigate so the control reads a complete, flushed file rather
        ' than a partly written one.
        PrintLine(1, "<td width='20'>&nbsp;</td></tr></table></body></html>")
        ' Only file 1 is closed here. File 2 stays open so its footer can still be written.
        FileClose(1)

        ' The page is loaded from disk, so it shows what was just written to TelaValores.htm. A
        ' local path given to Uri becomes a file URI.
        netControl1.Navigate(New Uri(Environ("AppData") & "\Cyreren\Análises\html\TelaValores.htm"))


        ' Printable footer. It closes the open band table and adds the generated-by line, which
        ' the screen page does not carry.
        PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr><tr> <td><div align='right'><font color='#666666' size='1' face='verdana'>Relat&oacute;rio gerado pelo Cyreren Análises - </font><font size='1' face='verdana'><a href='http://www.exemplo.example' target='_blank'>www.exemplo.example</a></font></div></td>")
        ' The user name cell is written even when xNomeUsuario is empty, so the printable page
        ' always ends with this row.
        PrintLine(2, "<tr><td><div align='right'><font color='#666666' size='1' face='verdana'>" & xNomeUsuario & "</td></tr>")
        ' Closes the printable page's outer table and the document.
        PrintLine(2, "<td width='20'>&nbsp;</td></tr></table></body></html>")
        ' File 2 is closed only after its footer, so relrelatorio8.htm is complete once this line
        ' runs.
        FileClose(2)

        ' Spacer row before the export footer.
        sb.AppendLine("<tr></tr>")


        ' The export adds the user name only when xNomeUsuario is not empty; otherwise the footer
        ' shows the plain generated-by line.
        If xNomeUsuario <> "" Then
            ' With a user name, the export footer reads "Relatório gerado pelo Cyreren Análises
            ' para - " followed by the name.
            sb.AppendLine("<tr><td><b><font  size='1'>Relatório gerado pelo Cyreren Análises para - " & xNomeUsuario & "</font></b></td>")
        Else
            sb.AppendLine("<tr><td><b><font  size='1'>Relatório gerado pelo Cyreren Análises</font></b></td>")
        End If
        ' Closes the export table and document. sb now holds the whole export.
        sb.AppendLine("</table></body></html>")


        ' Dir returns an empty string when the file does not exist, so Kill runs only for an
        ' existing file. Kill raises an error if another program holds the file open, and then
        ' nothing new is written.
        If Dir(Environ("AppData") & "\Cyreren\Análises\html\tempxls8.dat") > "" Then
            ' Deleting the old file first means the writer below starts from an empty
            ' tempxls8.dat.
            Kill(Environ("AppData") & "\Cyreren\Análises\html\tempxls8.dat")
        End If
        ' ISO-8859-1 stores one byte per character, so accented labels such as "Média", "Nº" and
        ' "Última" keep their single-byte form. A character outside Latin-1 in a customer name is
        ' written as "?".
        file = New StreamWriter(Environ("AppData") & "\Cyreren\Análises\html\tempxls8.dat", False, System.Text.Encoding.GetEncoding("ISO-8859-1"))
        ' The whole export is written in one call from the buffer built above.
        file.Write(sb.ToString())

        ' Flush pushes buffered text to disk and Close releases the file. Dispose afterwards has
        ' nothing left to release.
        file.Flush()
        file.Close()
        file.Dispose()

    End Sub


    ''' <summary>
    ''' RedimensionaForm is part of the iFormFilho contract. Its body is empty, so calling it
    ''' changes nothing on this form.
    ''' </summary>
    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
    End Sub

    ''' <summary>
    ''' IniciaTela is also required by iFormFilho and also has an empty body, so calling it changes
    ''' nothing on this form.
    ''' </summary>
    Public Sub IniciaTela() Implements iFormFilho.IniciaTela
    End Sub

End Class

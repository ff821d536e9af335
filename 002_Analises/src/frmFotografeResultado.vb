Imports System.Text
Imports System.IO
Imports System.Linq
Imports Cyreren.Core
Imports Cyreren.Core.Model
Imports Cyreren.Core.Data
Imports Cyreren.Analises.Model.Pesquisas
Imports Dapper

Partial Friend Class frmFotografeResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    ''' <summary>
    ''' Builds the comparison in one pass over the item arrays. It writes relatorio6.htm (file 2),
    ''' the on-screen page temp.htm (file 1) and the spreadsheet tempxls6.dat, then draws a
    ''' three-bar chart sized from largura and altura. The growth section must be produced before
    ''' the regression section, because the accumulators are shared and reset between them.
    ''' </summary>
    Public Sub GeraGrafico(ByVal largura As Integer, ByVal altura As Integer)

        ' The bar is shown before any file is touched and is hidden again by the last statement of
        ' the method. Every run that reaches the end therefore leaves it invisible, whichever view
        ' ends up selected.
        barraProgresso.Visible = True
        ' 20 is the first checkpoint. The value stays there while both HTML files, the spreadsheet
        ' and the chart are built, and moves to 50 and then 100 only after all of them are
        ' finished.
        barraProgresso.Value = 20
        ' File number 2 is the standalone report. OpenMode.Output truncates any previous content,
        ' and FileOpen throws when the folder does not exist.
        ' File numbers 1 and 2 left open by an earlier call that stopped part way are closed first.
        FileClose(1, 2)
        ' Every file this method writes lives in the same html folder under the AppData
        ' environment variable: relatorio6.htm, temp.htm, TelaGrafico6.png and tempxls6.dat. The
        ' path is rebuilt from Environ at each use rather than kept in a variable.
        FileOpen(2, Environ("AppData") & "\Cyreren\Análises\html\relatorio6.htm", OpenMode.Output)

        ' The report gets its own complete HTML skeleton. The style block turns links grey, and
        ' the body has no left or top margin, so the tables start at the window edge.
        PrintLine(2, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0'>")

        ' Three nested tables are opened here for the heading block. The closing tags written
        ' after the description lines end them, so any heading line added here must sit between
        ' these two points.
        PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr> <td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr>")
        PrintLine(2, "<td height='27'><table width='100%' border='0' cellspacing='0' cellpadding='0'>")

        ' The strong tag opened here wraps the unit line written by whichever cmbTipo branch
        ' matches. That line's own markup closes the tag.
        PrintLine(2, "</tr></table></td></tr><tr><td> <font color='#333333' size='2' face='arial'><strong>")

        ' cmbTipo.Text must match one of the six strings exactly, including case. Any other text
        ' writes no unit line here and matches no branch below.
        If cmbTipo.Text = "Valores" Then
            ' In the report the unit comes in brackets ahead of the main description, for example
            ' "(Valores) " followed by xDescricaoGrafico66a. The on-screen page instead puts the
            ' unit into a separate grey heading.
            PrintLine(2, "<font size='1' face='verdana'>" & "(Valores) " & xDescricaoGrafico66a & "</font></strong></font><font size='1' face='verdana'><br>")
        End If
        If cmbTipo.Text = "Rentabilidade" Then
            PrintLine(2, "<font size='1' face='verdana'>" & "(Rentabilidade) " & xDescricaoGrafico66a & "</font></strong></font><font size='1' face='verdana'><br>")
        End If
        If cmbTipo.Text = "Quantidades" Then
            ' The bracketed word written for this choice is the singular "Quantidade", while the
            ' combo text it is compared against is "Quantidades".
            PrintLine(2, "<font size='1' face='verdana'>" & "(Quantidade) " & xDescricaoGrafico66a & "</font></strong></font><font size='1' face='verdana'><br>")
        End If
        If cmbTipo.Text = "Litros" Then
            PrintLine(2, "<font size='1' face='verdana'>" & "(Litros) " & xDescricaoGrafico66a & "</font></strong></font><font size='1' face='verdana'><br>")
        End If
        If cmbTipo.Text = "Quilos" Then
            PrintLine(2, "<font size='1' face='verdana'>" & "(Quilos) " & xDescricaoGrafico66a & "</font></strong></font><font size='1' face='verdana'><br>")
        End If
        If cmbTipo.Text = "Metros" Then
            PrintLine(2, "<font size='1' face='verdana'>" & "(Metros) " & xDescricaoGrafico66a & "</font></strong></font><font size='1' face='verdana'><br>")
        End If
        ' The second and third description lines are written unconditionally. The report therefore
        ' carries xDescricaoGrafico66b and xDescricaoGrafico66c even when no unit line matched
        ' above.
        PrintLine(2, "<font color='#000000' size='1' face='arial'><strong>" & xDescricaoGrafico66b & "</strong></font> </font></font><br>")
        PrintLine(2, "<font color='#000000' size='1' face='arial'><strong>" & xDescricaoGrafico66c & "</strong></font> </font></font><br>")
        ' This closes the heading tables and opens the outer table that both section headers and
        ' their item rows are written into.
        PrintLine(2, "</tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")

        ' These are class fields, not locals. They must be zeroed on every call, or a second run
        ' would add onto the previous totals and counts.
        yDetecta_ContaFaixaQuantidadeEvolucao = 0
        yDetecta_ContaFaixaQuantidadeRegressao = 0
        yDetecta_ContaFaixaValorEvolucao = 0
        yDetecta_ContaFaixaValorRegressao = 0
        yDetecta_TotalFotografado = 0
        yDetecta_TotalComparado = 0
        yDetecta_TotalGeralFotografado = 0
        yDetecta_TotalGeralComparado = 0


        ' File number 1 is the page shown in netControl1. Both file numbers stay in use until the
        ' FileClose calls near the end, so any output added in between must use them or pick a
        ' free number.
        FileOpen(1, Environ("AppData") & "\Cyreren\Análises\html\temp.htm", OpenMode.Output)

        ' The on-screen copy repeats the report's skeleton and adds a zero right margin. This is
        ' the file netControl1 navigates to once it has been closed.
        PrintLine(1, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")

        PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr> <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")

        If cmbTipo.Text = "Valores" Then
            ' On screen the unit becomes a grey heading, "Fotografia (Expresso em ...)", above the
            ' description lines. When cmbTipo.Text matches none of the six strings, that heading
            ' is left out and only the descriptions are written.
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>" & "Fotografia (Expresso em Valores)" & "</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        End If
        If cmbTipo.Text = "Rentabilidade" Then
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>" & "Fotografia (Expresso em Rentabilidade)" & "</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        End If
        If cmbTipo.Text = "Quantidades" Then
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>" & "Fotografia (Expresso em Quantidades)" & "</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        End If
        If cmbTipo.Text = "Litros" Then
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>" & "Fotografia (Expresso em Litros)" & "</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        End If
        If cmbTipo.Text = "Quilos" Then
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>" & "Fotografia (Expresso em Quilos)" & "</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        End If
        If cmbTipo.Text = "Metros" Then
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>" & "Fotografia (Expresso em Metros)" & "</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        End If
        ' Unlike the report, the on-screen main description has no unit prefix, because the
        ' heading just written already names the unit.
        PrintLine(1, "<font size='1' face='verdana'>" & xDescricaoGrafico66a & "</font></strong></font><font size='1' face='verdana'><br>")
        PrintLine(1, "<font color='#333333'>" & xDescricaoGrafico66b & "</font></strong></font><font size='1' face='verdana'><br>")
        ' This closes the heading tables of the on-screen page and opens its outer table, in the
        ' same place where the report's matching line does.
        PrintLine(1, "<font color='#333333'>" & xDescricaoGrafico66c & "</font></font></td></tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")

        ' The spreadsheet content is built entirely in memory. It is written to disk only after
        ' both HTML files are finished and closed.
        Dim planilha As StringBuilder = New StringBuilder

        ' The writer is only declared here. It is created, written, flushed and closed in one
        ' block near the end, after both HTML files have been closed.
        Dim arquivoPlanilha As StreamWriter = Nothing

        ' The spreadsheet file is an HTML table, even though it is saved with a .dat extension.
        planilha.AppendLine("<html><body><table>")
        ' The row opened here is closed by the title cell that the matching cmbTipo branch
        ' appends.
        planilha.AppendLine("<tr style=""font-weight: bold;"">")

        If cmbTipo.Text = "Valores" Then
            ' A fixed 600px width on this first cell widens the first column. The item
            ' descriptions and the "totais" labels written into that column further down share
            ' that width.
            planilha.AppendLine("<td style=""width: 600px;"">Cyreren Análises  -  FOTOGRAFE em valores</td></tr>")
        ElseIf cmbTipo.Text = "Rentabilidade" Then
            planilha.AppendLine("<td style=""width: 600px;"">Cyreren Análises  -  FOTOGRAFE em rentabilidade</td></tr>")
        ElseIf cmbTipo.Text = "Quantidades" Then
            planilha.AppendLine("<td style=""width: 600px;"">Cyreren Análises  -  FOTOGRAFE em quantidades</td></tr>")
        ElseIf cmbTipo.Text = "Litros" Then
            planilha.AppendLine("<td style=""width: 600px;"">Cyreren Análises  -  FOTOGRAFE em litros</td></tr>")
        ElseIf cmbTipo.Text = "Quilos" Then
            planilha.AppendLine("<td style=""width: 600px;"">Cyreren Análises  -  FOTOGRAFE em quilos</td></tr>")
        ElseIf cmbTipo.Text = "Metros" Then
            planilha.AppendLine("<td style=""width: 600px;"">Cyreren Análises  -  FOTOGRAFE em metros</td></tr>")
        End If

        ' Empty rows like this one act as blank spacer lines between blocks of the spreadsheet.
        planilha.AppendLine("<tr></tr>")

        ' The three description lines go into the first column, one per row, without the unit
        ' prefix that the title row already carries.
        planilha.AppendLine("<tr><td>" & xDescricaoGrafico66a & "</td></tr>")
        planilha.AppendLine("<tr><td>" & xDescricaoGrafico66b & "</td></tr>")
        planilha.AppendLine("<tr><td>" & xDescricaoGrafico66c & "</td></tr>")

        ' First() throws InvalidOperationException when no entry in ModuloGlobal.Tipos has the
        ' selected TipoColuna. This happens before the section headers that use Abrangencia are
        ' written.
        Dim Abrangencia = (From t In ModuloGlobal.Tipos Where t.TipoColuna = ModuloGlobal.FotografeTipo.Value).First().DescricaoPlural

        ' The first line ends the heading tables. The second opens the growth section with its
        ' grey title bar and the inner table that the item rows go into. The same pair is then
        ' written to the report so both files keep the same structure.
        PrintLine(1, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr></table></td></tr>")
        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Evolução nas Vendas</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
        PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr></table></td></tr>")
        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Evolução nas Vendas</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")

        ' The first column header is Abrangencia, the plural description of the selected
        ' TipoColuna. The item column is therefore titled after the kind of element being
        ' compared. The other four headers are fixed.
        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>" & Abrangencia & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Período A</font></strong></td><td><strong><font size='1' face='verdana'>Período B</font></strong></td><td><strong><font size='1' face='verdana'>Diferença</font></strong></td><td><strong><font size='1' face='verdana'>Variação</font></strong></td></tr>")
        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>" & Abrangencia & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Período A</font></strong></td><td><strong><font size='1' face='verdana'>Período B</font></strong></td><td><strong><font size='1' face='verdana'>Diferença</font></strong></td><td><strong><font size='1' face='verdana'>Variação</font></strong></td></tr>")

        planilha.AppendLine("<tr></tr>")

        planilha.AppendLine("<tr style=""font-weight: bold;"">")
        planilha.AppendLine("<td>EVOLUÇÃO NAS VENDAS</td></tr>")
        ' The spreadsheet header uses the same five columns as the HTML tables: element, Período
        ' A, Período B, Diferença and Variação.
        planilha.AppendLine("<tr><td><b><p align=Left>" & Abrangencia & "</p></b></td>")
        planilha.AppendLine("<td><b>Período A</b></td>")
        planilha.AppendLine("<td><b>Período B</b></td>")
        planilha.AppendLine("<td><b>Diferença</b></td>")
        planilha.AppendLine("<td><b>Variação</b></td></tr>")

        planilha.AppendLine("<tr></tr>")

        ' The item arrays are read from index 1 up to and including yDetecta_Contador, so index 0
        ' is never used. With yDetecta_Contador at 0, both sections are empty and only their
        ' headers and totals are written.
        IndMatriz2 = 1

        ' IndMatriz2 is a class field, not a local. After this loop ends it holds
        ' yDetecta_Contador + 1 until it is set back to 1 for the regression pass.
        Do Until IndMatriz2 > yDetecta_Contador
            ' An item goes into the growth section only when its percentage for the selected type
            ' is above zero. VB's And and Or do not short-circuit, so all six percentage arrays
            ' are read for every index whatever the type. Each of them must therefore hold an
            ' element at every index up to yDetecta_Contador.
            If (((cmbTipo.Text = "Valores") And (Fto_Valor_Per(IndMatriz2) > 0)) Or ((cmbTipo.Text = "Rentabilidade") And (Fto_Rentab_Per(IndMatriz2) > 0)) Or ((cmbTipo.Text = "Quantidades") And (Fto_Quant_Per(IndMatriz2) > 0)) Or ((cmbTipo.Text = "Litros") And (Fto_QuantLT_Per(IndMatriz2) > 0)) Or ((cmbTipo.Text = "Quilos") And (Fto_QuantKG_Per(IndMatriz2) > 0)) Or ((cmbTipo.Text = "Metros") And (Fto_QuantMT_Per(IndMatriz2) > 0))) Then
                ' Each qualifying item opens one row with its description in all three outputs.
                ' The value cells that complete the row come from the branch matching
                ' cmbTipo.Text.
                PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Fto_Descricao(IndMatriz2) & "</font></td>")
                PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Fto_Descricao(IndMatriz2) & "</font></td>")
                planilha.AppendLine("<tr><td>" & Fto_Descricao(IndMatriz2) & "</td>")

                If cmbTipo.Text = "Valores" Then
                    ' VB's Format with "#" placeholders prints nothing for the integer part of
                    ' zero, so 0 would come out as "R$ .00". A zero value is therefore shown as
                    ' "-" instead.
                    If Not Fto_Valor_Atu(IndMatriz2) = 0 Then
                        ' Each row writes the _Atu value under Período A and the _Ant value under
                        ' Período B, following the header order. Format groups thousands and keeps
                        ' two decimals using the current culture's separators. For example, 1234.5
                        ' comes out as 1,234.50 or 1.234,50 depending on that culture.
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Valor_Atu(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Valor_Atu(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    ' This is the Período B cell. The same zero-to-dash rule is applied to it
                    ' independently, so a row can show a dash in one period and an amount in the
                    ' other.
                    If Not Fto_Valor_Ant(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Valor_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Valor_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    ' The difference is Período A minus Período B. For example, 1,500.00 and
                    ' 1,200.00 give R$ 300.00.
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Valor_Atu(IndMatriz2) - Fto_Valor_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Valor_Atu(IndMatriz2) - Fto_Valor_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    ' A variation of exactly 100 is written as an empty cell in both HTML files.
                    ' The spreadsheet row below still carries the number.
                    If Not Fto_Valor_Per(IndMatriz2) = 100 Then
                        ' "####.00" has no leading zero, so a variation under 1 prints as, for
                        ' example, ".50%". Negative values keep their minus sign.
                        PrintLine(1, "<td><font size='1' face='verdana'> " & Format(Fto_Valor_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'> " & Format(Fto_Valor_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'></font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'></font></td></tr>")
                    End If

                    ' The spreadsheet cells carry no "R$" or "%", so each cell holds only the
                    ' formatted number.
                    planilha.AppendLine("<td>" & Format(Fto_Valor_Atu(IndMatriz2), "###,###,###,###.00") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_Valor_Ant(IndMatriz2), "###,###,###,###.00") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_Valor_Atu(IndMatriz2) - Fto_Valor_Ant(IndMatriz2), "###,###,###,###.00") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_Valor_Per(IndMatriz2), "####.00") & "</td></tr>")

                    ' Only rows that passed the growth test are added. Until the grand totals are
                    ' seeded after the loop, these two accumulators describe the growth section
                    ' alone.
                    yDetecta_TotalFotografado = yDetecta_TotalFotografado + Fto_Valor_Atu(IndMatriz2)
                    yDetecta_TotalComparado = yDetecta_TotalComparado + Fto_Valor_Ant(IndMatriz2)
                ElseIf cmbTipo.Text = "Rentabilidade" Then
                    ' Rentabilidade uses the same money layout as Valores, with "R$" and two
                    ' decimals, but reads the _Rentab_ arrays.
                    If Not Fto_Rentab_Atu(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Rentab_Atu(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Rentab_Atu(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    If Not Fto_Rentab_Ant(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Rentab_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Rentab_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Rentab_Atu(IndMatriz2) - Fto_Rentab_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Rentab_Atu(IndMatriz2) - Fto_Rentab_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    If Not Fto_Rentab_Per(IndMatriz2) = 100 Then
                        PrintLine(1, "<td><font size='1' face='verdana'> " & Format(Fto_Rentab_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'> " & Format(Fto_Rentab_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'></font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'></font></td></tr>")
                    End If

                    planilha.AppendLine("<td>" & Format(Fto_Rentab_Atu(IndMatriz2), "###,###,###,###.00") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_Rentab_Ant(IndMatriz2), "###,###,###,###.00") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_Rentab_Atu(IndMatriz2) - Fto_Rentab_Ant(IndMatriz2), "###,###,###,###.00") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_Rentab_Per(IndMatriz2), "####.00") & "</td></tr>")

                    yDetecta_TotalFotografado = yDetecta_TotalFotografado + Fto_Rentab_Atu(IndMatriz2)
                    yDetecta_TotalComparado = yDetecta_TotalComparado + Fto_Rentab_Ant(IndMatriz2)
                ElseIf cmbTipo.Text = "Quantidades" Then
                    If Not Fto_Quant_Atu(IndMatriz2) = 0 Then
                        ' Quantities are shown without decimals. Format rounds any fractional
                        ' part, so 12.6 is displayed as 13. The three leading spaces take the
                        ' place of the "R$ " prefix used for money.
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_Quant_Atu(IndMatriz2), "###,###,###,###") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_Quant_Atu(IndMatriz2), "###,###,###,###") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    If Not Fto_Quant_Ant(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_Quant_Ant(IndMatriz2), "###,###,###,###") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_Quant_Ant(IndMatriz2), "###,###,###,###") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    ' With the "###" pattern, a zero difference in units prints as an empty cell,
                    ' not as 0.
                    PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_Quant_Atu(IndMatriz2) - Fto_Quant_Ant(IndMatriz2), "###,###,###,###") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_Quant_Atu(IndMatriz2) - Fto_Quant_Ant(IndMatriz2), "###,###,###,###") & "</font></td>")
                    If Not Fto_Quant_Per(IndMatriz2) = 100 Then
                        PrintLine(1, "<td><font size='1' face='verdana'> " & Format(Fto_Quant_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'> " & Format(Fto_Quant_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'></font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'></font></td></tr>")
                    End If

                    ' The spreadsheet uses "##0" where the HTML uses "###". A zero then prints as
                    ' 0 rather than as an empty cell.
                    planilha.AppendLine("<td>" & Format(Fto_Quant_Atu(IndMatriz2), "###,###,###,##0") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_Quant_Ant(IndMatriz2), "###,###,###,##0") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_Quant_Atu(IndMatriz2) - Fto_Quant_Ant(IndMatriz2), "###,###,###,##0") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_Quant_Per(IndMatriz2), "####.00") & "</td></tr>")

                    yDetecta_TotalFotografado = yDetecta_TotalFotografado + Fto_Quant_Atu(IndMatriz2)
                    yDetecta_TotalComparado = yDetecta_TotalComparado + Fto_Quant_Ant(IndMatriz2)
                ElseIf cmbTipo.Text = "Litros" Then
                    If Not Fto_QuantLT_Atu(IndMatriz2) = 0 Then
                        ' Litres, kilos and metres are shown with three decimals in both HTML
                        ' files. For example, 1234.5 becomes 1,234.500 under a culture that groups
                        ' with commas.
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantLT_Atu(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantLT_Atu(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    If Not Fto_QuantLT_Ant(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantLT_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantLT_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantLT_Atu(IndMatriz2) - Fto_QuantLT_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantLT_Atu(IndMatriz2) - Fto_QuantLT_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    If Not Fto_QuantLT_Per(IndMatriz2) = 100 Then
                        PrintLine(1, "<td><font size='1' face='verdana'> " & Format(Fto_QuantLT_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'> " & Format(Fto_QuantLT_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'></font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'></font></td></tr>")
                    End If

                    ' Litres are rounded to whole units in the spreadsheet, while both HTML files
                    ' show three decimals. The kilos and metres branches below do the same.
                    planilha.AppendLine("<td>" & Format(Fto_QuantLT_Atu(IndMatriz2), "###,###,###,##0") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_QuantLT_Ant(IndMatriz2), "###,###,###,##0") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_QuantLT_Atu(IndMatriz2) - Fto_QuantLT_Ant(IndMatriz2), "###,###,###,##0") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_QuantLT_Per(IndMatriz2), "####.00") & "</td></tr>")

                    yDetecta_TotalFotografado = yDetecta_TotalFotografado + Fto_QuantLT_Atu(IndMatriz2)
                    yDetecta_TotalComparado = yDetecta_TotalComparado + Fto_QuantLT_Ant(IndMatriz2)
                ElseIf cmbTipo.Text = "Quilos" Then
                    If Not Fto_QuantKG_Atu(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantKG_Atu(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantKG_Atu(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    If Not Fto_QuantKG_Ant(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantKG_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantKG_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantKG_Atu(IndMatriz2) - Fto_QuantKG_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantKG_Atu(IndMatriz2) - Fto_QuantKG_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    If Not Fto_QuantKG_Per(IndMatriz2) = 100 Then
                        PrintLine(1, "<td><font size='1' face='verdana'> " & Format(Fto_QuantKG_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'> " & Format(Fto_QuantKG_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'></font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'></font></td></tr>")
                    End If

                    planilha.AppendLine("<td>" & Format(Fto_QuantKG_Atu(IndMatriz2), "###,###,###,##0") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_QuantKG_Ant(IndMatriz2), "###,###,###,##0") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_QuantKG_Atu(IndMatriz2) - Fto_QuantKG_Ant(IndMatriz2), "###,###,###,##0") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_QuantKG_Per(IndMatriz2), "####.00") & "</td></tr>")

                    yDetecta_TotalFotografado = yDetecta_TotalFotografado + Fto_QuantKG_Atu(IndMatriz2)
                    yDetecta_TotalComparado = yDetecta_TotalComparado + Fto_QuantKG_Ant(IndMatriz2)
                ElseIf cmbTipo.Text = "Metros" Then
                    If Not Fto_QuantMT_Atu(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantMT_Atu(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantMT_Atu(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    If Not Fto_QuantMT_Ant(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantMT_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantMT_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantMT_Atu(IndMatriz2) - Fto_QuantMT_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantMT_Atu(IndMatriz2) - Fto_QuantMT_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    If Not Fto_QuantMT_Per(IndMatriz2) = 100 Then
                        PrintLine(1, "<td><font size='1' face='verdana'> " & Format(Fto_QuantMT_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'> " & Format(Fto_QuantMT_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'></font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'></font></td></tr>")
                    End If

                    planilha.AppendLine("<td>" & Format(Fto_QuantMT_Atu(IndMatriz2), "###,###,###,##0") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_QuantMT_Ant(IndMatriz2), "###,###,###,##0") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_QuantMT_Atu(IndMatriz2) - Fto_QuantMT_Ant(IndMatriz2), "###,###,###,##0") & "</td>")
                    planilha.AppendLine("<td>" & Format(Fto_QuantMT_Per(IndMatriz2), "####.00") & "</td></tr>")

                    yDetecta_TotalFotografado = yDetecta_TotalFotografado + Fto_QuantMT_Atu(IndMatriz2)
                    yDetecta_TotalComparado = yDetecta_TotalComparado + Fto_QuantMT_Ant(IndMatriz2)
                End If
                ' Each growth row adds one to this count whatever the type. The count appears in
                ' the chart legend next to Abrangencia.
                yDetecta_ContaFaixaQuantidadeEvolucao = yDetecta_ContaFaixaQuantidadeEvolucao + 1
            End If
            IndMatriz2 = IndMatriz2 + 1
        Loop
        ' A zero Período A total is printed as "-" for the same blank-zero reason as the item
        ' cells. The difference cell after it has no such check.
        If Not yDetecta_TotalFotografado = 0 Then
            ' Valores and Rentabilidade share the money format and Quantidades has no decimals.
            ' Any other text, including Litros, Quilos, Metros and an unmatched value, falls
            ' through to the three-decimal branch.
            If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
                PrintLine(1, "<td></td><td nowrap><font size='1' face='verdana'><b>R$ " & Format(yDetecta_TotalFotografado, "###,###,###,###.00") & "</b></font></td>")
                PrintLine(2, "<td></td><td nowrap><font size='1' face='verdana'><b>R$ " & Format(yDetecta_TotalFotografado, "###,###,###,###.00") & "</b></font></td>")
            ElseIf cmbTipo.Text = "Quantidades" Then
                PrintLine(1, "<td></td><td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado, "###,###,###,###") & "</b></font></td>")
                PrintLine(2, "<td></td><td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado, "###,###,###,###") & "</b></font></td>")
            Else
                PrintLine(1, "<td></td><td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado, "###,###,###,###.000") & "</b></font></td>")
                PrintLine(2, "<td></td><td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado, "###,###,###,###.000") & "</b></font></td>")
            End If

        Else
            ' A leading empty cell shifts the totals one column right, so they line up under
            ' Período A, Período B and Diferença, while the description column stays blank.
            PrintLine(1, "<td></td><td nowrap><font size='1' face='verdana'><b>-</b></font></td>")
            PrintLine(2, "<td></td><td nowrap><font size='1' face='verdana'><b>-</b></font></td>")
        End If
        If Not yDetecta_TotalComparado = 0 Then
            If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
                PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yDetecta_TotalComparado, "###,###,###,###.00") & "</b></font></td>")
                PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yDetecta_TotalComparado, "###,###,###,###.00") & "</b></font></td>")
            ElseIf cmbTipo.Text = "Quantidades" Then
                PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalComparado, "###,###,###,###") & "</b></font></td>")
                PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalComparado, "###,###,###,###") & "</b></font></td>")
            Else
                PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalComparado, "###,###,###,###.000") & "</b></font></td>")
                PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalComparado, "###,###,###,###.000") & "</b></font></td>")
            End If
        Else
            PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>-</b></font></td>")
            PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>-</b></font></td>")
        End If
        ' The total difference is the growth Período A total minus the growth Período B total. It
        ' is written with the same three format branches as the two totals before it.
        If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
            PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###,###.00") & "</b></font></td>")
            PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###,###.00") & "</b></font></td>")
        ElseIf cmbTipo.Text = "Quantidades" Then
            PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###,###") & "</b></font></td>")
            PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###,###") & "</b></font></td>")
        Else
            PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###,###.000") & "</b></font></td>")
            PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###,###.000") & "</b></font></td>")
        End If
        ' The total variation is 100 minus Período B as a percentage of Período A. For example, A
        ' = 200 and B = 150 give 100 - 75 = 25.00%.
        PrintLine(1, CelulaVariacaoTotal())
        PrintLine(2, CelulaVariacaoTotal())

        planilha.AppendLine("<tr></tr>")
        planilha.AppendLine("<tr><td><b>totais</b></td>")
        If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
            ' In the spreadsheet, money totals use "###,###,###.00" and every other type uses
            ' "###,###,###,###". Litre, kilo and metre totals therefore have no decimals in this
            ' row, although the HTML totals show three.
            planilha.AppendLine("<td><b>" & Format(yDetecta_TotalFotografado, "###,###,###.00") & "</b></td>")
            planilha.AppendLine("<td><b>" & Format(yDetecta_TotalComparado, "###,###,###.00") & "</b></td>")
            planilha.AppendLine("<td><b>" & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###.00") & "</b></td>")
        Else
            planilha.AppendLine("<td><b>" & Format(yDetecta_TotalFotografado, "###,###,###,###") & "</b></td>")
            planilha.AppendLine("<td><b>" & Format(yDetecta_TotalComparado, "###,###,###,###") & "</b></td>")
            planilha.AppendLine("<td><b>" & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###,###") & "</b></td>")
        End If
        ' The spreadsheet copy of the growth variation also checks the Período A total first. When
        ' that total is not positive, it writes 0 as the variation.
        If yDetecta_TotalFotografado > 0 Then
            ' The same formula as the HTML total cell is used here, without the "%" sign. For
            ' example, A = 1,000 and B = 1,100 give 100 - 110 = -10.00.
            planilha.AppendLine("<td><b>" & Format(100 - (yDetecta_TotalComparado * 100 / yDetecta_TotalFotografado), "####.00") & "</b></td></tr>")
        Else
            planilha.AppendLine("<td>0<td></tr>")
        End If

        ' The growth totals seed the grand totals before the accumulators are reset. The
        ' regression totals are added on top of them further down.
        yDetecta_TotalGeralFotografado = yDetecta_TotalFotografado
        yDetecta_TotalGeralComparado = yDetecta_TotalComparado

        ' The net difference of the growth items has to be captured here, before the two
        ' accumulators are zeroed on the next lines. The regression loop reuses the same
        ' accumulators, so reading them later would give the regression figures instead.
        yDetecta_ContaFaixaValorEvolucao = yDetecta_TotalFotografado - yDetecta_TotalComparado
        yDetecta_TotalFotografado = 0
        yDetecta_TotalComparado = 0

        ' This ends the growth section's tables and opens the regression section with the same
        ' title bar and inner-table layout in both HTML files.
        PrintLine(1, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr></table></td></tr>")
        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Regressão nas Vendas</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
        PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr></table></td></tr>")
        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Regressão nas Vendas</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")

        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>" & Abrangencia & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Período A</font></strong></td><td><strong><font size='1' face='verdana'>Período B</font></strong></td><td><strong><font size='1' face='verdana'>Diferença</font></strong></td><td><strong><font size='1' face='verdana'>Variação</font></strong></td></tr>")
        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>" & Abrangencia & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Período A</font></strong></td><td><strong><font size='1' face='verdana'>Período B</font></strong></td><td><strong><font size='1' face='verdana'>Diferença</font></strong></td><td><strong><font size='1' face='verdana'>Variação</font></strong></td></tr>")

        planilha.AppendLine("<tr></tr>")
        planilha.AppendLine("<tr style=""font-weight: bold;"">")
        planilha.AppendLine("<td>REGRESSÃO NAS VENDAS</td></tr>")
        ' The regression header repeats the growth header. The only difference is that the
        ' Abrangencia cell has no left-aligned paragraph around it.
        planilha.AppendLine("<tr><td><b>" & Abrangencia & "</b></td>")
        planilha.AppendLine("<td><b>Período A</b></td>")
        planilha.AppendLine("<td><b>Período B</b></td>")
        planilha.AppendLine("<td><b>Diferença</b></td>")
        planilha.AppendLine("<td><b>Variação</b></td></tr>")

        planilha.AppendLine("<tr></tr>")

        ' The loop restarts from index 1, because both sections walk the same item list and differ
        ' only in the sign test.
        IndMatriz2 = 1

        Do Until IndMatriz2 > yDetecta_Contador
            ' This is the mirror of the growth test: only a percentage below zero qualifies. An
            ' item whose percentage is exactly 0 is left out of both sections, their totals and
            ' the chart counts. So is every item when cmbTipo.Text matches none of the six
            ' strings.
            If (((cmbTipo.Text = "Valores") And (Fto_Valor_Per(IndMatriz2) < 0)) Or ((cmbTipo.Text = "Rentabilidade") And (Fto_Rentab_Per(IndMatriz2) < 0)) Or ((cmbTipo.Text = "Quantidades") And (Fto_Quant_Per(IndMatriz2) < 0)) Or ((cmbTipo.Text = "Litros") And (Fto_QuantLT_Per(IndMatriz2) < 0)) Or ((cmbTipo.Text = "Quilos") And (Fto_QuantKG_Per(IndMatriz2) < 0)) Or ((cmbTipo.Text = "Metros") And (Fto_QuantMT_Per(IndMatriz2) < 0))) Then

                ' The regression count is kept the same way as the growth count and is also shown
                ' in the legend.
                yDetecta_ContaFaixaQuantidadeRegressao = yDetecta_ContaFaixaQuantidadeRegressao + 1

                ' The regression row starts the same way as a growth row, so the two sections
                ' share their column layout in all three outputs.
                PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Fto_Descricao(IndMatriz2) & "</font></td>")
                PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Fto_Descricao(IndMatriz2) & "</font></td>")
                planilha.AppendLine("<tr><td>" & Fto_Descricao(IndMatriz2) & "</td>")

                If cmbTipo.Text = "Valores" Then
                    If Not Fto_Valor_Atu(IndMatriz2) = 0 Then
                        ' The Período A and Período B cells use the same dash-for-zero rule and
                        ' formats as in the growth section.
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Valor_Atu(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Valor_Atu(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    If Not Fto_Valor_Ant(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Valor_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Valor_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Valor_Atu(IndMatriz2) - Fto_Valor_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Valor_Atu(IndMatriz2) - Fto_Valor_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    ' In the regression section the blank-cell case is exactly -100, the
                    ' counterpart of the 100 case in the growth section.
                    If Not Fto_Valor_Per(IndMatriz2) = -100 Then
                        ' Regression percentages are painted red (#FF0000) in both HTML files and
                        ' in the spreadsheet. Growth percentages keep the default colour.
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'> " & Format(Fto_Valor_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'> " & Format(Fto_Valor_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'></font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'></font></td></tr>")
                    End If

                    ' Regression rows in the spreadsheet concatenate the raw number instead of
                    ' calling Format. The text therefore follows the current culture's default
                    ' conversion, with no thousands grouping and full precision, unlike the growth
                    ' rows.
                    planilha.AppendLine("<td>" & Fto_Valor_Atu(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td>" & Fto_Valor_Ant(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td>" & Fto_Valor_Atu(IndMatriz2) - Fto_Valor_Ant(IndMatriz2) & "</td>")
                    ' Only the variation column still goes through Format in regression rows. It
                    ' keeps two decimals and is wrapped in a red font.
                    planilha.AppendLine("<td><font color='#FF0000'>" & Format(Fto_Valor_Per(IndMatriz2), "####.00") & "</font></td></tr>")

                    yDetecta_TotalFotografado = yDetecta_TotalFotografado + Fto_Valor_Atu(IndMatriz2)
                    yDetecta_TotalComparado = yDetecta_TotalComparado + Fto_Valor_Ant(IndMatriz2)
                ElseIf cmbTipo.Text = "Rentabilidade" Then
                    If Not Fto_Rentab_Atu(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Rentab_Atu(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Rentab_Atu(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    If Not Fto_Rentab_Ant(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Rentab_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Rentab_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Rentab_Atu(IndMatriz2) - Fto_Rentab_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Fto_Rentab_Atu(IndMatriz2) - Fto_Rentab_Ant(IndMatriz2), "###,###,###,###.00") & "</font></td>")
                    If Not Fto_Rentab_Per(IndMatriz2) = -100 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'> " & Format(Fto_Rentab_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'> " & Format(Fto_Rentab_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'></font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'></font></td></tr>")
                    End If

                    planilha.AppendLine("<td>" & Fto_Rentab_Atu(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td>" & Fto_Rentab_Ant(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td>" & Fto_Rentab_Atu(IndMatriz2) - Fto_Rentab_Ant(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td><font color='#FF0000'>" & Format(Fto_Rentab_Per(IndMatriz2), "####.00") & "</font></td></tr>")

                    yDetecta_TotalFotografado = yDetecta_TotalFotografado + Fto_Rentab_Atu(IndMatriz2)
                    yDetecta_TotalComparado = yDetecta_TotalComparado + Fto_Rentab_Ant(IndMatriz2)
                ElseIf cmbTipo.Text = "Quantidades" Then

                    If Not Fto_Quant_Atu(IndMatriz2) = 0 Then
                        ' For Quantidades the regression cells keep the whole-number pattern of
                        ' the growth section.
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_Quant_Atu(IndMatriz2), "###,###,###,###") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_Quant_Atu(IndMatriz2), "###,###,###,###") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    If Not Fto_Quant_Ant(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_Quant_Ant(IndMatriz2), "###,###,###,###") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_Quant_Ant(IndMatriz2), "###,###,###,###") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_Quant_Atu(IndMatriz2) - Fto_Quant_Ant(IndMatriz2), "###,###,###,###") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_Quant_Atu(IndMatriz2) - Fto_Quant_Ant(IndMatriz2), "###,###,###,###") & "</font></td>")
                    If Not Fto_Quant_Per(IndMatriz2) = -100 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'> " & Format(Fto_Quant_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'> " & Format(Fto_Quant_Per(IndMatriz2), "####.00") & "%</font></td></tr>")

                    Else
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'></font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'></font></td></tr>")
                    End If
                    planilha.AppendLine("<td>" & Fto_Quant_Atu(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td>" & Fto_Quant_Ant(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td>" & Fto_Quant_Atu(IndMatriz2) - Fto_Quant_Ant(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td><font color='#FF0000'>" & Format(Fto_Quant_Per(IndMatriz2), "####.00") & "</font></td></tr>")

                    yDetecta_TotalFotografado = yDetecta_TotalFotografado + Fto_Quant_Atu(IndMatriz2)
                    yDetecta_TotalComparado = yDetecta_TotalComparado + Fto_Quant_Ant(IndMatriz2)
                ElseIf cmbTipo.Text = "Litros" Then
                    If Not Fto_QuantLT_Atu(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantLT_Atu(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantLT_Atu(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    If Not Fto_QuantLT_Ant(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantLT_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantLT_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantLT_Atu(IndMatriz2) - Fto_QuantLT_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantLT_Atu(IndMatriz2) - Fto_QuantLT_Ant(IndMatriz2), "###,###,###,###.000") & "</font></td>")
                    If Not Fto_QuantLT_Per(IndMatriz2) = -100 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'> " & Format(Fto_QuantLT_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'> " & Format(Fto_QuantLT_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'></font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'></font></td></tr>")
                    End If

                    planilha.AppendLine("<td>" & Fto_QuantLT_Atu(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td>" & Fto_QuantLT_Ant(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td>" & Fto_QuantLT_Atu(IndMatriz2) - Fto_QuantLT_Ant(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td><font color='#FF0000'>" & Format(Fto_QuantLT_Per(IndMatriz2), "####.00") & "</font></td></tr>")

                    yDetecta_TotalFotografado = yDetecta_TotalFotografado + Fto_QuantLT_Atu(IndMatriz2)
                    yDetecta_TotalComparado = yDetecta_TotalComparado + Fto_QuantLT_Ant(IndMatriz2)
                ElseIf cmbTipo.Text = "Quilos" Then
                    If Not Fto_QuantKG_Atu(IndMatriz2) = 0 Then
                        ' The kilo and metre cells of this section use "###,###,###.000", one
                        ' group shorter than the growth pattern. Format prints every integer digit
                        ' beyond the placeholders and keeps grouping them, so large values are
                        ' shown in full and look the same.
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantKG_Atu(IndMatriz2), "###,###,###.000") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantKG_Atu(IndMatriz2), "###,###,###.000") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    If Not Fto_QuantKG_Ant(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantKG_Ant(IndMatriz2), "###,###,###.000") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantKG_Ant(IndMatriz2), "###,###,###.000") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantKG_Atu(IndMatriz2) - Fto_QuantKG_Ant(IndMatriz2), "###,###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantKG_Atu(IndMatriz2) - Fto_QuantKG_Ant(IndMatriz2), "###,###,###.000") & "</font></td>")
                    If Not Fto_QuantKG_Per(IndMatriz2) = -100 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'> " & Format(Fto_QuantKG_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'> " & Format(Fto_QuantKG_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'></font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'></font></td></tr>")
                    End If

                    planilha.AppendLine("<td>" & Fto_QuantKG_Atu(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td>" & Fto_QuantKG_Ant(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td>" & Fto_QuantKG_Atu(IndMatriz2) - Fto_QuantKG_Ant(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td><font color='#FF0000'>" & Format(Fto_QuantKG_Per(IndMatriz2), "####.00") & "</font></td></tr>")

                    yDetecta_TotalFotografado = yDetecta_TotalFotografado + Fto_QuantKG_Atu(IndMatriz2)
                    yDetecta_TotalComparado = yDetecta_TotalComparado + Fto_QuantKG_Ant(IndMatriz2)
                ElseIf cmbTipo.Text = "Metros" Then
                    If Not Fto_QuantMT_Atu(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantMT_Atu(IndMatriz2), "###,###,###.000") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantMT_Atu(IndMatriz2), "###,###,###.000") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    If Not Fto_QuantMT_Ant(IndMatriz2) = 0 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantMT_Ant(IndMatriz2), "###,###,###.000") & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantMT_Ant(IndMatriz2), "###,###,###.000") & "</font></td>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana'>-</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>-</font></td>")
                    End If
                    PrintLine(1, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantMT_Atu(IndMatriz2) - Fto_QuantMT_Ant(IndMatriz2), "###,###,###.000") & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>   " & Format(Fto_QuantMT_Atu(IndMatriz2) - Fto_QuantMT_Ant(IndMatriz2), "###,###,###.000") & "</font></td>")
                    If Not Fto_QuantMT_Per(IndMatriz2) = -100 Then
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'> " & Format(Fto_QuantMT_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'> " & Format(Fto_QuantMT_Per(IndMatriz2), "####.00") & "%</font></td></tr>")
                    Else
                        PrintLine(1, "<td><font size='1' face='verdana' color='#FF0000'></font></td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana' color='#FF0000'></font></td></tr>")
                    End If

                    planilha.AppendLine("<td>" & Fto_QuantMT_Atu(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td>" & Fto_QuantMT_Ant(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td>" & Fto_QuantMT_Atu(IndMatriz2) - Fto_QuantMT_Ant(IndMatriz2) & "</td>")
                    planilha.AppendLine("<td><font color='#FF0000'>" & Format(Fto_QuantMT_Per(IndMatriz2), "####.00") & "</font></td></tr>")

                    yDetecta_TotalFotografado = yDetecta_TotalFotografado + Fto_QuantMT_Atu(IndMatriz2)
                    yDetecta_TotalComparado = yDetecta_TotalComparado + Fto_QuantMT_Ant(IndMatriz2)
                End If
            End If
            IndMatriz2 = IndMatriz2 + 1
        Loop

        ' The regression totals follow the same dash-for-zero rule. The money pattern here is one
        ' group shorter than in the growth totals, but the printed text is the same because extra
        ' integer digits are still grouped and shown.
        If Not yDetecta_TotalFotografado = 0 Then
            If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
                PrintLine(1, "<td></td><td nowrap><font size='1' face='verdana'><b>R$ " & Format(yDetecta_TotalFotografado, "###,###,###.00") & "</b></font></td>")
                PrintLine(2, "<td></td><td nowrap><font size='1' face='verdana'><b>R$ " & Format(yDetecta_TotalFotografado, "###,###,###.00") & "</b></font></td>")
            ElseIf cmbTipo.Text = "Quantidades" Then
                PrintLine(1, "<td></td><td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado, "###,###,###,###") & "</b></font></td>")
                PrintLine(2, "<td></td><td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado, "###,###,###,###") & "</b></font></td>")
            Else
                PrintLine(1, "<td></td><td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado, "###,###,###.000") & "</b></font></td>")
                PrintLine(2, "<td></td><td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado, "###,###,###.000") & "</b></font></td>")
            End If
        Else
            PrintLine(1, "<td></td><td nowrap><font size='1' face='verdana'><b>-</b></font></td>")
            PrintLine(2, "<td></td><td nowrap><font size='1' face='verdana'><b>-</b></font></td>")
        End If
        ' This is the Período B total of the items that fell. It is tested on its own, so one
        ' total can be a dash while the other is a number.
        If Not yDetecta_TotalComparado = 0 Then
            If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
                PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yDetecta_TotalComparado, "###,###,###.00") & "</b></font></td>")
                PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yDetecta_TotalComparado, "###,###,###.00") & "</b></font></td>")
            ElseIf cmbTipo.Text = "Quantidades" Then
                PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalComparado, "###,###,###,###") & "</b></font></td>")
                PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalComparado, "###,###,###,###") & "</b></font></td>")
            Else
                PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalComparado, "###,###,###.000") & "</b></font></td>")
                PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalComparado, "###,###,###.000") & "</b></font></td>")
            End If
        Else
            PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>-</b></font></td>")
            PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>-</b></font></td>")
        End If
        ' The regression difference is normally negative, because it sums items whose Período A
        ' value fell below Período B.
        If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
            PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###.00") & "</b></font></td>")
            PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###.00") & "</b></font></td>")
        ElseIf cmbTipo.Text = "Quantidades" Then
            PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###,###") & "</b></font></td>")
            PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###,###") & "</b></font></td>")
        Else
            PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###.000") & "</b></font></td>")
            PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yDetecta_TotalFotografado - yDetecta_TotalComparado, "###,###,###.000") & "</b></font></td>")
        End If

        ' The same formula applies to the regression totals. For example, A = 80 and B = 100 give
        ' 100 - 125 = -25.00%.
        PrintLine(1, CelulaVariacaoTotal())
        PrintLine(2, CelulaVariacaoTotal())

        planilha.AppendLine("<tr></tr>")
        ' The label is capitalised here, while the growth totals row uses "totais" in lower case.
        planilha.AppendLine("<tr><td><b>Totais</b></td>")
        ' The regression totals in the spreadsheet are also written unformatted, in the same way
        ' as the regression rows.
        planilha.AppendLine("<td><b>" & yDetecta_TotalFotografado & "</b></td>")
        planilha.AppendLine("<td><b>" & yDetecta_TotalComparado & "</b></td>")
        planilha.AppendLine("<td><b>" & yDetecta_TotalFotografado - yDetecta_TotalComparado & "</b></td>")
        ' When the Período A total is zero, the spreadsheet gets a fixed 100 instead of
        ' the formula, which would otherwise divide by zero.
        If Not yDetecta_TotalFotografado = 0 Then
            planilha.AppendLine("<td><font color='#FF0000'><b>" & Format(100 - (yDetecta_TotalComparado * 100 / yDetecta_TotalFotografado), "####.00") & "</b></font></td></tr>")
        Else
            planilha.AppendLine("<td><font color='#FF0000'><b>100</b></font></td></tr>")

        End If

        ' The grand totals now cover both sections. Items with a zero percentage are still absent,
        ' because neither loop picked them up.
        yDetecta_TotalGeralFotografado = yDetecta_TotalGeralFotografado + yDetecta_TotalFotografado
        yDetecta_TotalGeralComparado = yDetecta_TotalGeralComparado + yDetecta_TotalComparado

        ' This holds the net difference (Período A minus Período B) of the items that fell. It is
        ' not a count of items.
        yDetecta_ContaFaixaValorRegressao = yDetecta_TotalFotografado - yDetecta_TotalComparado

        ' The library licence is set before the first chart object is created in this method.
        ChartDirector.Chart.setLicenseCode("YOUR-CHARTDIRECTOR-LICENSE-CODE")

        ' Each data set has a single value, so the chart has one category with three bars: growth,
        ' regression and net difference.
        Dim data5(0) As Double
        ' This is the growth difference captured before the accumulators were reset. For example,
        ' A = 1,500 and B = 1,200 give 300.
        data5(0) = yDetecta_ContaFaixaValorEvolucao
        Dim data6(0) As Double
        ' The sign is flipped so the regression bar is drawn with the size of its difference but
        ' the opposite sign. For example, a regression difference of -400 becomes a bar of 400.
        data6(0) = yDetecta_ContaFaixaValorRegressao * -1
        Dim data7(0) As Double
        ' The third bar is the net of both sections. For example, growth 1,000 and regression -400
        ' give 600, which the legend shows as Diferença.
        data7(0) = yDetecta_ContaFaixaValorEvolucao + yDetecta_ContaFaixaValorRegressao

        ' The chart is drawn 50 pixels narrower and 100 pixels shorter than the size passed in.
        Dim c2 As ChartDirector.XYChart = New ChartDirector.XYChart(largura - 50, altura - 100)

        ' The first argument is ChartDirector's thousands separator and the second its decimal
        ' point. Chart numbers therefore read like 1.234,50.
        c2.setNumberFormat(Chr(46), Chr(44))

        ' The title depends on cmbTipo.Text. When the text matches none of the six strings, no
        ' title is added and the chart is drawn without one.
        If cmbTipo.Text = "Valores" Then
            ' Mid returns at most 140 characters from each start position and an empty string past
            ' the end. Short descriptions leave empty title lines, and text beyond position 420 is
            ' not shown.
            c2.addTitle(Mid(xDescricaoGrafico66a, 1, 140) & vbLf & Mid(xDescricaoGrafico66a, 141, 140) & vbLf & Mid(xDescricaoGrafico66a, 281, 140) & "(expresso em valores)" & vbLf & xDescricaoGrafico66b & vbLf & xDescricaoGrafico66c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
        ElseIf cmbTipo.Text = "Rentabilidade" Then
            c2.addTitle(Mid(xDescricaoGrafico66a, 1, 140) & vbLf & Mid(xDescricaoGrafico66a, 141, 140) & vbLf & Mid(xDescricaoGrafico66a, 281, 140) & "(expresso em rentabilidade)" & vbLf & xDescricaoGrafico66b & vbLf & xDescricaoGrafico66c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
        ElseIf cmbTipo.Text = "Quantidades" Then
            c2.addTitle(Mid(xDescricaoGrafico66a, 1, 140) & vbLf & Mid(xDescricaoGrafico66a, 141, 140) & vbLf & Mid(xDescricaoGrafico66a, 281, 140) & "(expresso em quantidades)" & vbLf & xDescricaoGrafico66b & vbLf & xDescricaoGrafico66c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
        ElseIf cmbTipo.Text = "Litros" Then
            c2.addTitle(Mid(xDescricaoGrafico66a, 1, 140) & vbLf & Mid(xDescricaoGrafico66a, 141, 140) & vbLf & Mid(xDescricaoGrafico66a, 281, 140) & "(expresso em litros)" & vbLf & xDescricaoGrafico66b & vbLf & xDescricaoGrafico66c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
        ElseIf cmbTipo.Text = "Quilos" Then
            c2.addTitle(Mid(xDescricaoGrafico66a, 1, 140) & vbLf & Mid(xDescricaoGrafico66a, 141, 140) & vbLf & Mid(xDescricaoGrafico66a, 281, 140) & "(expresso em quilos)" & vbLf & xDescricaoGrafico66b & vbLf & xDescricaoGrafico66c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
        ElseIf cmbTipo.Text = "Metros" Then
            c2.addTitle(Mid(xDescricaoGrafico66a, 1, 140) & vbLf & Mid(xDescricaoGrafico66a, 141, 140) & vbLf & Mid(xDescricaoGrafico66a, 281, 140) & "(expresso em metros)" & vbLf & xDescricaoGrafico66b & vbLf & xDescricaoGrafico66c, "arial.ttf", TAMANHO_FONTE_GRAFICO)
        End If

        ' The plot area leaves room on the right for the legend. For example, width 1000 gives a
        ' 950-wide chart with the plot from x 80 to 600 and the legend from 630 to 940. Height 700
        ' gives a 650-high chart with the plot from y 100 to 550.
        c2.setPlotArea(80, 100, largura - 480, altura - 250)

        ' The half-unit offset moves the x-axis ticks so they fall between categories rather than
        ' through the single group of bars.
        c2.xAxis().setTickOffset(0.5)
        ' Both axes use 8-point Arial labels, the same size as the legend entries.
        c2.xAxis().setLabelStyle("arial.ttf", 8)
        c2.yAxis().setLabelStyle("arial.ttf", 8)
        ' The two axis lines are drawn 2 pixels wide.
        c2.xAxis().setWidth(2)
        c2.yAxis().setWidth(2)

        ' True stacks the legend entries vertically. The box starts 370 pixels left of the width
        ' passed in, at y 175, beside the plot area that ends 480 pixels short of that width.
        Dim b2 As ChartDirector.LegendBox = c2.addLegend(largura - 370, 175, True, "arial.ttf", 8)
        ' The entries are aligned to the left inside the fixed 310-pixel box, so long labels with
        ' counts and totals read from a common edge.
        b2.setAlignment(ChartDirector.Chart.Left)
        b2.setWidth(310)
        ' &HFF000000 is ChartDirector's transparent colour, so the legend has no fill and only a
        ' dark grey border.
        b2.setBackground(&HFF000000, &H444444)
        ' Rounded corners and a 16-pixel inner margin give the legend its framed look around the
        ' three entries.
        b2.setRoundedCorners()
        b2.setMargin(16)
        ' There is no extra horizontal spacing between key and text, and 5 pixels separate the
        ' entries vertically.
        b2.setKeySpacing(0, 5)
        b2.setKeyBorder(&HFFFF0007)

        ' Side places the three data sets next to each other in the one x slot. The second
        ' argument is the 3D depth of the bars.
        Dim layer6 As ChartDirector.BarLayer = c2.addBarLayer2(ChartDirector.Chart.Side, 4)

        ' The growth legend entry combines the row count, Abrangencia and the growth difference.
        ' Money types get "R$" and two decimals, Quantidades none, and every other text three
        ' decimals.
        If (((cmbTipo.Text = "Valores") Or (cmbTipo.Text = "Rentabilidade"))) Then
            ' The bars carry no labels of their own, so each legend entry holds the item count and
            ' the formatted total instead.
            layer6.addDataSet(data5, COR_GRAFICO_VERDE, "Evolução: " & CStr(yDetecta_ContaFaixaQuantidadeEvolucao) & " " & Abrangencia & "  R$ " & Format(yDetecta_ContaFaixaValorEvolucao, "###,###,###.00"))
        ElseIf cmbTipo.Text = "Quantidades" Then
            ' Quantidades uses five spaces in place of "R$ ". The figure is the growth difference,
            ' not the Período A total.
            layer6.addDataSet(data5, COR_GRAFICO_VERDE, "Evolução: " & CStr(yDetecta_ContaFaixaQuantidadeEvolucao) & " " & Abrangencia & "     " & Format(yDetecta_ContaFaixaValorEvolucao, "###,###,###,###"))
        Else
            layer6.addDataSet(data5, COR_GRAFICO_VERDE, "Evolução: " & CStr(yDetecta_ContaFaixaQuantidadeEvolucao) & " " & Abrangencia & "     " & Format(yDetecta_ContaFaixaValorEvolucao, "###,###,###.000"))
        End If

        If (((cmbTipo.Text = "Valores") Or (cmbTipo.Text = "Rentabilidade"))) Then
            ' The legend shows the regression difference with its original sign, while the bar
            ' uses the flipped value from data6.
            layer6.addDataSet(data6, COR_GRAFICO_VERMELHO, "Regressão: " & CStr(yDetecta_ContaFaixaQuantidadeRegressao) & " " & Abrangencia & "  R$ " & Format(yDetecta_ContaFaixaValorRegressao, "###,###,###.00"))
        ElseIf cmbTipo.Text = "Quantidades" Then
            layer6.addDataSet(data6, COR_GRAFICO_VERMELHO, "Regressão: " & CStr(yDetecta_ContaFaixaQuantidadeRegressao) & " " & Abrangencia & "     " & Format(yDetecta_ContaFaixaValorRegressao, "###,###,###,###"))
        Else
            layer6.addDataSet(data6, COR_GRAFICO_VERMELHO, "Regressão: " & CStr(yDetecta_ContaFaixaQuantidadeRegressao) & " " & Abrangencia & "     " & Format(yDetecta_ContaFaixaValorRegressao, "###,###,###.000"))
        End If

        If (((cmbTipo.Text = "Valores") Or (cmbTipo.Text = "Rentabilidade"))) Then
            ' The Diferença label recomputes the same sum that fills data7, so the legend figure
            ' and the third bar always agree. For example, growth 300 and regression -400 give
            ' -100.
            layer6.addDataSet(data7, COR_GRAFICO_AMARELO, "Diferença: R$ " & Format(yDetecta_ContaFaixaValorEvolucao + yDetecta_ContaFaixaValorRegressao, "###,###,###.00"))
        ElseIf cmbTipo.Text = "Quantidades" Then
            layer6.addDataSet(data7, COR_GRAFICO_AMARELO, "Diferença:    " & Format(yDetecta_ContaFaixaValorEvolucao + yDetecta_ContaFaixaValorRegressao, "###,###,###,###"))
        Else
            layer6.addDataSet(data7, COR_GRAFICO_AMARELO, "Diferença:    " & Format(yDetecta_ContaFaixaValorEvolucao + yDetecta_ContaFaixaValorRegressao, "###,###,###.000"))
        End If

        ' The bars get the same transparent colour as the legend background as their border, so
        ' they are drawn without an outline.
        layer6.setBorderColor(&HFF000000)

        layer6.setBarGap(0.2, -1.7E-100)

        ' The chart is assigned to the viewer before rendering. The image map is set on the viewer
        ' afterwards.
        Chart1.Chart = c2

        ' makeChart renders the chart to a fixed PNG name in the html folder, replacing the image
        ' of the previous run.
        c2.makeChart(Environ("AppData") & "\Cyreren\Análises\html\TelaGrafico6.png")

        ' The image map is read after makeChart, once the bar positions exist. The tooltip shows
        ' the data set name and the x label.
        Chart1.ImageMap = c2.getHTMLImageMap("clickable", "", "title='{dataSetName} {xLabel} '")

        ' The report is closed with a right-aligned credit line and the end of its tables and
        ' document.
        PrintLine(2, "</table></td>  </tr><tr> <td><div align='right'><font color='#666666' size='1' face='verdana'>Relat&oacute;rio gerado pelo Cyreren Análises - </font><font size='1' face='verdana'><a href='http://www.cyreren.example' target='_blank'>www.cyreren.example</a></font></div></td><td width='20'>&nbsp;</td></tr></table></body></html>")
        ' The user name follows as the report's final line, in a right-aligned grey cell.
        PrintLine(2, "<tr><td><div align='right'><font color='#666666' size='1' face='verdana'>" & xNomeUsuario & "</td></tr>")

        ' Both files are closed before netControl1 navigates to temp.htm. Closing flushes the
        ' buffered lines, so the browser reads the complete page.
        FileClose(1)
        FileClose(2)

        planilha.AppendLine("<tr></tr>")

        ' An empty xNomeUsuario gives the credit row without the "para" suffix. The HTML report
        ' writes the name line whether or not it is empty.
        If xNomeUsuario <> "" Then
            planilha.AppendLine("<tr><td><b><font  size='1'>Relatório gerado pelo Cyreren Análises para - " & xNomeUsuario & "</font></b></td>")
        Else
            planilha.AppendLine("<tr><td><b><font  size='1'>Relatório gerado pelo Cyreren Análises</font></b></td>")
        End If

        planilha.AppendLine("</table></body></html>")

        ' Any previous spreadsheet file is removed before the new one is written, so only the
        ' output of this run remains.
        If Dir(Environ("AppData") & "\Cyreren\Análises\html\tempxls6.dat") > "" Then
            Kill(Environ("AppData") & "\Cyreren\Análises\html\tempxls6.dat")
        End If
        ' The spreadsheet is written as ISO-8859-1, which stores accented letters such as Ç and Ã
        ' as single bytes. Characters outside that set are written as '?'.
        arquivoPlanilha = New StreamWriter(Environ("AppData") & "\Cyreren\Análises\html\tempxls6.dat", False, System.Text.Encoding.GetEncoding("ISO-8859-1"))
        arquivoPlanilha.Write(planilha.ToString)
        arquivoPlanilha.Flush()
        arquivoPlanilha.Close()
        arquivoPlanilha.Dispose()

        ' The Uri is built from the absolute local path, so the control loads the temp.htm that
        ' was just closed, with the same content as the report.
        netControl1.Navigate(New System.Uri((Environ("AppData") & "\Cyreren\Análises\html\temp.htm")))

        ' Both progress bars are moved to completion, and the filter form's button and bar are
        ' updated through that form's default instance.
        frmFotografeFiltro.Barra1.Value = 50
        barraProgresso.Value = 50
        frmFotografeFiltro.Barra1.Value = 100
        barraProgresso.Value = 100
        ' The filter form's generate button is switched off through its Ativo property, and that
        ' form's own bar is hidden once it reaches 100.
        frmFotografeFiltro.botaoGerar.Ativo = False
        frmFotografeFiltro.Barra1.Visible = False

        ' A value of 1 shows the chart and 2 shows the HTML list. Any other value leaves both
        ' controls as they were.
        If xGrfLst6 = 1 Then
            Chart1.Visible = True
            netControl1.Visible = False
        End If
        If xGrfLst6 = 2 Then
            netControl1.Visible = True
            Chart1.Visible = False
        End If

        barraProgresso.Visible = False

    End Sub

    ''' <summary>
    ''' The total variation cell of a section: 100 minus the Período B total as a percentage of the
    ''' Período A total, or a dash when the Período A total is zero.
    ''' </summary>
    Private Function CelulaVariacaoTotal() As String
        ' The function reads the accumulators as they stand at the moment of the call. It must be
        ' called before they are reset, so after the growth loop it gives the growth variation and
        ' after the regression loop the regression one. Both calls in a pair see the same values.
        If yDetecta_TotalFotografado = 0 Then Return "<td nowrap><font size='1' face='verdana'><b>-</b></font></td></tr>"
        ' The leading space and the "%" match the item cells. For example, A = 300 and B = 240
        ' give 100 - 80 = 20.00%.
        Return "<td nowrap><font size='1' face='verdana'><b> " & Format(100 - (yDetecta_TotalComparado * 100 / yDetecta_TotalFotografado), "####.00") & "%</b></font></td></tr>"
    End Function


    ''' <summary>
    ''' The query of the Fotografe reading: per element of the dimension tipo (key elementoQuebra,
    ''' name elemento), the sums of period A (periodo 1) and of period B (periodo 2), ordered by key.
    ''' The rows are put in a temporary table of the open connection with the values as
    ''' parameters; the returned SQL reads them back.
    ''' </summary>
    Public Function LiteFotografe1(tipo As eTipoColuna?, filtros As List(Of Filtro), periodoAInicial As Date, periodoAFinal As Date, periodoBInicial As Date, periodoBFinal As Date) As String
        ' Reading Value throws InvalidOperationException when tipo has no value. This happens
        ' before any parameter is built or any SQL runs.
        Dim coluna As eTipoColuna = tipo.Value
        ' The four period bounds travel as named parameters rather than being joined into the SQL.
        ' BETWEEN includes both ends, so sales on the first and last day of each period count.
        Dim parametros As New DynamicParameters()
        ' BETWEEN compares these strings as text against SQLite's date(), which yields YYYY-MM-DD.
        ' The helper's output has to sort the same way for the range to select the right days.
        parametros.Add("aInicio", Cyreren.Analises.Utils.RetornaStringDeData(periodoAInicial))
        parametros.Add("aFim", Cyreren.Analises.Utils.RetornaStringDeData(periodoAFinal))
        parametros.Add("bInicio", Cyreren.Analises.Utils.RetornaStringDeData(periodoBInicial))
        parametros.Add("bFim", Cyreren.Analises.Utils.RetornaStringDeData(periodoBFinal))
        ' The same parameters object is handed to OrigemVendas, so any parameters it adds for the
        ' filters go out in the same Execute call. The text it returns is followed directly by "
        ' AND date(...)", so it must end in a condition that accepts that continuation.
        Dim origem As String = Pesquisa.OrigemVendas(filtros, parametros)
        ' The same column list is used in both halves of the union, so the two SELECTs line up
        ' column by column. It sums one measure for each of the six types cmbTipo offers.
        Dim colunas As String = Pesquisa.Nome(coluna) & " AS elemento, " & Pesquisa.Chave(coluna) & " AS elementoQuebra, SUM(VendaProduto.Valor) AS valor, SUM(VendaProduto.Rentabilidade) AS rentab, " &
            "SUM(VendaProduto.Quantidade) AS quant, SUM(VendaProduto.Litros) AS litros, SUM(VendaProduto.Quilos) AS quilos, SUM(VendaProduto.Metros) AS metros"
        ' The temp table is dropped first, so each call starts from an empty table. UNION ALL
        ' keeps both halves, and the periodo column, 1 for A and 2 for B, tells them apart. SQLite
        ' temp tables are visible only to the connection that created them, so the returned SELECT
        ' must run on this same connection.
        Dim sql As String = "DROP TABLE IF EXISTS temp.FotografeElementos;" & vbLf &
            "CREATE TEMP TABLE FotografeElementos AS" & vbLf &
            "SELECT " & colunas & ", 1 AS periodo " & origem & " AND date(Venda.Emissao) BETWEEN @aInicio AND @aFim GROUP BY " & Pesquisa.Chave(coluna) & vbLf &
            "UNION ALL" & vbLf &
            "SELECT " & colunas & ", 2 AS periodo " & origem & " AND date(Venda.Emissao) BETWEEN @bInicio AND @bFim GROUP BY " & Pesquisa.Chave(coluna) & ";"
        ' CType throws InvalidCastException when Banco is not a ConexaoSQLite. This function
        ' therefore works only with the SQLite connection type.
        Dim conexao As ConexaoSQLite = CType(Banco, ConexaoSQLite)
        ' The connection is opened only when it is not already open. It is left open afterwards,
        ' which keeps the temp table alive for the returned query.
        If conexao.SqlConexao.State <> ConnectionState.Open Then conexao.AbrirConexao()
        conexao.SqlConexao.Execute(sql, parametros)
        ' Only the query text is returned. The ordering puts each element's Período A row before
        ' its Período B row, and an element with sales in just one period has a single row.
        Return "SELECT * FROM temp.FotografeElementos ORDER BY elementoQuebra, periodo"
    End Function

    Private Sub cmbTipo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTipo.SelectedIndexChanged
        ' The chart is regenerated only while the form is visible, so changes made while the combo
        ' is being filled before the form is shown do not trigger a run. The form's own size
        ' becomes largura and altura.
        If Visible Then GeraGrafico(Width, Height)
    End Sub

    Private Sub imgGrafico_ClickBotao(sender As Object, e As EventArgs) Handles imgGrafico.ClickBotao
        ' Recording the choice lets the next GeraGrafico run restore the chart view through its
        ' xGrfLst6 check, for example after a resize or a change of type.
        xGrfLst6 = "1"
        MostraGraficoOuLista(True, Chart1, netControl1, imgGrafico, imgLista)
    End Sub

    Private Sub imgLista_ClickBotao(sender As Object, e As EventArgs) Handles imgLista.ClickBotao
        ' The value 2 makes later runs of GeraGrafico show the HTML list instead of the chart.
        xGrfLst6 = "2"
        MostraGraficoOuLista(False, Chart1, netControl1, imgGrafico, imgLista)
    End Sub

    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
        ' The output is rebuilt at the new size only once the combo has items, which avoids a run
        ' before the form has been set up.
        If cmbTipo.Items.Count > 0 Then GeraGrafico(Width, Height)
    End Sub

    ''' <summary>
    ''' This satisfies iFormFilho. This form does its work in GeraGrafico, which the combo box and
    ''' RedimensionaForm trigger, so nothing runs here.
    ''' </summary>
    Public Sub IniciaTela() Implements iFormFilho.IniciaTela
    End Sub

End Class

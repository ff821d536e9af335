Imports ChartDirector

Partial Friend Class frmRankingResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    ''' <summary>
    ''' Bands the items into A, B and C by the measure chosen in cmbTipo. Writes the banded listing
    ''' to temp.htm, which netControl1 shows, and to relatorio2.htm. Then draws a pie of the first
    ''' five positive items plus Outros, sized to largura by altura, and shows the view chosen by
    ''' RankingAbaVisivel. Reads and overwrites many form-level yQuemeQuem_ and QeQ_ fields.
    ''' </summary>
    Sub FazGrafico_QuemeQuem1(ByVal largura As Integer, ByVal altura As Integer)
        'ChartDirector
        Dim c(2, 6) As String
        ' First throws InvalidOperationException if no entry of Tipos has the TipoColuna of the
        ' last filter, so that filter must be one of the listed types.
        yQuemeQuem_Campo1List = Tipos.First(Function(t) t.TipoColuna = RankingUltimoFiltro.Value).DescricaoPlural

        ' These four arrays are filled only after the report, from the c table. They are trimmed
        ' together to the number of sectors.
        Dim data() As Double
        Dim labels() As String
        Dim colors() As Integer
        Dim offsets() As Double

        ' Without RankingTipo, yQuemeQuem_Campo3List keeps the text from an earlier call. It is
        ' read only when yQuemeQuem_Campo3Salva is set.
        If RankingTipo.HasValue Then
            ' Copied into a local so the lambda compares against a plain value.
            Dim tipo = RankingTipo.Value
            ' Campo3List becomes the ranked dimension's plural, used as the caption of the
            ' description column when yQuemeQuem_Campo3Salva is set.
            yQuemeQuem_Campo3List = Tipos.First(Function(t) t.TipoColuna = tipo).DescricaoPlural
        End If
        ' Progress is shown on both this form and the filter form, and both bars are hidden again
        ' at the end.
        frmRankingFiltro.Barra1.Visible = True
        Barra1.Visible = True
        ' The filter form's bar starts at 35 and this form's bar at 3. From 40 onward both bars
        ' move together.
        frmRankingFiltro.Barra1.Value = 35
        Barra1.Value = 3
        ' The banding pass does not use TotValorImp; it is reset again before the report.
        yQuemeQuem_TotValorImp = 0
        ' IndMatriz2 is a single form-level index shared by all three passes of this method. Each
        ' pass sets its own start, and this one starts at 1.
        IndMatriz2 = 1
        ' Banding covers indexes 1 through yQuemeQuem_Contador1 inclusive, so every QeQ_ array
        ' read here must have at least that many elements.
        Do While IndMatriz2 <= yQuemeQuem_Contador1
            ' cmbTipo.Text must equal one of the six captions. Any other text leaves QeQ_Escala2
            ' and QeQ_Porcentual2 with whatever they held before. The report and chart steps below
            ' also skip every measure-specific branch in that case.
            If cmbTipo.Text = "Valores" Then
                ' Band A takes values at or above Faixa2, band B values strictly between Faixa1
                ' and Faixa2, and band C values at or below Faixa1. For example, with Faixa1 =
                ' 1000 and Faixa2 = 5000: 5000 goes to A, 4999.99 to B, and 1000 to C. The three
                ' Ifs are independent. If Faixa1 is not below Faixa2, a value can pass both the A
                ' and the C test, and the C assignment wins because it runs last.
                If QeQ_Valor2(IndMatriz2) = yQuemeQuem_Faixa2 Or QeQ_Valor2(IndMatriz2) > yQuemeQuem_Faixa2 Then
                    QeQ_Escala2(IndMatriz2) = "A " & QeQ_Descricao2(IndMatriz2)
                    ' QeQ_Porcentual2 receives the band number 1, 2 or 3, which the report loop
                    ' compares to decide when a section opens. QeQ_Escala2 receives the band
                    ' letter prefixed to the description.
                    QeQ_Porcentual2(IndMatriz2) = 1
                End If
                ' B is strict on both sides, so a value exactly at either limit is never B.
                If QeQ_Valor2(IndMatriz2) > yQuemeQuem_Faixa1 And QeQ_Valor2(IndMatriz2) < yQuemeQuem_Faixa2 Then
                    QeQ_Escala2(IndMatriz2) = "B " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 2
                End If
                If QeQ_Valor2(IndMatriz2) = yQuemeQuem_Faixa1 Or QeQ_Valor2(IndMatriz2) < yQuemeQuem_Faixa1 Then
                    QeQ_Escala2(IndMatriz2) = "C " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 3
                End If

            ElseIf cmbTipo.Text = "Rentabilidade" Then
                ' Rentabilidade is banded on QeQ_Rentab2 with the same limits. A negative value
                ' lands in C; for example, -200 with Faixa1 = 1000 is C.
                If QeQ_Rentab2(IndMatriz2) = yQuemeQuem_Faixa2 Or QeQ_Rentab2(IndMatriz2) > yQuemeQuem_Faixa2 Then
                    QeQ_Escala2(IndMatriz2) = "A " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 1
                End If
                If QeQ_Rentab2(IndMatriz2) > yQuemeQuem_Faixa1 And QeQ_Rentab2(IndMatriz2) < yQuemeQuem_Faixa2 Then
                    QeQ_Escala2(IndMatriz2) = "B " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 2
                End If
                If QeQ_Rentab2(IndMatriz2) = yQuemeQuem_Faixa1 Or QeQ_Rentab2(IndMatriz2) < yQuemeQuem_Faixa1 Then
                    QeQ_Escala2(IndMatriz2) = "C " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 3
                End If

            ElseIf cmbTipo.Text = "Quantidades" Then
                ' Quantities use the same Faixa numbers as money. With Faixa2 = 5000, an item of
                ' 5000 units is A.
                If QeQ_Quantidade2(IndMatriz2) = yQuemeQuem_Faixa2 Or QeQ_Quantidade2(IndMatriz2) > yQuemeQuem_Faixa2 Then
                    QeQ_Escala2(IndMatriz2) = "A " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 1
                End If
                If QeQ_Quantidade2(IndMatriz2) > yQuemeQuem_Faixa1 And QeQ_Quantidade2(IndMatriz2) < yQuemeQuem_Faixa2 Then
                    QeQ_Escala2(IndMatriz2) = "B " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 2
                End If
                If QeQ_Quantidade2(IndMatriz2) = yQuemeQuem_Faixa1 Or QeQ_Quantidade2(IndMatriz2) < yQuemeQuem_Faixa1 Then
                    QeQ_Escala2(IndMatriz2) = "C " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 3
                End If

            ElseIf cmbTipo.Text = "Litros" Then
                ' Litres are banded on QeQ_QuantLT2 with the same limits. For example, 999.5
                ' litres with Faixa1 = 1000 is C.
                If QeQ_QuantLT2(IndMatriz2) = yQuemeQuem_Faixa2 Or QeQ_QuantLT2(IndMatriz2) > yQuemeQuem_Faixa2 Then
                    QeQ_Escala2(IndMatriz2) = "A " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 1
                End If
                If QeQ_QuantLT2(IndMatriz2) > yQuemeQuem_Faixa1 And QeQ_QuantLT2(IndMatriz2) < yQuemeQuem_Faixa2 Then
                    QeQ_Escala2(IndMatriz2) = "B " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 2
                End If
                If QeQ_QuantLT2(IndMatriz2) = yQuemeQuem_Faixa1 Or QeQ_QuantLT2(IndMatriz2) < yQuemeQuem_Faixa1 Then
                    QeQ_Escala2(IndMatriz2) = "C " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 3
                End If

            ElseIf cmbTipo.Text = "Quilos" Then
                ' Kilos are banded on QeQ_QuantKG2 with the same inclusive and strict tests.
                If QeQ_QuantKG2(IndMatriz2) = yQuemeQuem_Faixa2 Or QeQ_QuantKG2(IndMatriz2) > yQuemeQuem_Faixa2 Then
                    QeQ_Escala2(IndMatriz2) = "A " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 1
                End If
                If QeQ_QuantKG2(IndMatriz2) > yQuemeQuem_Faixa1 And QeQ_QuantKG2(IndMatriz2) < yQuemeQuem_Faixa2 Then
                    QeQ_Escala2(IndMatriz2) = "B " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 2
                End If
                If QeQ_QuantKG2(IndMatriz2) = yQuemeQuem_Faixa1 Or QeQ_QuantKG2(IndMatriz2) < yQuemeQuem_Faixa1 Then
                    QeQ_Escala2(IndMatriz2) = "C " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 3
                End If

            ElseIf cmbTipo.Text = "Metros" Then
                ' Metres are banded on QeQ_QuantMT2 with the same tests.
                If QeQ_QuantMT2(IndMatriz2) = yQuemeQuem_Faixa2 Or QeQ_QuantMT2(IndMatriz2) > yQuemeQuem_Faixa2 Then
                    QeQ_Escala2(IndMatriz2) = "A " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 1
                End If
                If QeQ_QuantMT2(IndMatriz2) > yQuemeQuem_Faixa1 And QeQ_QuantMT2(IndMatriz2) < yQuemeQuem_Faixa2 Then
                    QeQ_Escala2(IndMatriz2) = "B " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 2
                End If
                If QeQ_QuantMT2(IndMatriz2) = yQuemeQuem_Faixa1 Or QeQ_QuantMT2(IndMatriz2) < yQuemeQuem_Faixa1 Then
                    QeQ_Escala2(IndMatriz2) = "C " & QeQ_Descricao2(IndMatriz2)
                    QeQ_Porcentual2(IndMatriz2) = 3
                End If

            End If

            IndMatriz2 = IndMatriz2 + 1
        Loop

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'RELATORIO
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        yQuemeQuem_FaixaQuebra = 0
        ' FaixaPrimeira = 0 marks that no section is open yet. Together with FaixaQuebra = 0,
        ' which matches no band, it makes the first banded item always open a section.
        yQuemeQuem_FaixaPrimeira = 0
        ' TotValorImp accumulates the chosen measure for the open section only.
        yQuemeQuem_TotValorImp = 0

        ' OpenMode.Output creates or truncates the file, and the html folder under AppData must
        ' already exist. File numbers 1 and 2 are fixed, so neither number may be open elsewhere
        ' while this runs.
        ' File numbers 1 and 2 left open by an earlier call that stopped part way are closed first.
        FileClose(1, 2)
        ' Environ reads the AppData environment variable, and the file path is built under it.
        FileOpen(1, Environ("AppData") & "\Cyreren\Análises\html\temp.htm", OpenMode.Output)
        PrintLine(1, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
        PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr> <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
        ' An unknown caption writes no title row, but the description lines below are still
        ' written.
        If cmbTipo.Text = "Valores" Then
            ' This is the title row of temp.htm; the caption names the chosen measure.
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Ranking (Valores)</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        ElseIf cmbTipo.Text = "Rentabilidade" Then
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Ranking (Rentabilidade)</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        ElseIf cmbTipo.Text = "Quantidades" Then
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Ranking (Quantidades)</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        ElseIf cmbTipo.Text = "Litros" Then
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Ranking (Litros)</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        ElseIf cmbTipo.Text = "Quilos" Then
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Ranking (Quilos)</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        ElseIf cmbTipo.Text = "Metros" Then
            PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Ranking (Metros)</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        End If
        ' xDescricaoGrafico22a holds 'Ranking de' with the filters, and xDescricaoGrafico22b holds
        ' the period. Gerar in the filter form sets both.
        PrintLine(1, "<font size='1' face='verdana'>" & xDescricaoGrafico22a & "</font></strong></font><font size='1' face='verdana'><br>")
        ' This line ends the title layout and opens the table that the band sections are written
        ' into.
        PrintLine(1, "<font color='#333333'>" & xDescricaoGrafico22b & "</font></font></td></tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")

        ' relatorio2.htm repeats temp.htm row for row but adds the Período line, the footer and
        ' the user name. Only temp.htm is shown on screen below.
        FileOpen(2, Environ("AppData") & "\Cyreren\Análises\html\relatorio2.htm", OpenMode.Output)
        ' relatorio2.htm starts with its own head and layout, in parallel with temp.htm.
        PrintLine(2, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0'>")
        PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr> <td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr>")
        PrintLine(2, "<td height='27'><table width='100%' border='0' cellspacing='0' cellpadding='0'>")
        PrintLine(2, "</tr></table></td></tr><tr><td> <font color='#333333' size='2' face='arial'><strong>")
        ' Here the measure appears in parentheses before the description instead of in a separate
        ' title.
        If cmbTipo.Text = "Valores" Then
            PrintLine(2, "<font size='1' face='verdana'>(Valores) " & xDescricaoGrafico22a & "</font></strong></font><font size='1' face='verdana'><br>")
        ElseIf cmbTipo.Text = "Rentabilidade" Then
            PrintLine(2, "<font size='1' face='verdana'>(Rentabilidade) " & xDescricaoGrafico22a & "</font></strong></font><font size='1' face='verdana'><br>")
        ElseIf cmbTipo.Text = "Quantidades" Then
            PrintLine(2, "<font size='1' face='verdana'>(Quantidades) " & xDescricaoGrafico22a & "</font></strong></font><font size='1' face='verdana'><br>")
        ElseIf cmbTipo.Text = "Litros" Then
            PrintLine(2, "<font size='1' face='verdana'>(Litros) " & xDescricaoGrafico22a & "</font></strong></font><font size='1' face='verdana'><br>")
        ElseIf cmbTipo.Text = "Quilos" Then
            PrintLine(2, "<font size='1' face='verdana'>(Quilos) " & xDescricaoGrafico22a & "</font></strong></font><font size='1' face='verdana'><br>")
        ElseIf cmbTipo.Text = "Metros" Then
            PrintLine(2, "<font size='1' face='verdana'>(Metros) " & xDescricaoGrafico22a & "</font></strong></font><font size='1' face='verdana'><br>")
        End If

        ' Período is written as an HTML entity, so the browser shows the accented letter.
        PrintLine(2, "<font color='#000000' size='1' face='arial'><strong>Per&iacute;odo - " & xDescricaoGrafico22b & "</strong></font> </font></font></td>")
        ' The sections table opens here, as at the end of the temp.htm header.
        PrintLine(2, "</tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")

        ' The report pass starts at index 0 and ends at Contador1 inclusive. With arrays from
        ' Gerar in the filter form, index 0 holds defaults: band 0 opens no section, value 0
        ' prints no row, and it adds 0 to the total.
        IndMatriz2 = 0
        Do Until IndMatriz2 > yQuemeQuem_Contador1


            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If yQuemeQuem_FaixaQuebra <> QeQ_Porcentual2(IndMatriz2) And QeQ_Porcentual2(IndMatriz2) = 1 Then
                ' A section opens whenever the band changes, so items must arrive grouped by band.
                ' A ranking sorted by the chosen column in descending order gives A, then B, then
                ' C. A band that reappears after another band opens a second section, with its own
                ' header and totals.
                yQuemeQuem_FaixaQuebra = QeQ_Porcentual2(IndMatriz2)

                ' FaixaPrimeira stays 0 until the first section header is written. After that,
                ' each new header first settles the running total of the section before it. In
                ' this A branch the share is computed and the total is reset, but no totals row or
                ' closing tags are written; the B and C branches write both.
                If yQuemeQuem_FaixaPrimeira = 1 Then

                    If cmbTipo.Text = "Valores" Then
                        ' Gerar in the filter form puts a caption in cmbTipo only when that
                        ' measure's grand total is nonzero. So for a caption picked from that
                        ' list, this divisor is nonzero.
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafValor
                    ElseIf cmbTipo.Text = "Rentabilidade" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafRentab
                    ElseIf cmbTipo.Text = "Quantidades" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuant
                    ElseIf cmbTipo.Text = "Litros" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuantLT
                    ElseIf cmbTipo.Text = "Quilos" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuantKG
                    ElseIf cmbTipo.Text = "Metros" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuantMT
                    End If
                    yQuemeQuem_TotValorImp = 0
                End If

                ' Set after the closing check, so the first header written skips that check.
                yQuemeQuem_FaixaPrimeira = 1

                ' yQuemeQuem_Campo3Salva decides the caption of the description column: Campo1List
                ' when it is Nothing, Campo3List otherwise. Both files receive the same section
                ' markup.
                If yQuemeQuem_Campo3Salva Is Nothing Then
                    If cmbTipo.Text = "Valores" Then
                        ' The A header shows Faixa2 unchanged, matching the inclusive test for
                        ' band A. Valores and Rentabilidade prefix R$; the other measures pad with
                        ' three spaces instead.
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - R$ " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        ' The Valores header row has four columns: position, description, value
                        ' and share. Faixa2 is a Double joined with &, so it prints in the current
                        ' culture; 1500.5 shows as 1500,5 in a comma-decimal culture.
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Valor</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        ' relatorio2.htm receives the same two rows.
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - R$ " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Valor</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Rentabilidade" Then
                        ' Rentabilidade keeps the R$ prefix and names the measure column
                        ' Rentabilidade.
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - R$ " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - R$ " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Quantidades" Then
                        ' The Quantidades, Litros, Quilos and Metros headers drop R$ and put three
                        ' spaces before the limit.
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        ' Quantity headers add V/Médio and R/Média columns. The data rows for
                        ' Quantidades, Litros and Quilos print matching cells for them.
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quantidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quantidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Litros" Then
                        ' The Litros header differs from Quantidades only in the caption of the
                        ' measure column.
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Litros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Litros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Quilos" Then
                        ' Quilos follows the same layout as Litros.
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quilos</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quilos</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Metros" Then
                        ' Metros follows the same layout as Litros.
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Metros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Metros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    End If
                Else
                    ' With Campo3Salva set, the description column takes the ranked dimension's
                    ' caption. Everything else matches the branch above.
                    If cmbTipo.Text = "Valores" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - R$ " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Valor</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - R$ " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Valor</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Rentabilidade" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - R$ " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - R$ " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Quantidades" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quantidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quantidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Litros" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Litros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Litros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Quilos" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quilos</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quilos</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Metros" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Metros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe A - " & "   " & yQuemeQuem_Faixa2 & " ou superior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Metros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    End If
                End If
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If yQuemeQuem_FaixaQuebra <> QeQ_Porcentual2(IndMatriz2) And QeQ_Porcentual2(IndMatriz2) = 2 Then
                ' Band 2 opens a B section.
                yQuemeQuem_FaixaQuebra = QeQ_Porcentual2(IndMatriz2)

                ' A B section that follows another section closes it first. The share is
                ' TotValorImp * 100 divided by the grand total of the chosen column. For example,
                ' a section summing 2500 out of 10000 prints 25,00% or 25.00%, depending on the
                ' culture. The two nested tables opened by the previous header are then closed.
                If yQuemeQuem_FaixaPrimeira = 1 Then

                    If cmbTipo.Text = "Valores" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafValor
                    ElseIf cmbTipo.Text = "Rentabilidade" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafRentab
                    ElseIf cmbTipo.Text = "Quantidades" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuant
                    ElseIf cmbTipo.Text = "Litros" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuantLT
                    ElseIf cmbTipo.Text = "Quilos" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuantKG
                    ElseIf cmbTipo.Text = "Metros" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuantMT
                    End If

                    ' The totals row starts with its label, then an empty cell under the
                    ' description column.
                    PrintLine(1, "<tr><td><b><font size='1' face='verdana'>Totais da faixa</font></b></td><td></td>")
                    PrintLine(2, "<tr><td><b><font size='1' face='verdana'>Totais da faixa</font></b></td><td></td>")
                    ' Money measures print the total with R$, and the quantity captions go to the
                    ' two branches below.
                    If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
                        ' Format takes its separators from the current culture. The pattern
                        ' '###,###,###.00' always shows two decimals but has no leading zero, so
                        ' 0.5 prints as ,50 or .50.
                        PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yQuemeQuem_TotValorImp, "###,###,###.00") & "</b></font></td>")
                        PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yQuemeQuem_TotValorImp, "###,###,###.00") & "</b></font></td>")
                    ElseIf cmbTipo.Text = "Quantidades" Then
                        ' The pattern '###,###,###,##0' rounds to whole units with grouping, so
                        ' 1234.6 prints as 1,235 with culture separators. Zero prints as 0.
                        PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yQuemeQuem_TotValorImp, "###,###,###,##0") & "</b></font></td>")
                        PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yQuemeQuem_TotValorImp, "###,###,###,##0") & "</b></font></td>")
                    Else
                        ' This covers Litros, Quilos and Metros totals. The final 0 in '.##0'
                        ' forces three decimals, so 1234.5 prints as 1,234.500 with culture
                        ' separators.
                        PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yQuemeQuem_TotValorImp, "###,###,###.##0") & "</b></font></td>")
                        PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yQuemeQuem_TotValorImp, "###,###,###.##0") & "</b></font></td>")
                    End If
                    If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
                        ' The share pattern '###,##0.00' keeps a leading zero, so 0.5 prints as
                        ' 0.50 and 1234.5 as 1,234.50, with culture separators.
                        PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</b></font></td></tr>")
                        PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</b></font></td></tr>")
                    Else
                        ' Quantity-style headers carry V/Médio and R/Média columns, so two empty
                        ' cells push the share under Participação.
                        PrintLine(1, "<td></td><td></td><td nowrap><font size='1' face='verdana'><b>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</b></font></td></tr>")
                        PrintLine(2, "<td></td><td></td><td nowrap><font size='1' face='verdana'><b>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</b></font></td></tr>")
                    End If
                    ' The spacer row has three cells, whatever the column count of the section.
                    PrintLine(1, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr></table></td></tr>")
                    PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr></table></td></tr>")
                    ' The total is reset after the totals row so the next section starts its own
                    ' sum. The item that triggered this change of band is added at the end of this
                    ' iteration, after its row is printed.
                    yQuemeQuem_TotValorImp = 0
                End If
                ' From here on, every change of band first closes the open section.
                yQuemeQuem_FaixaPrimeira = 1
                If yQuemeQuem_Campo3Salva Is Nothing Then

                    If cmbTipo.Text = "Valores" Then
                        ' Arithmetic binds tighter than &, so both bounds are computed before
                        ' concatenation. With Faixa1 = 1000 and Faixa2 = 5000 the header reads
                        ' Entre R$ 1001 e R$ 4999. The band test itself compares strictly against
                        ' the unadjusted limits.
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre R$ " & yQuemeQuem_Faixa1 + 1 & " e R$ " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        ' Campo1List, the plural of the filtered dimension, heads the description
                        ' column here.
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Valor</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre R$ " & yQuemeQuem_Faixa1 + 1 & " e R$ " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Valor</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Rentabilidade" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre R$ " & yQuemeQuem_Faixa1 + 1 & " e R$ " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre R$ " & yQuemeQuem_Faixa1 + 1 & " e R$ " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Quantidades" Then
                        ' Quantity-style B headers show the adjusted bounds without R$. For
                        ' example, Faixa1 = 10 and Faixa2 = 50 give Entre 11 e 49, with the
                        ' padding spaces.
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quantidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quantidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Litros" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Litros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Litros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Quilos" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quilos</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quilos</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Metros" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Metros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Metros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    End If
                Else
                    If cmbTipo.Text = "Valores" Then
                        ' In this Campo3List variant of the Valores B header, the description
                        ' column is named after the ranked dimension.
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre R$ " & yQuemeQuem_Faixa1 + 1 & " e R$ " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Valor</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre R$ " & yQuemeQuem_Faixa1 + 1 & " e R$ " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Valor</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Rentabilidade" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre R$ " & yQuemeQuem_Faixa1 + 1 & " e R$ " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre R$ " & yQuemeQuem_Faixa1 + 1 & " e R$ " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Quantidades" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quantidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quantidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Litros" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Litros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Litros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Quilos" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quilos</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quilos</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Metros" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Metros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe B - Entre " & "   " & yQuemeQuem_Faixa1 + 1 & " e " & "   " & yQuemeQuem_Faixa2 - 1 & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Metros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    End If
                End If
            End If
            ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            If yQuemeQuem_FaixaQuebra <> QeQ_Porcentual2(IndMatriz2) And QeQ_Porcentual2(IndMatriz2) = 3 Then
                ' Band 3 opens a C section, which comes last in a ranking sorted in descending
                ' order on the chosen measure.
                yQuemeQuem_FaixaQuebra = QeQ_Porcentual2(IndMatriz2)

                ' This is the same closing step as in the B branch: share, totals row and closing
                ' tags for the previous section, then a reset of the running total.
                If yQuemeQuem_FaixaPrimeira = 1 Then

                    ' This is the share of the section being closed, whether it is A or B.
                    If cmbTipo.Text = "Valores" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafValor
                    ElseIf cmbTipo.Text = "Rentabilidade" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafRentab
                    ElseIf cmbTipo.Text = "Quantidades" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuant
                    ElseIf cmbTipo.Text = "Litros" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuantLT
                    ElseIf cmbTipo.Text = "Quilos" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuantKG
                    ElseIf cmbTipo.Text = "Metros" Then
                        yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuantMT
                    End If

                    ' This is the totals row of the section closed by the change to C.
                    PrintLine(1, "<tr><td><b><font size='1' face='verdana'>Totais da faixa</font></b></td><td></td>")
                    PrintLine(2, "<tr><td><b><font size='1' face='verdana'>Totais da faixa</font></b></td><td></td>")
                    If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
                        PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yQuemeQuem_TotValorImp, "###,###,###.00") & "</b></font></td>")
                        PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yQuemeQuem_TotValorImp, "###,###,###.00") & "</b></font></td>")
                    ElseIf cmbTipo.Text = "Quantidades" Then
                        PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yQuemeQuem_TotValorImp, "###,###,###,##0") & "</b></font></td>")
                        PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yQuemeQuem_TotValorImp, "###,###,###,##0") & "</b></font></td>")
                    Else
                        PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yQuemeQuem_TotValorImp, "###,###,###.##0") & "</b></font></td>")
                        PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yQuemeQuem_TotValorImp, "###,###,###.##0") & "</b></font></td>")
                    End If
                    If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
                        PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</b></font></td></tr>")
                        PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</b></font></td></tr>")
                    Else
                        PrintLine(1, "<td></td><td></td><td nowrap><font size='1' face='verdana'><b>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</b></font></td></tr>")
                        PrintLine(2, "<td></td><td></td><td nowrap><font size='1' face='verdana'><b>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</b></font></td></tr>")
                    End If
                    PrintLine(1, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr></table></td></tr>")
                    PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr></table></td></tr>")
                    yQuemeQuem_TotValorImp = 0
                End If
                yQuemeQuem_FaixaPrimeira = 1

                If yQuemeQuem_Campo3Salva Is Nothing Then

                    If cmbTipo.Text = "Valores" Then
                        ' The C header shows Faixa1 unchanged as the upper bound, matching the
                        ' inclusive test for band C.
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - R$ " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Valor</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - R$ " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Valor</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Rentabilidade" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - R$ " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - R$ " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Quantidades" Then
                        ' Quantity-style C headers show Faixa1 unchanged, with three spaces before
                        ' it.
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quantidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quantidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Litros" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Litros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Litros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Quilos" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quilos</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quilos</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Metros" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Metros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo1List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Metros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    End If
                Else
                    ' This is the Campo3List variant of the C headers, with the same bounds.
                    If cmbTipo.Text = "Valores" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - R$ " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Valor</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - R$ " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Valor</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Rentabilidade" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - R$ " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - R$ " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Rentabilidade</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Quantidades" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quantidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quantidade</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Litros" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Litros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Litros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Quilos" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quilos</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Quilos</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    ElseIf cmbTipo.Text = "Metros" Then
                        PrintLine(1, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(1, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Metros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                        PrintLine(2, "<tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Classe C - " & "   " & yQuemeQuem_Faixa1 & " ou inferior" & "</strong></font></td></tr><tr><td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
                        PrintLine(2, "<tr><td nowrap><strong><font size='1' face='verdana'>posição</td><td nowrap><strong><font size='1' face='verdana'>" & yQuemeQuem_Campo3List & "</font></strong></td><td nowrap><strong><font size='1' face='verdana'>Metros</font></strong></td><td nowrap><strong><font size='1' face='verdana'>V/Médio</font></strong></td><td nowrap><strong><font size='1' face='verdana'>R/Média</font></strong></td><td><strong><font size='1' face='verdana'>Participa&ccedil;&atilde;o</font></strong></td></tr>")
                    End If
                End If
            End If
            ''''''''''''''''''''''''''''''''''''''''''
            If cmbTipo.Text = "Valores" Then
                ' This is the item's measure for the chosen column. Below, it decides whether the
                ' row is printed and supplies the printed figure.
                yQuemeQuem_List3ValorFixo = QeQ_Valor2(IndMatriz2)
            ElseIf cmbTipo.Text = "Rentabilidade" Then
                ' Rentabilidade uses QeQ_Rentab2 as the figure for the row.
                yQuemeQuem_List3ValorFixo = QeQ_Rentab2(IndMatriz2)
            ElseIf cmbTipo.Text = "Quantidades" Then
                yQuemeQuem_List3ValorFixo = QeQ_Quantidade2(IndMatriz2)
            ElseIf cmbTipo.Text = "Litros" Then
                yQuemeQuem_List3ValorFixo = QeQ_QuantLT2(IndMatriz2)
            ElseIf cmbTipo.Text = "Quilos" Then
                yQuemeQuem_List3ValorFixo = QeQ_QuantKG2(IndMatriz2)
            ElseIf cmbTipo.Text = "Metros" Then
                yQuemeQuem_List3ValorFixo = QeQ_QuantMT2(IndMatriz2)
            End If

            ' The description is copied unchanged into the row.
            yQuemeQuem_List3DescrFixo = QeQ_Descricao2(IndMatriz2)

            If cmbTipo.Text = "Valores" Then
                ' This is the item's share of the grand total for the chosen column. For example,
                ' 1500 out of 6000 gives 25, printed as 25,00% or 25.00%. The yQuemeQuem_FazGraf
                ' totals are only read in this method, so they must be set before it runs.
                yQuemeQuem_List3PorctFixo = QeQ_Valor2(IndMatriz2) * 100 / yQuemeQuem_FazGrafValor
            ElseIf cmbTipo.Text = "Rentabilidade" Then
                ' Rentabilidade shares divide by the rentabilidade grand total. A negative total
                ' flips the sign of every share.
                yQuemeQuem_List3PorctFixo = QeQ_Rentab2(IndMatriz2) * 100 / yQuemeQuem_FazGrafRentab
            ElseIf cmbTipo.Text = "Quantidades" Then
                ' Quantity shares work the same way: 30 units out of 120 give 25.
                yQuemeQuem_List3PorctFixo = QeQ_Quantidade2(IndMatriz2) * 100 / yQuemeQuem_FazGrafQuant
            ElseIf cmbTipo.Text = "Litros" Then
                yQuemeQuem_List3PorctFixo = QeQ_QuantLT2(IndMatriz2) * 100 / yQuemeQuem_FazGrafQuantLT
            ElseIf cmbTipo.Text = "Quilos" Then
                yQuemeQuem_List3PorctFixo = QeQ_QuantKG2(IndMatriz2) * 100 / yQuemeQuem_FazGrafQuantKG
            ElseIf cmbTipo.Text = "Metros" Then
                yQuemeQuem_List3PorctFixo = QeQ_QuantMT2(IndMatriz2) * 100 / yQuemeQuem_FazGrafQuantMT
            End If


            yQuemeQuem_CasasDecimais = 0
            If cmbTipo.Text = "Valores" Then
                yQuemeQuem_CasasDecimais = QeQ_Valor2(IndMatriz2) * 100 / yQuemeQuem_FazGrafValor
            ElseIf cmbTipo.Text = "Rentabilidade" Then
                yQuemeQuem_CasasDecimais = QeQ_Rentab2(IndMatriz2) * 100 / yQuemeQuem_FazGrafRentab
            ElseIf cmbTipo.Text = "Quantidades" Then
                yQuemeQuem_CasasDecimais = QeQ_Quantidade2(IndMatriz2) * 100 / yQuemeQuem_FazGrafQuant
            ElseIf cmbTipo.Text = "Litros" Then
                yQuemeQuem_CasasDecimais = QeQ_QuantLT2(IndMatriz2) * 100 / yQuemeQuem_FazGrafQuantLT
            ElseIf cmbTipo.Text = "Quilos" Then
                yQuemeQuem_CasasDecimais = QeQ_QuantKG2(IndMatriz2) * 100 / yQuemeQuem_FazGrafQuantKG
            ElseIf cmbTipo.Text = "Metros" Then
                yQuemeQuem_CasasDecimais = QeQ_QuantMT2(IndMatriz2) * 100 / yQuemeQuem_FazGrafQuantMT
            End If

            If yQuemeQuem_CasasDecimais = 0 And yQuemeQuem_List3PorctFixo > 1.0 Then
                yQuemeQuem_List3PorctFixo = yQuemeQuem_List3PorctFixo / 100.0
            End If


            ' Only positive items get a row. Zero and negative items still add into the section
            ' total below, so a totals row can differ from the sum of the rows shown, for example
            ' with negative Rentabilidade values.
            If yQuemeQuem_List3ValorFixo > 0 Then
                If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
                    ' The position column prints the array index, not a running count. Items
                    ' skipped because they are not positive therefore leave gaps in the numbering.
                    PrintLine(1, "<tr><td valign='Top' nowrap><font size='1' face='verdana'>" & IndMatriz2 & "</font></td>")
                    PrintLine(1, "<td><font size='1' face='verdana'>" & yQuemeQuem_List3DescrFixo & "</font></td>")
                    ' The value keeps two decimals with grouping, so 1234567.8 prints as R$
                    ' 1,234,567.80, with culture separators.
                    PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(yQuemeQuem_List3ValorFixo, "###,###,###,###.00") & "</font></td>")
                    ' The row share uses the same '###,##0.00' pattern as the totals row.
                    PrintLine(1, "<td valign='Top'><font size='1' face='verdana'>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</font></td></tr>")
                    ' relatorio2.htm receives the same four cells.
                    PrintLine(2, "<tr><td valign='Top' nowrap><font size='1' face='verdana'>" & IndMatriz2 & "</font></td>")
                    PrintLine(2, "<td><font size='1' face='verdana'>" & yQuemeQuem_List3DescrFixo & "</font></td>")
                    PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(yQuemeQuem_List3ValorFixo, "###,###,###,###.00") & "</font></td>")
                    PrintLine(2, "<td valign='Top'><font size='1' face='verdana'>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</font></td></tr>")
                Else
                    If cmbTipo.Text = "Quantidades" Then
                        ' Quantity-style rows have six cells: position, description, amount,
                        ' V/Médio, R/Média and share. The share cell is written after this If
                        ' chain.
                        PrintLine(1, "<tr><td valign='Top' nowrap><font size='1' face='verdana'>" & IndMatriz2 & "</font></td>")
                        PrintLine(1, "<td><font size='1' face='verdana'>" & yQuemeQuem_List3DescrFixo & "</font></td>")
                        ' The pattern '###,###,###,###' has no 0 placeholder. Quantities round to
                        ' whole units, and a value under 0.5 prints as an empty cell.
                        PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>   " & Format(yQuemeQuem_List3ValorFixo, "###,###,###,###") & "</font></td>")
                        ' QeQ_QTVM and QeQ_QTRM fill the V/Médio and R/Média cells for the same
                        ' index. The pattern '.#0' always shows two decimals.
                        PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_QTVM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                        ' QeQ_QTRM is rentabilidade per unit. Gerar sets it to Rentab divided by
                        ' Quant, or to 0 when the quantity is 0.
                        PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_QTRM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                        PrintLine(2, "<tr><td valign='Top' nowrap><font size='1' face='verdana'>" & IndMatriz2 & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & yQuemeQuem_List3DescrFixo & "</font></td>")
                        PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>   " & Format(yQuemeQuem_List3ValorFixo, "###,###,###,###") & "</font></td>")
                        PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_QTVM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                        PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_QTRM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                    ElseIf cmbTipo.Text = "Litros" Then
                        PrintLine(1, "<tr><td valign='Top' nowrap><font size='1' face='verdana'>" & IndMatriz2 & "</font></td>")
                        PrintLine(1, "<td><font size='1' face='verdana'>" & yQuemeQuem_List3DescrFixo & "</font></td>")
                        ' The pattern '.##0' always shows three decimals, so 12.5 litres prints as
                        ' 12,500 or 12.500, depending on the culture.
                        PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>   " & Format(yQuemeQuem_List3ValorFixo, "###,###,###.##0") & "</font></td>")
                        ' For Litros the averages are per litre: QeQ_LTVM is the value and
                        ' QeQ_LTRM the rentabilidade, each divided by litres.
                        PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_LTVM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                        PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_LTRM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                        PrintLine(2, "<tr><td valign='Top' nowrap><font size='1' face='verdana'>" & IndMatriz2 & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & yQuemeQuem_List3DescrFixo & "</font></td>")
                        PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>   " & Format(yQuemeQuem_List3ValorFixo, "###,###,###.##0") & "</font></td>")
                        PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_LTVM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                        PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_LTRM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                    ElseIf cmbTipo.Text = "Quilos" Then
                        PrintLine(1, "<tr><td valign='Top' nowrap><font size='1' face='verdana'>" & IndMatriz2 & "</font></td>")
                        PrintLine(1, "<td><font size='1' face='verdana'>" & yQuemeQuem_List3DescrFixo & "</font></td>")
                        ' Quilos amounts use three decimals, like Litros.
                        PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>   " & Format(yQuemeQuem_List3ValorFixo, "###,###,###.##0") & "</font></td>")
                        ' QeQ_QLVM and QeQ_QLRM are value and rentabilidade per kilo.
                        PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_QLVM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                        PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_QLRM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                        PrintLine(2, "<tr><td valign='Top' nowrap><font size='1' face='verdana'>" & IndMatriz2 & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & yQuemeQuem_List3DescrFixo & "</font></td>")
                        PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>   " & Format(yQuemeQuem_List3ValorFixo, "###,###,###.##0") & "</font></td>")
                        PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_QLVM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                        PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_QLRM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                    ElseIf cmbTipo.Text = "Metros" Then
                        PrintLine(1, "<tr><td valign='Top' nowrap><font size='1' face='verdana'>" & IndMatriz2 & "</font></td>")
                        PrintLine(1, "<td><font size='1' face='verdana'>" & yQuemeQuem_List3DescrFixo & "</font></td>")
                        ' Metros amounts also use three decimals.
                        PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>   " & Format(yQuemeQuem_List3ValorFixo, "###,###,###.##0") & "</font></td>")
                        ' QeQ_MTVM and QeQ_MTRM are value and rentabilidade per metre.
                        PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_MTVM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                        PrintLine(1, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_MTRM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                        PrintLine(2, "<tr><td valign='Top' nowrap><font size='1' face='verdana'>" & IndMatriz2 & "</font></td>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & yQuemeQuem_List3DescrFixo & "</font></td>")
                        PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>   " & Format(yQuemeQuem_List3ValorFixo, "###,###,###.##0") & "</font></td>")
                        PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_MTVM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                        PrintLine(2, "<td valign='Top' nowrap><font size='1' face='verdana'>R$ " & Format(QeQ_MTRM(IndMatriz2), "###,###,###.#0") & "</font></td>")
                    End If
                    ' This cell closes the row opened in whichever quantity branch ran above. If
                    ' the text matched none of those branches, only this cell is written.
                    PrintLine(1, "<td valign='Top'><font size='1' face='verdana'>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</font></td></tr>")
                    PrintLine(2, "<td valign='Top'><font size='1' face='verdana'>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</font></td></tr>")
                End If
            End If

            ' This runs after the band checks above, so the item that opened a new section counts
            ' toward that section, not toward the one just closed. Every item is added here,
            ' including zero and negative ones that got no row above.
            If cmbTipo.Text = "Valores" Then
                ' Example: A items of 6000 and 4000 are followed by a B item of 1500. The B header
                ' closes A with a total of 10000 and resets the total, then 1500 is added here for
                ' B.
                yQuemeQuem_TotValorImp = yQuemeQuem_TotValorImp + QeQ_Valor2(IndMatriz2)
            ElseIf cmbTipo.Text = "Rentabilidade" Then
                yQuemeQuem_TotValorImp = yQuemeQuem_TotValorImp + QeQ_Rentab2(IndMatriz2)
            ElseIf cmbTipo.Text = "Quantidades" Then
                yQuemeQuem_TotValorImp = yQuemeQuem_TotValorImp + QeQ_Quantidade2(IndMatriz2)
            ElseIf cmbTipo.Text = "Litros" Then
                yQuemeQuem_TotValorImp = yQuemeQuem_TotValorImp + QeQ_QuantLT2(IndMatriz2)
            ElseIf cmbTipo.Text = "Quilos" Then
                yQuemeQuem_TotValorImp = yQuemeQuem_TotValorImp + QeQ_QuantKG2(IndMatriz2)
            ElseIf cmbTipo.Text = "Metros" Then
                yQuemeQuem_TotValorImp = yQuemeQuem_TotValorImp + QeQ_QuantMT2(IndMatriz2)
            End If

            IndMatriz2 = IndMatriz2 + 1
        Loop

        ' The last section has no later change of band to close it, so its share and totals row
        ' are written here, after the loop.
        If cmbTipo.Text = "Valores" Then
            ' This is the share of the last section, computed the same way as for the sections
            ' closed inside the loop.
            yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafValor
        ElseIf cmbTipo.Text = "Rentabilidade" Then
            yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafRentab
        ElseIf cmbTipo.Text = "Quantidades" Then
            yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuant
        ElseIf cmbTipo.Text = "Litros" Then
            yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuantLT
        ElseIf cmbTipo.Text = "Quilos" Then
            yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuantKG
        ElseIf cmbTipo.Text = "Metros" Then
            yQuemeQuem_List3PorctFixo = yQuemeQuem_TotValorImp * 100 / yQuemeQuem_FazGrafQuantMT
        End If

        ' This totals row is written even when no section was ever opened, for instance when every
        ' item carries band 0.
        PrintLine(1, "<tr><td><b><font size='1' face='verdana'>Totais da faixa</font></b></td><td></td>")
        PrintLine(2, "<tr><td><b><font size='1' face='verdana'>Totais da faixa</font></b></td><td></td>")
        If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
            PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yQuemeQuem_TotValorImp, "###,###,###.00") & "</b></font></td>")
            PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>R$ " & Format(yQuemeQuem_TotValorImp, "###,###,###.00") & "</b></font></td>")
        ElseIf cmbTipo.Text = "Quantidades" Then
            PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yQuemeQuem_TotValorImp, "###,###,###,##0") & "</b></font></td>")
            PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yQuemeQuem_TotValorImp, "###,###,###,##0") & "</b></font></td>")
        Else
            PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yQuemeQuem_TotValorImp, "###,###,###.##0") & "</b></font></td>")
            PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>   " & Format(yQuemeQuem_TotValorImp, "###,###,###.##0") & "</b></font></td>")
        End If
        If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
            PrintLine(1, "<td nowrap><font size='1' face='verdana'><b>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</b></font></td></tr>")
            PrintLine(2, "<td nowrap><font size='1' face='verdana'><b>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</b></font></td></tr>")
        Else
            PrintLine(1, "<td></td><td></td><td nowrap><font size='1' face='verdana'><b>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</b></font></td></tr>")
            PrintLine(2, "<td></td><td></td><td nowrap><font size='1' face='verdana'><b>" & Format(yQuemeQuem_List3PorctFixo, "###,##0.00") & "%</b></font></td></tr>")
        End If
        ' This line closes the two tables of the last section.
        PrintLine(1, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr></table></td></tr>")
        PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr></table></td></tr>")
        ' This closes the page of relatorio2.htm with its footer.
        PrintLine(2, "</table></td>  </tr><tr> <td><div align='right'><font color='#666666' size='1' face='verdana'>Relat&oacute;rio gerado pelo Cyreren Análises - </font><font size='1' face='verdana'><a href='http://www.relatorios.example' target='_blank'>www.relatorios.example</a></font></div></td><td width='20'>&nbsp;</td></tr></table></body></html>")
        PrintLine(2, "<tr><td><div align='right'><font color='#666666' size='1' face='verdana'>" & xNomeUsuario & "</td></tr>")

        ' Both files are closed before Navigate so that buffered output is flushed and the control
        ' reads the complete page.
        FileClose(1)
        FileClose(2)

        ' New Uri accepts the absolute local path and turns it into a file URI.
        netControl1.Navigate(New Uri(Environ("AppData") & "\Cyreren\Análises\html\temp.htm"))

        ' ---------------------------------------------------------------------------------------------------
        'BM ABA DETALHADO
        ' ---------------------------------------------------------------------------------------------------

        ReDim c(2, 6)
        ' The ReDim above clears c. Its bounds (2, 6) give indexes 0 to 2 by 0 to 6, but only rows
        ' 1 and 2 and columns 1 to 6 are used: row 1 holds names, row 2 holds values as text.
        i = 0
        ' The chart pass restarts the shared index at 1, so index 0 plays no part in it.
        IndMatriz2 = 1
        ' Repeteconta counts positive items, SomaTrabalho22 sums the ones past the fifth, and
        ' ContaTotal sums all positive items.
        yQuemeQuem_Repeteconta = 0
        yQuemeQuem_SomaTrabalho22 = 0
        yQuemeQuem_ContaTotal = 0
        ' The six labels are emptied because the trimming below reads an empty label as a missing
        ' sector. Without this, a label from an earlier call would survive.
        yQuemeQuem_msDescr1 = ""
        yQuemeQuem_msDescr2 = ""
        yQuemeQuem_msDescr3 = ""
        yQuemeQuem_msDescr4 = ""
        yQuemeQuem_msDescr5 = ""
        yQuemeQuem_msDescr6 = ""

        Do Until IndMatriz2 > yQuemeQuem_Contador1
            If cmbTipo.Text = "Valores" Then
                ' Only positive items count toward the chart. The first five positive items, in
                ' array order, become their own sectors, and every later positive item adds into
                ' the Outros sum. The order of the arrays therefore decides which items get their
                ' own slice.
                If QeQ_Valor2(IndMatriz2) > 0 Then
                    yQuemeQuem_Repeteconta = yQuemeQuem_Repeteconta + 1
                    ' Repeteconta counts positive items only, so the sixth counted item is the
                    ' sixth positive one, whatever its index.
                    If yQuemeQuem_Repeteconta > 5 Then
                        ' Example: positive values 50, 40, 30, 20, 10, 8 and 2 give five sectors,
                        ' and Outros = 8 + 2 = 10.
                        yQuemeQuem_SomaTrabalho22 = yQuemeQuem_SomaTrabalho22 + QeQ_Valor2(IndMatriz2)
                    End If

                    If yQuemeQuem_Repeteconta < 6 Then
                        i = yQuemeQuem_Repeteconta
                        c(1, i) = QeQ_Descricao2(IndMatriz2)
                        ' c is a String array, so the value is stored as text in the current
                        ' culture. It is converted back to Double when the data array is built.
                        c(2, i) = QeQ_Valor2(IndMatriz2)
                    End If

                    ' ContaTotal adds positive items only, unlike the FazGraf totals, which
                    ' include every row.
                    yQuemeQuem_ContaTotal = yQuemeQuem_ContaTotal + QeQ_Valor2(IndMatriz2)

                    ' msDescr1 to msDescr5 mirror c(1, 1) to c(1, 5) and serve as the sector
                    ' labels.
                    If yQuemeQuem_Repeteconta = 1 Then
                        yQuemeQuem_msDescr1 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 2 Then
                        yQuemeQuem_msDescr2 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 3 Then
                        yQuemeQuem_msDescr3 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 4 Then
                        yQuemeQuem_msDescr4 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 5 Then
                        yQuemeQuem_msDescr5 = QeQ_Descricao2(IndMatriz2)
                    End If

                End If

            ElseIf cmbTipo.Text = "Rentabilidade" Then
                ' Negative rentabilidade items are left out of the chart, though they still count
                ' in the report's section totals.
                If QeQ_Rentab2(IndMatriz2) > 0 Then
                    yQuemeQuem_Repeteconta = yQuemeQuem_Repeteconta + 1
                    If yQuemeQuem_Repeteconta > 5 Then
                        yQuemeQuem_SomaTrabalho22 = yQuemeQuem_SomaTrabalho22 + QeQ_Rentab2(IndMatriz2)
                    End If

                    If yQuemeQuem_Repeteconta < 6 Then
                        i = yQuemeQuem_Repeteconta
                        c(1, i) = QeQ_Descricao2(IndMatriz2)
                        c(2, i) = QeQ_Rentab2(IndMatriz2)
                    End If

                    yQuemeQuem_ContaTotal = yQuemeQuem_ContaTotal + QeQ_Rentab2(IndMatriz2)

                    If yQuemeQuem_Repeteconta = 1 Then
                        yQuemeQuem_msDescr1 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 2 Then
                        yQuemeQuem_msDescr2 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 3 Then
                        yQuemeQuem_msDescr3 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 4 Then
                        yQuemeQuem_msDescr4 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 5 Then
                        yQuemeQuem_msDescr5 = QeQ_Descricao2(IndMatriz2)
                    End If

                End If

            ElseIf cmbTipo.Text = "Quantidades" Then
                ' Quantities follow the same rule: the first five positive items, plus Outros.
                If QeQ_Quantidade2(IndMatriz2) > 0 Then
                    yQuemeQuem_Repeteconta = yQuemeQuem_Repeteconta + 1
                    If yQuemeQuem_Repeteconta > 5 Then
                        yQuemeQuem_SomaTrabalho22 = yQuemeQuem_SomaTrabalho22 + QeQ_Quantidade2(IndMatriz2)
                    End If

                    If yQuemeQuem_Repeteconta < 6 Then
                        i = yQuemeQuem_Repeteconta
                        c(1, i) = QeQ_Descricao2(IndMatriz2)
                        c(2, i) = QeQ_Quantidade2(IndMatriz2)
                    End If

                    yQuemeQuem_ContaTotal = yQuemeQuem_ContaTotal + QeQ_Quantidade2(IndMatriz2)

                    If yQuemeQuem_Repeteconta = 1 Then
                        yQuemeQuem_msDescr1 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 2 Then
                        yQuemeQuem_msDescr2 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 3 Then
                        yQuemeQuem_msDescr3 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 4 Then
                        yQuemeQuem_msDescr4 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 5 Then
                        yQuemeQuem_msDescr5 = QeQ_Descricao2(IndMatriz2)
                    End If

                End If

                ''''''''''
            ElseIf cmbTipo.Text = "Litros" Then
                ' Litres follow the same rule on QeQ_QuantLT2.
                If QeQ_QuantLT2(IndMatriz2) > 0 Then
                    yQuemeQuem_Repeteconta = yQuemeQuem_Repeteconta + 1
                    If yQuemeQuem_Repeteconta > 5 Then
                        yQuemeQuem_SomaTrabalho22 = yQuemeQuem_SomaTrabalho22 + QeQ_QuantLT2(IndMatriz2)
                    End If

                    If yQuemeQuem_Repeteconta < 6 Then
                        i = yQuemeQuem_Repeteconta
                        c(1, i) = QeQ_Descricao2(IndMatriz2)
                        c(2, i) = QeQ_QuantLT2(IndMatriz2)
                    End If

                    yQuemeQuem_ContaTotal = yQuemeQuem_ContaTotal + QeQ_QuantLT2(IndMatriz2)

                    If yQuemeQuem_Repeteconta = 1 Then
                        yQuemeQuem_msDescr1 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 2 Then
                        yQuemeQuem_msDescr2 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 3 Then
                        yQuemeQuem_msDescr3 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 4 Then
                        yQuemeQuem_msDescr4 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 5 Then
                        yQuemeQuem_msDescr5 = QeQ_Descricao2(IndMatriz2)
                    End If

                End If

            ElseIf cmbTipo.Text = "Quilos" Then
                ' Kilos follow the same rule on QeQ_QuantKG2.
                If QeQ_QuantKG2(IndMatriz2) > 0 Then
                    yQuemeQuem_Repeteconta = yQuemeQuem_Repeteconta + 1
                    If yQuemeQuem_Repeteconta > 5 Then
                        yQuemeQuem_SomaTrabalho22 = yQuemeQuem_SomaTrabalho22 + QeQ_QuantKG2(IndMatriz2)
                    End If

                    If yQuemeQuem_Repeteconta < 6 Then
                        i = yQuemeQuem_Repeteconta
                        c(1, i) = QeQ_Descricao2(IndMatriz2)
                        c(2, i) = QeQ_QuantKG2(IndMatriz2)
                    End If

                    yQuemeQuem_ContaTotal = yQuemeQuem_ContaTotal + QeQ_QuantKG2(IndMatriz2)

                    If yQuemeQuem_Repeteconta = 1 Then
                        yQuemeQuem_msDescr1 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 2 Then
                        yQuemeQuem_msDescr2 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 3 Then
                        yQuemeQuem_msDescr3 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 4 Then
                        yQuemeQuem_msDescr4 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 5 Then
                        yQuemeQuem_msDescr5 = QeQ_Descricao2(IndMatriz2)
                    End If

                End If
            ElseIf cmbTipo.Text = "Metros" Then
                ' Metres follow the same rule on QeQ_QuantMT2.
                If QeQ_QuantMT2(IndMatriz2) > 0 Then
                    yQuemeQuem_Repeteconta = yQuemeQuem_Repeteconta + 1
                    If yQuemeQuem_Repeteconta > 5 Then
                        yQuemeQuem_SomaTrabalho22 = yQuemeQuem_SomaTrabalho22 + QeQ_QuantMT2(IndMatriz2)
                    End If

                    If yQuemeQuem_Repeteconta < 6 Then
                        i = yQuemeQuem_Repeteconta
                        c(1, i) = QeQ_Descricao2(IndMatriz2)
                        c(2, i) = QeQ_QuantMT2(IndMatriz2)
                    End If

                    yQuemeQuem_ContaTotal = yQuemeQuem_ContaTotal + QeQ_QuantMT2(IndMatriz2)

                    If yQuemeQuem_Repeteconta = 1 Then
                        yQuemeQuem_msDescr1 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 2 Then
                        yQuemeQuem_msDescr2 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 3 Then
                        yQuemeQuem_msDescr3 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 4 Then
                        yQuemeQuem_msDescr4 = QeQ_Descricao2(IndMatriz2)

                    ElseIf yQuemeQuem_Repeteconta = 5 Then
                        yQuemeQuem_msDescr5 = QeQ_Descricao2(IndMatriz2)
                    End If

                End If
            End If

            IndMatriz2 = IndMatriz2 + 1
        Loop

        ' Outros gets a label only when there was a sixth positive item. Otherwise msDescr6 stays
        ' empty, and the trimming below drops the sixth sector.
        If yQuemeQuem_Repeteconta > 5 Then
            yQuemeQuem_msDescr6 = "Outros"
        End If
        ' Both progress bars move to 40 once the chart data are collected.
        frmRankingFiltro.Barra1.Value = 40
        Barra1.Value = 40
        ' Column 6 is always filled, and holds 0 when there are five or fewer positive items.
        i = 6
        ' The Outros sum goes into column 6 after the loop, once it is complete.
        c(1, i) = "Outros"
        c(2, i) = yQuemeQuem_SomaTrabalho22

        frmRankingFiltro.Barra1.Value = 50
        Barra1.Value = 50
        Chart.setLicenseCode("YOUR-CHARTDIRECTOR-LICENSE-CODE")

        ' The = operator on strings treats Nothing as equal to "", so this also catches slots the
        ' ranking loop never filled when there are fewer than five positive items. Each such slot
        ' becomes 0 before the text values are converted to Double below.
        If c(2, 1) = "" Then c(2, 1) = 0
        If c(2, 2) = "" Then c(2, 2) = 0
        If c(2, 3) = "" Then c(2, 3) = 0
        If c(2, 4) = "" Then c(2, 4) = 0
        If c(2, 5) = "" Then c(2, 5) = 0
        If c(2, 6) = "" Then c(2, 6) = 0

        ' Each text value converts back to Double here, under the same culture that produced it.
        data = {c(2, 1), c(2, 2), c(2, 3), c(2, 4), c(2, 5), c(2, 6)}
        ' colors always has six entries. setColors2 replaces the palette from Chart.DataColor
        ' onward, so a trimmed chart uses the first colours in order.
        colors = {6728430, 15645474, 12648447, 12632319, 8438015, 16744576}
        ' labels pairs with data by position. An empty label marks a slot with no positive item.
        labels = {yQuemeQuem_msDescr1, yQuemeQuem_msDescr2, yQuemeQuem_msDescr3, yQuemeQuem_msDescr4, yQuemeQuem_msDescr5, yQuemeQuem_msDescr6}
        ' This array gives one depth per sector for set3D2: the deepest for the leading item, then
        ' shallower ones.
        offsets = {40, 35, 30, 25, 20, 10}

        ' These trims cascade, and each later block overwrites what an earlier one set, so their
        ' order matters. With three positive items, msDescr4, msDescr5 and msDescr6 are all empty,
        ' and the msDescr4 block, which runs last among the matching ones, leaves three sectors.
        ' data, labels and offsets must always end with the same length, because setData pairs
        ' values with labels and set3D2 takes one depth per sector.
        If yQuemeQuem_msDescr6 = "" Then
            ' Without Outros the chart keeps five sectors, with its own set of depths.
            data = {c(2, 1), c(2, 2), c(2, 3), c(2, 4), c(2, 5)}
            labels = {yQuemeQuem_msDescr1, yQuemeQuem_msDescr2, yQuemeQuem_msDescr3, yQuemeQuem_msDescr4, yQuemeQuem_msDescr5}
            offsets = {40, 30, 25, 15, 10}

        End If
        If yQuemeQuem_msDescr5 = "" Then
            ' This leaves four sectors when only four items are positive.
            data = {c(2, 1), c(2, 2), c(2, 3), c(2, 4)}
            labels = {yQuemeQuem_msDescr1, yQuemeQuem_msDescr2, yQuemeQuem_msDescr3, yQuemeQuem_msDescr4}
            offsets = {40, 30, 25, 15}

        End If
        If yQuemeQuem_msDescr4 = "" Then
            data = {c(2, 1), c(2, 2), c(2, 3)}
            labels = {yQuemeQuem_msDescr1, yQuemeQuem_msDescr2, yQuemeQuem_msDescr3}
            offsets = {40, 30, 25}

        End If
        If yQuemeQuem_msDescr3 = "" Then
            ' This leaves two sectors when only two items are positive.
            data = {c(2, 1), c(2, 2)}
            labels = {yQuemeQuem_msDescr1, yQuemeQuem_msDescr2}
            offsets = {40, 30}

        End If
        ' When no item is positive, msDescr1 and msDescr2 are both empty. This block then leaves a
        ' single sector of value 0 with an empty label.
        If yQuemeQuem_msDescr2 = "" Then
            data = {c(2, 1)}
            labels = {yQuemeQuem_msDescr1}
            offsets = {40}

        End If

        ' Worked example for largura = 1000 and altura = 700: the chart is 950 by 600, the radius
        ' is 260 and the centre is at (350, 320). altura must exceed 180 for the radius to be
        ' positive.
        Dim pieChart As PieChart = New PieChart(largura - 50, altura - 100)
        ' This sets '.' as the thousands separator and ',' as the decimal separator for numbers
        ' that ChartDirector prints, so a tooltip value shows as 1.234,56.
        pieChart.setNumberFormat("."c, ","c)
        pieChart.setColors2(Chart.DataColor, colors)
        ' / is floating division, and assigning the result to Integer rounds half to even, so 521
        ' / 2 = 260.5 becomes 260.
        Dim RadiusP As Integer = (altura - 180) / 2
        Dim cxP As Integer = (largura - 300) / 2
        Dim cyP As Integer = RadiusP + 60
        ' The pie sits in the left part of the chart, leaving the right side to the legend placed
        ' at largura - 420.
        pieChart.setPieSize(cxP, cyP, RadiusP)
        pieChart.setSectorStyle(2)
        pieChart.setLabelLayout(Chart.CircleLayout, 5)
        ' {sector} is zero-based; adding 1 numbers the slices from 1 so they match the legend.
        pieChart.setLabelFormat("{={sector}+1}")

        ' Each title ends with the measure in words.
        If cmbTipo.Text = "Valores" Then
            ' Mid returns an empty string when the start lies past the end, so short descriptions
            ' add nothing extra. Only the first 420 characters of xDescricaoGrafico2b are shown. A
            ' line break follows the first 140 characters, and the next two chunks are joined
            ' directly.
            pieChart.addTitle(xDescricaoGrafico2a & vbLf & vbLf & Mid(xDescricaoGrafico2b, 1, 140) & vbLf & Mid(xDescricaoGrafico2b, 141, 140) & Mid(xDescricaoGrafico2b, 281, 140) & xDescricaoGrafico22b & " em valores", "arial.ttf", TAMANHO_FONTE_GRAFICO)
        ElseIf cmbTipo.Text = "Rentabilidade" Then
            pieChart.addTitle(xDescricaoGrafico2a & vbLf & vbLf & Mid(xDescricaoGrafico2b, 1, 140) & vbLf & Mid(xDescricaoGrafico2b, 141, 140) & Mid(xDescricaoGrafico2b, 281, 140) & xDescricaoGrafico22b & " em rentabilidade", "arial.ttf", TAMANHO_FONTE_GRAFICO)
        ElseIf cmbTipo.Text = "Quantidades" Then
            pieChart.addTitle(xDescricaoGrafico2a & vbLf & vbLf & Mid(xDescricaoGrafico2b, 1, 140) & vbLf & Mid(xDescricaoGrafico2b, 141, 140) & Mid(xDescricaoGrafico2b, 281, 140) & xDescricaoGrafico22b & " em quantidades", "arial.ttf", TAMANHO_FONTE_GRAFICO)
        ElseIf cmbTipo.Text = "Litros" Then
            pieChart.addTitle(xDescricaoGrafico2a & vbLf & vbLf & Mid(xDescricaoGrafico2b, 1, 140) & vbLf & Mid(xDescricaoGrafico2b, 141, 140) & Mid(xDescricaoGrafico2b, 281, 140) & xDescricaoGrafico22b & " em litros", "arial.ttf", TAMANHO_FONTE_GRAFICO)
        ElseIf cmbTipo.Text = "Quilos" Then
            pieChart.addTitle(xDescricaoGrafico2a & vbLf & vbLf & Mid(xDescricaoGrafico2b, 1, 140) & vbLf & Mid(xDescricaoGrafico2b, 141, 140) & Mid(xDescricaoGrafico2b, 281, 140) & xDescricaoGrafico22b & " em quilos", "arial.ttf", TAMANHO_FONTE_GRAFICO)
        ElseIf cmbTipo.Text = "Metros" Then
            pieChart.addTitle(xDescricaoGrafico2a & vbLf & vbLf & Mid(xDescricaoGrafico2b, 1, 140) & vbLf & Mid(xDescricaoGrafico2b, 141, 140) & Mid(xDescricaoGrafico2b, 281, 140) & xDescricaoGrafico22b & " em metros", "arial.ttf", TAMANHO_FONTE_GRAFICO)
        End If

        ' data and labels must have equal lengths here.
        pieChart.setData(data, labels)

        ' set3D2 takes one depth per sector, so offsets must match data in length after the
        ' trimming above.
        pieChart.set3D2(offsets)
        ' The first slice starts at 225 degrees; the slices follow in data order.
        pieChart.setStartAngle(225)

        ' For largura = 1000 the legend starts at x = 580 and, being 350 wide, ends at 930, inside
        ' the 950-pixel chart.
        Dim legendBox As LegendBox = pieChart.addLegend(largura - 420, 175, True, "arialb.ttf", 8)
        ' Legend entries are left-aligned inside a box of fixed width.
        legendBox.setAlignment(Chart.Left)
        legendBox.setWidth(350)
        legendBox.setBackground(Chart.Transparent, &H444444)
        legendBox.setRoundedCorners()
        legendBox.setMargin(16)
        legendBox.setKeySpacing(0, 5)
        legendBox.setKeyBorder(Chart.SameAsMainColor)
        ' Each legend row shows the same {sector}+1 number as the slice label, then the label in a
        ' 230-pixel block, then the share right-aligned in a 40-pixel block.
        legendBox.setText("<*block,valign=top*>{={sector}+1}.<*advanceTo=22*><*block,width=230*>{label}<*/*><*block,width=40,halign=right*>{percent}<*/*>%")

        ' The chart is attached to the viewer before makeChart renders it.
        Chart1.Chart = pieChart

        ' makeChart writes the PNG and lays out the chart. The image map is built afterwards from
        ' that layout.
        pieChart.makeChart(Environ("AppData") & "\Cyreren\Análises\html\TelaGrafico2.png")
        ' Tooltip values use the separators set by setNumberFormat above.
        Chart1.ImageMap = pieChart.getHTMLImageMap("clickable", "", "title='{label}: R${value} ({percent}%)'")

        yQuemeQuem_xUltimo = " "
        ' Drawing is complete, so both bars reach 100 and are then hidden.
        frmRankingFiltro.Barra1.Value = 100
        Barra1.Value = 100
        frmRankingFiltro.Barra1.Visible = False
        Barra1.Visible = False

        ' RankingAbaVisivel picks the visible view: 1 for the chart, 2 for the HTML report, 3 for
        ' the detail panel. Any other value leaves visibility as it was.
        If RankingAbaVisivel = 1 Then
            ' Chart view.
            Chart1.Visible = True
            netControl1.Visible = False
            panelDetalhado.Visible = False

        End If

        If RankingAbaVisivel = 2 Then
            ' Report view, showing the temp.htm loaded above.
            netControl1.Visible = True
            panelDetalhado.Visible = False
            Chart1.Visible = False
        End If

        If RankingAbaVisivel = 3 Then
            ' Detail view.
            netControl1.Visible = False
            panelDetalhado.Visible = True
            Chart1.Visible = False
        End If

    End Sub

End Class

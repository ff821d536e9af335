' Builds the detail side of a results form that compares a current period with the previous year.
' A chart-type change redraws the chart and can rebuild the grid. A detail-combo change reloads
' data from the database and shows the detail grid. FazExcel writes an HTML table to a temporary
' file: a title, one row per period, totals, then a copy of the visible detail grid. The arrays
' ValuesVI, ValuesRI and Values are read from index 1 to yInvestiga_Trabalho1Conta, and the
' yInvestiga_ string flags make each handler skip its first firing.
Imports System.IO
Imports System.Text
Imports Cyreren.Core.Model
Imports Cyreren.Core

Partial Friend Class frmEvolucaoResultado
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below can bind the combo, browser, progress and
    ''' chart events to this form's handlers.
    ''' </summary>
    Public WithEvents comboDetalhes As ComboBox
    Public WithEvents cmbTipo As ComboBox
    Public WithEvents netControl1 As WebBrowser
    Public WithEvents barraProgresso As ProgressBar
    Friend WithEvents Chart1 As ChartDirector.WinChartViewer

    Private Sub cmbTipo_SelectedIndexChanged(eventSender As Object, eventArgs As EventArgs) Handles cmbTipo.SelectedIndexChanged

        ' The first firing only sets the flag, so the chart is not drawn then. Later changes
        ' redraw it at the form size less 50 pixels of width and 100 of height.
        If yInvestiga_PrimeiroGrafico = "x" Then
            GeraGrafico(Width - 50, Height - 100)
        End If
        yInvestiga_PrimeiroGrafico = "x"

        ' The grid is rebuilt here only while imgDetalhado is disabled.
        If Not imgDetalhado.Enabled Then
            FazDataGrid()
        End If
    End Sub

    ''' <summary>
    ''' The whole document is built in one StringBuilder and written to disk at the end.
    ''' cmbTipo.Text picks the header columns, the source array and the number format.
    ''' </summary>
    Public Sub FazExcel()


        Dim sb As New StringBuilder
        Dim fsaida As StreamWriter = Nothing
        sb.AppendLine("<html>")
        sb.AppendLine("<body><table>")
        sb.AppendLine("<tr style=""font-weight: bold;"">")
        ' Rentabilidade uses a sold / profit / margin layout. Every other type uses current /
        ' previous year / evolution.
        If cmbTipo.Text = "Rentabilidade" Then
            sb.AppendLine("<td style=""width: 600px;"">Cyreren Análises - EVOLUÇÃO em rentabilidade</td></tr>")
            sb.AppendLine("<tr></tr>")
            sb.AppendLine("<tr><td>" & yInvestiga_ListHelpCampo & "</td></tr>")
            sb.AppendLine("<tr><td>" & xDescricaoGrafico11c & "</td></tr>")
            sb.AppendLine("<tr></tr>")
            sb.AppendLine("<tr><td><b>Data</b></td>")
            sb.AppendLine("<td><b>Valor Vendido</b></td>")
            sb.AppendLine("<td><b>Rentabilidade</b></td>")
            sb.AppendLine("<td><b>Margem %</b></td></tr>")
            sb.AppendLine("<tr></tr>")
        Else
            If cmbTipo.Text = "Valores" Then
                sb.AppendLine("<td style=""width: 600px;"">Cyreren Análises - EVOLUÇÃO em valores</td></tr>")
            End If
            If cmbTipo.Text = "Quantidades" Then
                sb.AppendLine("<td style=""width: 600px;"">Cyreren Análises -  EVOLUÇÃO em quantidades</td></tr>")
            End If
            If cmbTipo.Text = "Litros" Then
                sb.AppendLine("<td style=""width: 600px;"">Cyreren Análises -  EVOLUÇÃO em litros</td></tr>")
            End If
            If cmbTipo.Text = "Quilos" Then
                sb.AppendLine("<td style=""width: 600px;"">Cyreren Análises -  EVOLUÇÃO em quilos</td></tr>")
            End If
            If cmbTipo.Text = "Metros" Then
                sb.AppendLine("<td style=""width: 600px;"">Cyreren Análises -  EVOLUÇÃO em metros</td></tr>")
            End If
            sb.AppendLine("<tr></tr>")
            sb.AppendLine("<tr><td>" & yInvestiga_ListHelpCampo & "</td></tr>")
            sb.AppendLine("<tr><td>" & xDescricaoGrafico11c & "</td></tr>")
            sb.AppendLine("<tr></tr>")
            sb.AppendLine("<tr><td><b>Data</b></td>")
            sb.AppendLine("<td><b>Período Atual</b></td>")
            sb.AppendLine("<td><b>Ano Anterior</b></td>")
            sb.AppendLine("<td><b>Evolução %</b></td></tr>")
        End If

        ' St1 and St2 add up column 2 and column 3 of every row, including rows written as zeros
        ' or left out, and they feed the Total row.
        Dim St1 As Double
        Dim St2 As Double
        ' i starts at 1 because the arrays are read from index 1 up to the row count.
        i = 1
        Do While i <= yInvestiga_Trabalho1Conta
            ' For Valores, labels come from ValuesV and numbers from ValuesVI, shown with two
            ' decimals.
            If cmbTipo.Text = "Valores" Then
                St1 = St1 + ValuesVI(i, 2)
                St2 = St2 + ValuesVI(i, 3)
                ' When either side is zero the evolution cell is written as 0 rather than
                ' computed, so the division below only runs when both values are non-zero.
                If ValuesVI(i, 2) = 0 And ValuesVI(i, 3) <> 0 Then
                    sb.AppendLine("<tr><td><p align=Left>" & ValuesV(i, 1) & "</p></td>")
                    sb.AppendLine("<td>0</td>")
                    sb.AppendLine("<td>" & Format(ValuesVI(i, 3), "###,###,###.00") & "</td>")
                    sb.AppendLine("<td>0</td></tr>")
                Else
                    If ValuesVI(i, 2) <> 0 And ValuesVI(i, 3) = 0 Then
                        sb.AppendLine("<tr><td><p align=Left>" & ValuesV(i, 1) & "</p></td>")
                        sb.AppendLine("<td>" & Format(ValuesVI(i, 2), "###,###,###.00") & "</td>")
                        sb.AppendLine("<td>0</td>")
                        sb.AppendLine("<td>0</td></tr>")
                    Else
                        If ValuesVI(i, 2) = 0 And ValuesVI(i, 3) = 0 Then
                            sb.AppendLine("<tr><td><p align=Left>" & ValuesV(i, 1) & "</p></td>")
                            sb.AppendLine("<td>0</td>")
                            sb.AppendLine("<td>0</td>")
                            sb.AppendLine("<td>0</td></tr>")
                        Else
                            If ValuesVI(i, 2) <> 0 And ValuesVI(i, 3) <> 0 Then
                                Dim V As Double
                                sb.AppendLine("<tr><td><p align=Left>" & ValuesV(i, 1) & "</p></td>")
                                sb.AppendLine("<td>" & Format(ValuesVI(i, 2), "###,###,###.00") & "</td>")
                                sb.AppendLine("<td>" & Format(ValuesVI(i, 3), "###,###,###.00") & "</td>")
                                ' Evolution is the current value as a percentage of the previous
                                ' one, minus 100. For example 120 against 100 gives 20.00, and 80
                                ' against 100 gives -20.00.
                                V = ValuesVI(i, 2) * 100 / ValuesVI(i, 3) - 100
                                ' A value below last year's, meaning negative evolution, is
                                ' written in red.
                                If ValuesVI(i, 2) < ValuesVI(i, 3) Then
                                    sb.AppendLine("<td><font color='#FF0000'>" & Format(V, "###,###.00") & "</font></td></tr>")
                                Else
                                    sb.AppendLine("<td>" & Format(V, "###,###.00") & "</td></tr>")
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                If cmbTipo.Text = "Rentabilidade" Then
                    St1 = St1 + ValuesRI(i, 2)
                    St2 = St2 + ValuesRI(i, 3)
                    ' A row is left out only when both columns are zero.
                    If ValuesRI(i, 2) <> 0 Or ValuesRI(i, 3) <> 0 Then
                        sb.AppendLine("<tr><td><p align=Left>" & ValuesR(i, 1) & "</p></td>")
                        sb.AppendLine("<td>" & Format(ValuesRI(i, 2), "###,###,###.00") & "</td>")
                        sb.AppendLine("<td>" & Format(ValuesRI(i, 3), "###,###,###.00") & "</td>")
                        ' Margin is column 3 as a percentage of column 2. For example 250 of 1000
                        ' gives 25.00, and a zero column 2 prints 0.
                        sb.AppendLine("<td>" & If(ValuesRI(i, 2) <> 0, Format(ValuesRI(i, 3) * 100 / ValuesRI(i, 2), "###,###.00"), "0") & "</td></tr>")
                    End If
                Else
                    ' Unit types keep their numbers as strings, where an empty string counts as 0.
                    ' They are shown as whole numbers.
                    St1 = St1 + If(Values(i, 2) = "", 0, CDbl(Values(i, 2)))
                    St2 = St2 + If(Values(i, 3) = "", 0, CDbl(Values(i, 3)))
                    Dim stA As Double = If(Values(i, 2) = "", 0, CDbl(Values(i, 2)))
                    Dim stC As Double = If(Values(i, 3) = "", 0, CDbl(Values(i, 3)))
                    If Values(i, 2) = "" And Values(i, 3) <> "" Then
                        sb.AppendLine("<tr><td><p align=Left>" & Values(i, 1) & "</p></td>")
                        sb.AppendLine("<td>0</td>")
                        sb.AppendLine("<td>" & Format(stC, "###,###,##0") & "</td>")
                        sb.AppendLine("<td>0</td></tr>")
                    Else
                        If Values(i, 2) <> "" And Values(i, 3) = "" Then
                            sb.AppendLine("<tr><td><p align=Left>" & Values(i, 1) & "</p></td>")
                            sb.AppendLine("<td>" & Format(stA, "###,###,##0") & "</td>")
                            sb.AppendLine("<td>0</td>")
                            sb.AppendLine("<td>0</td></tr>")
                        Else
                            If Values(i, 2) = "" And Values(i, 3) = "" Then
                                sb.AppendLine("<tr><td><p align=Left>" & Format(Values(i, 1), "###,###,##0") & "</p></td>")
                                sb.AppendLine("<td>0</td>")
                                sb.AppendLine("<td>0</td>")
                                sb.AppendLine("<td>0</td></tr>")
                            Else
                                If Values(i, 2) <> "" And Values(i, 3) <> "" Then
                                    Dim V As Double
                                    sb.AppendLine("<tr><td><p align=Left>" & Values(i, 1) & "</p></td>")
                                    sb.AppendLine("<td>" & Format(stA, "###,###,##0") & "</td>")
                                    sb.AppendLine("<td>" & Format(stC, "###,###,##0") & "</td>")
                                    ' This is computed the same way as the Valores branch, from
                                    ' the string cells. For example "150" against "100" gives
                                    ' 50.00.
                                    V = Values(i, 2) * 100 / Values(i, 3) - 100
                                    If stA < stC Then
                                        sb.AppendLine("<td><font color='#FF0000'>" & Format(V, "###,###.00") & "</font></td></tr>")
                                    Else
                                        sb.AppendLine("<td>" & Format(V, "###,###.00") & "</td></tr>")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            i = i + 1
        Loop

        sb.AppendLine("<tr></tr>")
        sb.AppendLine("<tr><td><p align=Left><b>Total</b></p></td>")
        ' Money totals get two decimals and unit totals get whole numbers.
        If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
            sb.AppendLine("<td><b>" & Format(St1, "###,###,###.00") & "</b></td>")
            sb.AppendLine("<td><b>" & Format(St2, "###,###,###.00") & "</b></td>")
        Else
            sb.AppendLine("<td><b>" & Format(St1, "###,###,##0") & "</b></td>")
            sb.AppendLine("<td><b>" & Format(St2, "###,###,##0") & "</b></td>")
        End If
        ' The total margin is St2 as a percentage of St1. For example 250 of 1000 gives 25.00, and
        ' it turns red only when St2 exceeds St1.
        If cmbTipo.Text = "Rentabilidade" Then
            If St1 < St2 Then
                sb.AppendLine("<td><font color='#FF0000'><b>" & If(St1 <> 0, Format(St2 * 100 / St1, "###,###,###.00"), "0") & "</b></font></td></tr>")
            Else
                sb.AppendLine("<td><b>" & If(St1 <> 0, Format(St2 * 100 / St1, "###,###,###.00"), "0") & "</b></td></tr>")
            End If
        Else
            ' The total evolution is St1 as a percentage of St2, minus 100. For example 1100
            ' against 1000 gives 10.00, and a zero St2 prints 0.
            If St1 < St2 Then
                sb.AppendLine("<td><font color='#FF0000'><b>" & If(St2 <> 0, Format(St1 * 100 / St2 - 100, "###,###,###.00"), "0") & "</b></font></td></tr>")
            Else
                sb.AppendLine("<td><b>" & If(St2 <> 0, Format(St1 * 100 / St2 - 100, "###,###,###.00"), "0") & "</b></td></tr>")
            End If
        End If
        sb.AppendLine("<tr></tr>")
        sb.AppendLine("<tr></tr>")

        ' The detail grid is appended only when it is visible: first its header texts, then each
        ' cell's ToString, with a Nothing cell written as empty.
        If Me.gridDetalhes.Visible = True Then
            Dim X As Integer
            Dim Y As Integer
            Dim z As String
            X = 0
            sb.AppendLine("<tr style=""font-weight: bold;"">")
            Do While X <> gridDetalhes.Columns.Count
                sb.AppendLine("<td>" & gridDetalhes.Columns(X).HeaderText & "</td>")
                X = X + 1
            Loop
            sb.AppendLine("</tr>")

            Y = 0
            Do While Y <> gridDetalhes.Rows.Count
                X = 0
                sb.AppendLine("<tr>")
                Do While X <> gridDetalhes.Columns.Count
                    If gridDetalhes.Rows(Y).Cells(X).Value Is Nothing Then
                        z = ""
                    Else
                        z = gridDetalhes.Rows(Y).Cells(X).Value.ToString
                    End If
                    sb.AppendLine(String.Format("<td>{0}</td>", z))
                    X = X + 1
                Loop
                sb.AppendLine("</tr>")
                Y = Y + 1
            Loop
        End If

        sb.AppendLine("<tr></tr>")
        ' The footer names the user only when xNomeUsuario is set.
        If xNomeUsuario <> "" Then
            sb.AppendLine("<tr><td><b><font  size='1'>Relatório gerado pelo Cyreren Análises para - " & xNomeUsuario & "</font></b></td>")
        Else
            sb.AppendLine("<tr><td><b><font  size='1'>Relatório gerado pelo Cyreren Análises</font></b></td>")
        End If

        sb.AppendLine("</table></body></html>")
        ' Any previous file is deleted, so each export starts from an empty file under the user's
        ' AppData folder.
        If Dir(Environ("AppData") & "\Cyreren\Análises\html\tempxls1.dat") > "" Then
            Kill(Environ("AppData") & "\Cyreren\Análises\html\tempxls1.dat")
        End If
        ' ISO-8859-1 encoding writes the accented Portuguese labels as single bytes.
        fsaida = New StreamWriter(Environ("AppData") & "\Cyreren\Análises\html\tempxls1.dat", False, Encoding.GetEncoding("ISO-8859-1"))
        fsaida.Write(sb.ToString())
        fsaida.Flush()
        fsaida.Close()
        fsaida.Dispose()


    End Sub
    ' AtualizaGridDetalhado()
    ' ------------------------------------------------------------------------
    ' Recarrega o grid com os dados a partir do banco e da tela
    ' ------------------------------------------------------------------------
    Private Sub AtualizaGridDetalhado()
        ' DoEvents lets the progress bar repaint, because the database read and grid build run on
        ' the UI thread.
        barraProgresso.Value = 20
        barraProgresso.Visible = True
        Application.DoEvents()

        yInvestiga_PrimeiroGrid = "x"
        ' First requires the combo text to equal the plural description of one entry in Tipos.
        ' Otherwise it throws, and the grid is not reloaded.
        yInvestiga_Campo2 = Tipos.First(Function(t) t.DescricaoPlural = comboDetalhes.Text).TipoColuna

        ' Lê o banco
        FazLiteInvestiga2(yInvestiga_Campo2, Filtros)
        ' The stages of the work move the progress bar to 50 and then to 100 before it is hidden.
        barraProgresso.Value = 50
        Application.DoEvents()
        FazDataGrid()

        barraProgresso.Value = 100
        Application.DoEvents()
        gridDetalhes.Visible = True
        barraProgresso.Visible = False
        ' xGrfLst1 = "3" marks that the detail view is already set up. Later calls stop after
        ' refreshing the grid and skip rebuilding the period description and hiding the browser
        ' and chart.
        If xGrfLst1 = "3" Then
            Exit Sub
        End If
        xGrfLst1 = "3"
        ' The description reads as month/year to month/year, and FazExcel prints it under the
        ' title.
        xDescricaoGrafico11c = "Período de " & yInvestiga_MesInicial2 & "/" & yInvestiga_AnoInicial1 & "  a  " & yInvestiga_MesFinal2 & "/" & yInvestiga_AnoFinal1
        netControl1.Visible = False
        Chart1.Visible = False

    End Sub


    Private Sub comboDetalhes_SelectedIndexChanged(eventSender As Object, eventArgs As EventArgs) Handles comboDetalhes.SelectedIndexChanged
        ' The first selection change only sets yInvestiga_PrimeiroCombo. Reloading starts with the
        ' next change.
        If yInvestiga_PrimeiroCombo <> "" Then AtualizaGridDetalhado()
        yInvestiga_PrimeiroCombo = "x"
        Return
    End Sub

    ''' <summary>
    ''' Closing this form ends the whole application, not only this window.
    ''' </summary>
    Private Sub frmGrafico1G_FormClosed(eventSender As Object, eventArgs As FormClosedEventArgs) Handles Me.FormClosed

        Application.Exit()
    End Sub

End Class

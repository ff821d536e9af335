' Classifies each group's monthly activity as constant, new, recovered or newly inactive, totals
' it per month of the period, and shows the result as two ChartDirector charts, two HTML pages and
' a simpler HTML table written to an export file. GeraGrafico does all of this in one pass over
' state kept in ModuloGlobal. That state must already hold the records (Conq_ESCALA, Conq_ESCALA2
' and the amount arrays), the group list Conq_Quebra, the month lists Conq_DatasPeriodo and
' Conq_DatasTodas, and the activity grid Conq_SimNao. A record loop fills the month matrix
' Conq_Grafico and each group's focus-month totals; a group loop then counts groups per month and
' sets each group's focus-month status; only after both do the charts, pages and lists read those
' arrays. The progress bars on this form and on frmMovimentosFiltro move from 55 to 100 as the
' stages finish.
Imports System.Windows.Forms
Imports Cyreren.Core.Model
Imports System.Text
Imports ChartDirector

Partial Friend Class frmMovimentosResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho
    ''' <summary>
    ''' largura/altura 1 size the line chart and largura/altura 2 the bar chart, in pixels. mesBase
    ''' (1-12) and anoBase only set the combo boxes and the bar chart title. The month used to
    ''' classify and to fill the bars comes from ModuloGlobal.yMovimentos_FocoMes and
    ''' yMovimentos_FocoAno, so the caller must set both to the same month. yConquista_TipoGrafico
    ''' picks the measure: 1 group counts, 2 value, 3 rentabilidade, 4 quantidade, 5 litros, 6
    ''' quilos, 7 metros.
    ''' </summary>
    Public Sub GeraGrafico(ByVal largura_grafico1 As Integer, ByVal altura_grafico1 As Integer, ByVal largura_grafico2 As Integer, ByVal altura_grafico2 As Integer, ByVal mesBase As Integer, ByVal anoBase As Integer)

        Barra1.Visible = True
        ' Set to 1 while the method runs and back to 0 near the end. If an exception leaves the
        ' method early it stays 1.
        ModuloGlobal.yConquista_Gerando = 1

        ' ReDim without Preserve gives a new all-zero matrix, so each call sums from zero. Rows 1
        ' to yConquista_ContaDatasPeriodo follow Conq_DatasPeriodo, and row 0 is not written. For
        ' measure t (1-7), column t is the constant bucket, t + 7 the new bucket and t + 14 the
        ' recovered bucket. Column 22 counts groups that became inactive. Columns 1, 8 and 15 are
        ' group counts; the others are summed amounts.
        ReDim ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_ContaDatasPeriodo, 22)

        ' IndMatriz walks the records 1 to yConquista_Somando. yConquista_Quebra holds the
        ' previous record's group key, so the group lookup runs only when the key changes.
        ModuloGlobal.IndMatriz = 1
        ModuloGlobal.yConquista_Quebra = ""
        ModuloGlobal.yConquista_PosicaoQuebra = 1


        ' All records of a group must be next to each other. If a key comes back after another
        ' key, its focus totals are zeroed again and the sums made before are lost.
        Do While ModuloGlobal.IndMatriz <= ModuloGlobal.yConquista_Somando

            If ModuloGlobal.yConquista_Quebra <> ModuloGlobal.Conq_ESCALA(ModuloGlobal.IndMatriz) Then
                ' Finds the index of the first Conq_Quebra entry that contains the record's key,
                ' ignoring case. This is a substring test, so an earlier entry that contains the
                ' key as part of its text wins. The key must occur in Conq_Quebra. The index found
                ' is used as the group row in the Conq_QuebraStatus* arrays and in Conq_SimNao.
                ModuloGlobal.yConquista_PosicaoQuebra = Array.FindIndex(ModuloGlobal.Conq_Quebra, Function(s As String) s.IndexOf(ModuloGlobal.Conq_ESCALA(ModuloGlobal.IndMatriz), StringComparison.InvariantCultureIgnoreCase) >= 0)
                ModuloGlobal.yConquista_Quebra = ModuloGlobal.Conq_ESCALA(ModuloGlobal.IndMatriz)
                ' Zeroes the group's six focus-month totals when its run of records starts, so the
                ' sums below begin from nothing.
                ModuloGlobal.Conq_QuebraStatusFocoValor(ModuloGlobal.yConquista_PosicaoQuebra) = 0
                ModuloGlobal.Conq_QuebraStatusFocoRentab(ModuloGlobal.yConquista_PosicaoQuebra) = 0
                ModuloGlobal.Conq_QuebraStatusFocoQuant(ModuloGlobal.yConquista_PosicaoQuebra) = 0
                ModuloGlobal.Conq_QuebraStatusFocoQuantLT(ModuloGlobal.yConquista_PosicaoQuebra) = 0
                ModuloGlobal.Conq_QuebraStatusFocoQuantKG(ModuloGlobal.yConquista_PosicaoQuebra) = 0
                ModuloGlobal.Conq_QuebraStatusFocoQuantMT(ModuloGlobal.yConquista_PosicaoQuebra) = 0

            End If

            Dim mesano As String
            ' Focus month is the year followed by a two-digit month; month 7 becomes "07" after
            ' the year. It must use the same format as Conq_ESCALA2 and Conq_DatasPeriodo, or no
            ' record and no period month is ever treated as the focus month.
            mesano = String.Format("{0}{1}{2}", ModuloGlobal.yMovimentos_FocoAno, IIf(ModuloGlobal.yMovimentos_FocoMes < 10, "0", ""), ModuloGlobal.yMovimentos_FocoMes)
            ' Only focus-month records feed the per-group totals that the lists at the end show.
            ' Records from other months feed only Conq_Grafico.
            If ModuloGlobal.Conq_ESCALA2(ModuloGlobal.IndMatriz) = mesano Then
                ModuloGlobal.Conq_QuebraStatusFocoValor(ModuloGlobal.yConquista_PosicaoQuebra) += ModuloGlobal.Conq_Valor(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_QuebraStatusFocoRentab(ModuloGlobal.yConquista_PosicaoQuebra) += ModuloGlobal.Conq_Rentab(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_QuebraStatusFocoQuant(ModuloGlobal.yConquista_PosicaoQuebra) += ModuloGlobal.Conq_Quant(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_QuebraStatusFocoQuantLT(ModuloGlobal.yConquista_PosicaoQuebra) += ModuloGlobal.Conq_QuantLT(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_QuebraStatusFocoQuantKG(ModuloGlobal.yConquista_PosicaoQuebra) += ModuloGlobal.Conq_QuantKG(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_QuebraStatusFocoQuantMT(ModuloGlobal.yConquista_PosicaoQuebra) += ModuloGlobal.Conq_QuantMT(ModuloGlobal.IndMatriz)

            End If

            ' Linear search for the period row of the record's month. The loop has no upper bound,
            ' so each Conq_ESCALA2 value must be present in Conq_DatasPeriodo. Otherwise the index
            ' runs past the array and an exception is raised.
            ModuloGlobal.yConquista_PosicaoGrafico = 1
            Do While ModuloGlobal.Conq_ESCALA2(ModuloGlobal.IndMatriz) <> ModuloGlobal.Conq_DatasPeriodo(ModuloGlobal.yConquista_PosicaoGrafico)

                ModuloGlobal.yConquista_PosicaoGrafico += 1
            Loop

            ' Both bars are set here, and this value is written again on every record, not once
            ' per stage.
            frmMovimentosFiltro.Barra1.Value = 55
            Barra1.Value = 55

            ' Position of the same month in Conq_DatasTodas, the full month list whose indices are
            ' the columns of Conq_SimNao. This search has no bound either, so the month must be in
            ' that list.
            ModuloGlobal.yConquista_PosicaoDatasTodasAtual = 1
            Do While ModuloGlobal.Conq_ESCALA2(ModuloGlobal.IndMatriz) <> ModuloGlobal.Conq_DatasTodas(ModuloGlobal.yConquista_PosicaoDatasTodasAtual)

                ModuloGlobal.yConquista_PosicaoDatasTodasAtual += 1
            Loop

            ' Walks back from the month before the current one to the nearest month where
            ' Conq_SimNao marks the group as active (any non-zero value).
            ' yConquista_PosicaoDatasTodasAnterior stays 0 when there is no earlier active month,
            ' and the gap then stays 0. Example: current position 10, group active at 8 but not at
            ' 9 gives previous 8 and gap 2.
            ModuloGlobal.yConquista_PosicaoDatasDiferenca = 0
            ModuloGlobal.yConquista_PosicaoDatasTodasAnterior = 0
            ModuloGlobal.Contando = ModuloGlobal.yConquista_PosicaoDatasTodasAtual - 1

            ' Setting Contando to 0 ends the loop as soon as an active month is found. Reaching
            ' position 0 ends it with nothing found.
            Do While ModuloGlobal.Contando <> 0

                If ModuloGlobal.Conq_SimNao(ModuloGlobal.yConquista_PosicaoQuebra, ModuloGlobal.Contando) = 0 Then
                    ModuloGlobal.Contando -= 1
                Else
                    ModuloGlobal.yConquista_PosicaoDatasTodasAnterior = ModuloGlobal.Contando
                    ModuloGlobal.Contando = 0
                End If
            Loop
            If ModuloGlobal.yConquista_PosicaoDatasTodasAnterior <> 0 Then
                ModuloGlobal.yConquista_PosicaoDatasDiferenca = ModuloGlobal.yConquista_PosicaoDatasTodasAtual - ModuloGlobal.yConquista_PosicaoDatasTodasAnterior
            End If

            ' The gap since the group's last activity picks the bucket for the record's amounts. A
            ' gap of 0 (no earlier activity) goes to the new columns 9-14. A gap above
            ' yConquista_Inativos goes to the recovered columns 16-21. A gap from 1 to
            ' yConquista_Inativos goes to the constant columns 2-7. With yConquista_Inativos = 3,
            ' a gap of 2 is constant and a gap of 5 is recovered. A non-zero gap is at least 1, so
            ' one branch always applies.
            If ModuloGlobal.yConquista_PosicaoDatasDiferenca = 0 Then
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 9) += ModuloGlobal.Conq_Valor(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 10) += ModuloGlobal.Conq_Rentab(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 11) += ModuloGlobal.Conq_Quant(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 12) += ModuloGlobal.Conq_QuantLT(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 13) += ModuloGlobal.Conq_QuantKG(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 14) += ModuloGlobal.Conq_QuantMT(ModuloGlobal.IndMatriz)
            ElseIf ModuloGlobal.yConquista_PosicaoDatasDiferenca > ModuloGlobal.yConquista_Inativos Then
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 16) += ModuloGlobal.Conq_Valor(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 17) += ModuloGlobal.Conq_Rentab(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 18) += ModuloGlobal.Conq_Quant(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 19) += ModuloGlobal.Conq_QuantLT(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 20) += ModuloGlobal.Conq_QuantKG(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 21) += ModuloGlobal.Conq_QuantMT(ModuloGlobal.IndMatriz)
            ElseIf ModuloGlobal.yConquista_PosicaoDatasDiferenca < ModuloGlobal.yConquista_Inativos + 1 Then
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 2) += ModuloGlobal.Conq_Valor(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 3) += ModuloGlobal.Conq_Rentab(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 4) += ModuloGlobal.Conq_Quant(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 5) += ModuloGlobal.Conq_QuantLT(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 6) += ModuloGlobal.Conq_QuantKG(ModuloGlobal.IndMatriz)
                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_PosicaoGrafico, 7) += ModuloGlobal.Conq_QuantMT(ModuloGlobal.IndMatriz)
            End If

            ' Next record; the bucket row and gap are found again from scratch for it.
            ModuloGlobal.IndMatriz += 1
        Loop

        frmMovimentosFiltro.Barra1.Value = 60
        Barra1.Value = 60

        ' Second pass, per group. It counts groups per month in columns 1, 8, 15 and 22 and sets
        ' Conq_QuebraStatusFoco for the focus month. It reads only the month lists and
        ' Conq_SimNao, not the record arrays, so the counts follow the activity grid.
        For ModuloGlobal.i = 1 To ModuloGlobal.yConquista_SomandoQuebra

            ' 9 is the starting status and matches none of the lists (1-4) printed later. A group
            ' whose focus month gives no status stays out of all four lists. This happens when the
            ' focus month is not in the period, or when the group is idle then without just
            ' crossing the threshold.
            ModuloGlobal.Conq_QuebraStatusFoco(ModuloGlobal.i) = 9
            ' Each month of the full list is paired with the same month in the period list, and
            ' months outside the period are skipped. The look-back still uses full-list indices,
            ' so it can reach activity from before the period starts.
            For ModuloGlobal.yConquista_xSomando = 1 To ModuloGlobal.yConquista_ContaDatasTodas
                ' Every matching row of Conq_DatasPeriodo is incremented, so each month should
                ' appear there once.
                For ModuloGlobal.yConquista_xxSomando = 1 To ModuloGlobal.yConquista_ContaDatasPeriodo

                    If ModuloGlobal.Conq_DatasTodas(ModuloGlobal.yConquista_xSomando) = ModuloGlobal.Conq_DatasPeriodo(ModuloGlobal.yConquista_xxSomando) Then

                        ModuloGlobal.yConquista_PosicaoDatasDiferenca = 0
                        ModuloGlobal.yConquista_PosicaoDatasTodasAnterior = 0
                        ModuloGlobal.yConquista_PosicaoDatasTodasAtual = ModuloGlobal.yConquista_xSomando
                        ' Same look-back as in the record loop, over row i of Conq_SimNao and
                        ' starting from the month before xSomando.
                        ModuloGlobal.Contando = ModuloGlobal.yConquista_xSomando - 1

                        Do While ModuloGlobal.Contando <> 0

                            If ModuloGlobal.Conq_SimNao(ModuloGlobal.i, ModuloGlobal.Contando) = 0 Then
                                ModuloGlobal.Contando -= 1
                            Else
                                ModuloGlobal.yConquista_PosicaoDatasTodasAnterior = ModuloGlobal.Contando
                                ModuloGlobal.Contando = 0
                            End If
                        Loop
                        If ModuloGlobal.yConquista_PosicaoDatasTodasAnterior <> 0 Then
                            ModuloGlobal.yConquista_PosicaoDatasDiferenca = ModuloGlobal.yConquista_PosicaoDatasTodasAtual - ModuloGlobal.yConquista_PosicaoDatasTodasAnterior
                        End If

                        Dim mesano As String
                        mesano = String.Format("{0}{1}{2}", ModuloGlobal.yMovimentos_FocoAno, IIf(ModuloGlobal.yMovimentos_FocoMes < 10, "0", ""), ModuloGlobal.yMovimentos_FocoMes)


                        ' The group is active in this month. The gap picks the bucket as it does
                        ' for amounts, and that bucket's count column goes up by 1: 8 for new, 15
                        ' for recovered, 1 for constant.
                        If ModuloGlobal.Conq_SimNao(ModuloGlobal.i, ModuloGlobal.yConquista_xSomando) = 1 Then
                            If ModuloGlobal.yConquista_PosicaoDatasDiferenca = 0 Then

                                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_xxSomando, 8) += 1
                                ' Status is set only when this month is the focus month. Each
                                ' group therefore ends with its focus-month status (2 new, 3
                                ' recovered, 1 constant) or keeps 9.
                                If mesano = ModuloGlobal.Conq_DatasPeriodo(ModuloGlobal.yConquista_xxSomando) Then ModuloGlobal.Conq_QuebraStatusFoco(ModuloGlobal.i) = 2

                            ElseIf ModuloGlobal.yConquista_PosicaoDatasDiferenca > ModuloGlobal.yConquista_Inativos Then

                                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_xxSomando, 15) += 1
                                If mesano = ModuloGlobal.Conq_DatasPeriodo(ModuloGlobal.yConquista_xxSomando) Then ModuloGlobal.Conq_QuebraStatusFoco(ModuloGlobal.i) = 3

                            ElseIf ModuloGlobal.yConquista_PosicaoDatasDiferenca < ModuloGlobal.yConquista_Inativos + 1 Then

                                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_xxSomando, 1) += 1
                                If mesano = ModuloGlobal.Conq_DatasPeriodo(ModuloGlobal.yConquista_xxSomando) Then ModuloGlobal.Conq_QuebraStatusFoco(ModuloGlobal.i) = 1

                            End If
                        Else
                            ' The group is idle this month. It counts as newly inactive only in
                            ' the one month whose gap is exactly yConquista_Inativos + 1. Example:
                            ' threshold 3 and last activity at position 6. Position 10 has gap 4,
                            ' so it adds to column 22 and gets status 4 if it is the focus month.
                            ' Positions 7-9 and 11 onward add nothing. A group with no earlier
                            ' activity has gap 0 and is never counted here.
                            If ModuloGlobal.yConquista_PosicaoDatasDiferenca = ModuloGlobal.yConquista_Inativos + 1 Then
                                ModuloGlobal.Conq_Grafico(ModuloGlobal.yConquista_xxSomando, 22) += 1
                                If mesano = ModuloGlobal.Conq_DatasPeriodo(ModuloGlobal.yConquista_xxSomando) Then ModuloGlobal.Conq_QuebraStatusFoco(ModuloGlobal.i) = 4
                            End If
                        End If
                    End If

                Next
            Next
        Next

        frmMovimentosFiltro.Barra1.Value = 65
        Barra1.Value = 65

        ' Shows the threshold that was just used, so the screen matches the classification.
        cmbInativos.Text = ModuloGlobal.yConquista_Inativos.ToString

        ' Shared flag telling other code that the result screen is showing. The two captions are
        ' cleared before being rebuilt below.
        ModuloGlobal.TelaResultadoMovimentoVisivel = True
        xDescricaoGrafico7a = ""
        xDescricaoGrafico77b = ""


        ' Year list runs from the start year to the end year of the period, both included. If the
        ' end year came before the start year the list would stay empty.
        Me.cmbFocoAno1.Items.Clear()
        Dim _ano As Integer = ModuloGlobal.yMovimentos_PeriodoInicial.Year
        Dim _ultimoAno As Integer = ModuloGlobal.yMovimentos_PeriodoFinal.Year
        While _ano <= _ultimoAno
            cmbFocoAno1.Items.Add(_ano.ToString)
            _ano += 1
        End While

        ' mesBase is 1-based and the combo index is 0-based, so mesBase 1 selects index 0.
        cmbFocoAno1.Text = anoBase.ToString()
        comboFocoMes.SelectedIndex = mesBase - 1

        ' Period caption built from the day, the month description held in ModuloGlobal and the
        ' year of each end of the period.
        xDescricaoGrafico77b = String.Format("Período de {0}/{1}/{2} a {3}/{4}/{5}", ModuloGlobal.yMovimentos_PeriodoInicial.Day, ModuloGlobal.yMovimentos_MesInicialDescricao, ModuloGlobal.yMovimentos_PeriodoInicial.Year, ModuloGlobal.yMovimentos_PeriodoFinal.Day, ModuloGlobal.yMovimentos_MesFinalDescricao, ModuloGlobal.yMovimentos_PeriodoFinal.Year)
        ' First throws InvalidOperationException when no entry of ModuloGlobal.Tipos has
        ' TipoColuna equal to MovimentosTipo. The type must therefore be registered before this
        ' call.
        Dim tipoNome = ModuloGlobal.Tipos.First(Function(t) t.TipoColuna = ModuloGlobal.MovimentosTipo).DescricaoPlural
        xDescricaoGrafico7a = String.Format("Movimentos de {0}", tipoNome)
        ' " em " is added only when filters exist. The filter text itself comes from
        ' yConquista_ListHelpCampo in the headings below.
        If Filtros.Count > 0 Then xDescricaoGrafico7a = xDescricaoGrafico7a + " em "
        ' Numpoints, the number of period months, sizes the chart arrays and bounds the row loop.
        Numpoints = ModuloGlobal.yConquista_ContaDatasPeriodo

        'GERA EM HTML
        ' File numbers 1 and 2 left open by an earlier call that stopped part way are closed first.
        FileClose(1, 2)
        ' File 1 becomes TelaValores.htm, the page loaded into netControl1 at the end. File 2
        ' becomes relatorio7.htm, which also gets a footer with the user name. Output mode
        ' replaces earlier contents, and the html folder under AppData must already exist.
        FileOpen(1, Environ("AppData") & "\Cyreren\Análises\html\TelaValores.htm", OpenMode.Output)

        ' Page header shows the measure chosen in cmbTipo, the movement caption, the filter text
        ' and the period caption.
        PrintLine(1, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0' rightmargin='0'>")
        PrintLine(1, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr> <td><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
        PrintLine(1, "<tr><td><p><font color='#333333' size='2' face='arial'><strong> <font color='#A8A8A8' face='verdana'>Movimentos (Expresso em " & cmbTipo.Text & ")</font></strong></font></p><font color='#333333' size='2' face='arial'><strong>")
        PrintLine(1, "<font size='1' face='verdana'>" & xDescricaoGrafico7a & "</font></strong></font><font size='1' face='verdana'><br>")
        PrintLine(1, "<font color='#333333'>" & yConquista_ListHelpCampo & "</font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico77b & "</font></td></tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")
        ' With TipoGrafico 1 (group counts) the table has a fifth column for groups that became
        ' inactive. The amount measures have four columns because column 22 is a count with no
        ' amount counterpart. The header column count must match the cells the row loop writes.
        If yConquista_TipoGrafico = 1 Then
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Per&iacute;odo</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Constantes</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Novos</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Foram Recuperados</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Tornaram-se Inativos</font></strong></td></tr>")
        Else
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Per&iacute;odo</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Constantes</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Novos</font></strong></td>")
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Foram Recuperados</font></strong></td></tr>")
        End If

        ' Same header as file 1 except that the measure name sits in the caption line.
        FileOpen(2, Environ("AppData") & "\Cyreren\Análises\html\relatorio7.htm", OpenMode.Output)

        PrintLine(2, "<html><head><style type='text/css'><!-- a {color: #666666;} --></style></head><body leftmargin='0' topmargin='0' marginwidth='0'>")
        PrintLine(2, "<table width='100%' border='0' cellspacing='0' cellpadding='0'><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='0'><tr> <td><table width='100%' border='0' cellspacing='0' cellpadding='3'><tr>")
        PrintLine(2, "<td height='27'><table width='100%' border='0' cellspacing='0' cellpadding='0'>")
        PrintLine(2, "</tr></table></td></tr><tr><td> <font color='#333333' size='2' face='arial'><strong>")
        PrintLine(2, "<font size='1' face='verdana'>" & xDescricaoGrafico7a & " (Expresso em " & cmbTipo.Text & ")</font></strong></font><font size='1' face='verdana'><br>")
        PrintLine(2, "<font color='#333333'>" & yConquista_ListHelpCampo & "</font></font><br><font size='1' face='verdana' color='#333333'>" & xDescricaoGrafico77b & "</font></td></tr></table></td></tr></table></td></tr><tr><td colspan='2'>&nbsp;</td></tr><tr><td colspan='2'><table width='100%' border='0' cellspacing='0' cellpadding='3'>")

        ' Same column choice as file 1, so both pages line up with the rows written later.
        If yConquista_TipoGrafico = 1 Then
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Per&iacute;odo</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Constantes</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Novos</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Foram Recuperados</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Tornaram-se Inativos</font></strong></td></tr>")
        Else
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Per&iacute;odo</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Constantes</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Novos</font></strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Foram Recuperados</font></strong></td></tr>")
        End If

        ' Create a builder and a file.
        Dim builder As New StringBuilder()
        Dim file As System.IO.StreamWriter = Nothing

        ' The builder collects a plain HTML table with the same sections as the pages but no font
        ' tags. It is written at the end to tempxls7.dat for export.
        builder.AppendLine("<html><body><table>")
        builder.AppendLine("<tr style=""font-weight: bold;"">")
        ' The export title repeats the measure text from cmbTipo.
        builder.AppendLine("<td style=""width: 600px;"">Cyreren Análises  -  MOVIMENTOS expresso em (" & cmbTipo.Text & ")</td></tr>")

        builder.AppendLine("<tr></tr>")
        ' Write filters
        builder.AppendLine("<tr><td>" & xDescricaoGrafico7a & "</td></tr>")

        ' Filter text line, then the column headings chosen the same way as in the pages.
        builder.AppendLine("<tr><td>" & yConquista_ListHelpCampo & "</td></tr>")
        If yConquista_TipoGrafico = 1 Then
            builder.AppendLine("<tr><td><b>Período</b></td>")
            builder.AppendLine("<td><b>Constantes</b></td>")
            builder.AppendLine("<td><b>Novos</b></td>")
            builder.AppendLine("<td><b>Foram Recuperados</b></td>")
            builder.AppendLine("<td><b>Tornaram-se Inativos</b></td></tr>")
        Else
            builder.AppendLine("<tr><td><b>Período</b></td>")
            builder.AppendLine("<td><b>Constantes</b></td>")
            builder.AppendLine("<td><b>Novos</b></td>")
            builder.AppendLine("<td><b>Foram Recuperados</b></td></tr>")
        End If



        ' c is the line chart over all period months and c2 the bar chart for the focus month. x1,
        ' x2, y1 and y2 are the four series: constant, new, recovered and became inactive.
        Dim c As XYChart
        Dim x1, x2, y1, y2 As Double()
        Dim labels As String()
        Dim data As Double()
        Dim labels2 As String()
        Dim colors As Integer()
        Dim c2 As XYChart

        Chart.setLicenseCode("YOUR-CHARTDIRECTOR-LICENSE-CODE")

        ' ReDim takes an upper bound, so each array gets Numpoints slots. The loop fills
        ' slots 0 to Numpoints - 1.
        ReDim x1(Numpoints - 1), x2(Numpoints - 1), y1(Numpoints - 1), y2(Numpoints - 1)
        ReDim labels(Numpoints - 1)
        ' Bar values for the focus month, in the same order as labels2 and colors.
        ReDim data(4)
        yConquista_xSomando = 1
        ' Row loop over the period months. For each month it fills the x-axis label, the four
        ' series for the chosen measure and one table row in both files and the builder. The chart
        ' arrays are 0-based and the matrix rows are 1-based, hence the -1.
        Do While yConquista_xSomando <= Numpoints

            ' Label text comes from Conq_DatasPeriodoAlfa at the same index as Conq_DatasPeriodo.
            labels(yConquista_xSomando - 1) = Conq_DatasPeriodoAlfa(yConquista_xSomando)
            PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Conq_DatasPeriodoAlfa(yConquista_xSomando) & "</font></td>")
            PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Conq_DatasPeriodoAlfa(yConquista_xSomando) & "</font></td>")
            builder.AppendLine("<tr><td><p align=Left>" & Conq_DatasPeriodoAlfa(yConquista_xSomando) & "</p></td>")
            ' Only group counts have an inactive series. For other measures y2 stays all zero and
            ' its line lies on the axis.
            If yConquista_TipoGrafico = 1 Then y2(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 22)
            'indice
            If yConquista_TipoGrafico = 1 Then
                x1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 1)
            ElseIf yConquista_TipoGrafico = 2 Then
                x1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 2)
            ElseIf yConquista_TipoGrafico = 3 Then
                x1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 3)
            ElseIf yConquista_TipoGrafico = 4 Then
                x1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 4)
            ElseIf yConquista_TipoGrafico = 5 Then
                x1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 5)
            ElseIf yConquista_TipoGrafico = 6 Then
                x1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 6)
            ElseIf yConquista_TipoGrafico = 7 Then
                x1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 7)
            End If
            If yConquista_TipoGrafico = 1 Then
                x2(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 8)
            ElseIf yConquista_TipoGrafico = 2 Then
                x2(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 9)
            ElseIf yConquista_TipoGrafico = 3 Then
                x2(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 10)
            ElseIf yConquista_TipoGrafico = 4 Then
                x2(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 11)
            ElseIf yConquista_TipoGrafico = 5 Then
                x2(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 12)
            ElseIf yConquista_TipoGrafico = 6 Then
                x2(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 13)
            ElseIf yConquista_TipoGrafico = 7 Then
                x2(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 14)
            End If
            If yConquista_TipoGrafico = 1 Then
                y1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 15)
            ElseIf yConquista_TipoGrafico = 2 Then
                y1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 16)
            ElseIf yConquista_TipoGrafico = 3 Then
                y1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 17)
            ElseIf yConquista_TipoGrafico = 4 Then
                y1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 18)
            ElseIf yConquista_TipoGrafico = 5 Then
                y1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 19)
            ElseIf yConquista_TipoGrafico = 6 Then
                y1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 20)
            ElseIf yConquista_TipoGrafico = 7 Then
                y1(yConquista_xSomando - 1) = Conq_Grafico(yConquista_xSomando, 21)
            End If

            ' Table cells repeat the chart's columns for the month. Counts are plain numbers; 2
            ' and 3 are money with two decimals; 4 has no decimals; 5 to 7 use the pattern shown.
            If yConquista_TipoGrafico = 1 Then
                PrintLine(1, "<td><font size='1' face='verdana'>" & Conq_Grafico(yConquista_xSomando, 1) & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Conq_Grafico(yConquista_xSomando, 8) & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Conq_Grafico(yConquista_xSomando, 15) & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Conq_Grafico(yConquista_xSomando, 22) & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Conq_Grafico(yConquista_xSomando, 1) & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Conq_Grafico(yConquista_xSomando, 8) & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Conq_Grafico(yConquista_xSomando, 15) & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Conq_Grafico(yConquista_xSomando, 22) & "</font></td>")
                builder.AppendLine("<td>" & Conq_Grafico(yConquista_xSomando, 1) & "</td>")
                builder.AppendLine("<td>" & Conq_Grafico(yConquista_xSomando, 8) & "</td>")
                builder.AppendLine("<td>" & Conq_Grafico(yConquista_xSomando, 15) & "</td>")
                builder.AppendLine("<td>" & Conq_Grafico(yConquista_xSomando, 22) & "</td></tr>")
            ElseIf yConquista_TipoGrafico = 2 Then
                PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Conq_Grafico(yConquista_xSomando, 2), "###,###,###.00") & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Conq_Grafico(yConquista_xSomando, 9), "###,###,###.00") & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Conq_Grafico(yConquista_xSomando, 16), "###,###,###.00") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Conq_Grafico(yConquista_xSomando, 2), "###,###,###.00") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Conq_Grafico(yConquista_xSomando, 9), "###,###,###.00") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Conq_Grafico(yConquista_xSomando, 16), "###,###,###.00") & "</font></td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 2), "###,###,###.00") & "</td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 9), "###,###,###.00") & "</td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 16), "###,###,###.00") & "</td></tr>")
            ElseIf yConquista_TipoGrafico = 3 Then
                PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Conq_Grafico(yConquista_xSomando, 3), "###,###,###.00") & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Conq_Grafico(yConquista_xSomando, 10), "###,###,###.00") & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Conq_Grafico(yConquista_xSomando, 17), "###,###,###.00") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Conq_Grafico(yConquista_xSomando, 3), "###,###,###.00") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Conq_Grafico(yConquista_xSomando, 10), "###,###,###.00") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Conq_Grafico(yConquista_xSomando, 17), "###,###,###.00") & "</font></td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 3), "###,###,###.00") & "</td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 10), "###,###,###.00") & "</td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 17), "###,###,###.00") & "</td></tr>")
            ElseIf yConquista_TipoGrafico = 4 Then
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 4), "##,###,###,##0") & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 11), "##,###,###,##0") & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 18), "##,###,###,##0") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 4), "##,###,###,##0") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 11), "##,###,###,##0") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 18), "##,###,###,##0") & "</font></td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 4), "###,###,###,##0") & "</td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 11), "###,###,###,##0") & "</td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 18), "###,###,###,##0") & "</td></tr>")
            ElseIf yConquista_TipoGrafico = 5 Then
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 5), "##,###,###.##0") & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 12), "##,###,###.##0") & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 19), "##,###,###.##0") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 5), "##,###,###.##0") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 12), "##,###,###.##0") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 19), "##,###,###.##0") & "</font></td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 5), "###,###,###,##0") & "</td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 12), "###,###,###,##0") & "</td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 19), "###,###,###,##0") & "</td></tr>")
            ElseIf yConquista_TipoGrafico = 6 Then
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 6), "##,###,###.##0") & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 13), "##,###,###.##0") & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 20), "##,###,###.##0") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 6), "##,###,###.##0") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 13), "##,###,###.##0") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 20), "##,###,###.##0") & "</font></td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 6), "###,###,###,##0") & "</td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 13), "###,###,###,##0") & "</td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 20), "###,###,###,##0") & "</td></tr>")
            ElseIf yConquista_TipoGrafico = 7 Then
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 7), "##,###,###.##0") & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 14), "##,###,###.##0") & "</font></td>")
                PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 21), "##,###,###.##0") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 7), "##,###,###.##0") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 14), "##,###,###.##0") & "</font></td>")
                PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_Grafico(yConquista_xSomando, 21), "##,###,###.##0") & "</font></td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 7), "###,###,###,##0") & "</td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 14), "###,###,###,##0") & "</td>")
                builder.AppendLine("<td>" & Format(Conq_Grafico(yConquista_xSomando, 21), "###,###,###,##0") & "</td></tr>")
            End If

            ' Same focus-month text as before, built again to match this row's month.
            Dim mesano As String
            mesano = String.Format("{0}{1}{2}", ModuloGlobal.yMovimentos_FocoAno, IIf(ModuloGlobal.yMovimentos_FocoMes < 10, "0", ""),
                                   ModuloGlobal.yMovimentos_FocoMes)

            ' Bar values come from the row whose month is the focus month. If no period month
            ' matches, data stays zero and the bars are empty. The columns follow the matrix
            ' layout: t = 2 reads 2, 9 and 16. Inactive appears only for counts.
            If Conq_DatasPeriodo(yConquista_xSomando) = mesano Then
                data(0) = Conq_Grafico(yConquista_xSomando, yConquista_TipoGrafico)
                data(1) = Conq_Grafico(yConquista_xSomando, yConquista_TipoGrafico + 7)
                data(2) = Conq_Grafico(yConquista_xSomando, yConquista_TipoGrafico + 14)
                If yConquista_TipoGrafico = 1 Then
                    data(3) = Conq_Grafico(yConquista_xSomando, 22)
                End If
            End If

            ' Row index moves on. The loop ends after row Numpoints, so with zero period months no
            ' row is written.
            yConquista_xSomando += 1
        Loop

        ' Data loops done; charts are drawn next.
        frmMovimentosFiltro.Barra1.Value = 70
        Barra1.Value = 70

        ' Plot area starts 50 px from the left and 30 px from the top. It is 100 px narrower and
        ' shorter than the chart, leaving room for axes, title and legend.
        c = New XYChart(largura_grafico1, altura_grafico1)
        ' ChartDirector number format with '.' as the thousands separator and ',' as the decimal
        ' point, for axis labels and tooltips.
        c.setNumberFormat("."c, ","c)

        ' Rounded outer frame around the line chart.
        c.setRoundedFrame()

        ' White plot background, no border, and light grey horizontal and vertical grid lines.
        c.setPlotArea(50, 30, largura_grafico1 - 100, altura_grafico1 - 100, &HFFFFFF, -1, -1, &HCCCCCC, &HCCCCCC)

        ' The legend sits 40 px above the bottom edge. &HFF000000 is ChartDirector's transparent
        ' color, so the legend has no background box.
        c.addLegend(20, altura_grafico1 - 40, False, "arial.ttf", TAMANHO_FONTE_GRAFICO).setBackground(&HFF000000)
        ' yConquista_ListHelpCampo is split over three title lines: characters 1-120, 121-260
        ' and 261-400. Mid returns an empty string for a start past the end, so short text
        ' gives empty lines. Text past character 400 is not shown.
        c.addTitle(xDescricaoGrafico7a & Mid(yConquista_ListHelpCampo, 1, 120) & vbLf & Mid(yConquista_ListHelpCampo, 121, 140) & vbLf & Mid(yConquista_ListHelpCampo, 261, 140), "arial.ttf", TAMANHO_FONTE_GRAFICO)

        ' Every month gets a label, but setLabelStep(5) draws only every fifth one on the axis.
        ' Tooltips still use each point's own label.
        c.xAxis().setLabels(labels)
        c.xAxis().setLabelStep(5)

        ' Line layer with 2 px lines.
        Dim layer As LineLayer = c.addLineLayer2()
        layer.setLineWidth(2)


        ' Each addDataSet adds one line with its color and legend text. The order x1, x2, y1, y2
        ' matches the table columns and the bar order in chart 2.
        layer.addDataSet(x1, &HEEBB22, "Compram de forma constante")
        layer.addDataSet(x2, &H66AAEE, "Novos")
        layer.addDataSet(y1, &H8800, "Foram recuperados")
        layer.addDataSet(y2, &HCC0000, "Tornaram-se inativos")

        ' The chart goes to the viewer control and is also saved as PNG beside the HTML pages.
        Chart1.Chart = c
        c.makeChart(Environ("AppData") & "\Cyreren\Análises\html\TelaGrafico7a.png")
        ' Image map gives each point a hover title with the series name, month label and value.
        Chart1.ImageMap = c.getHTMLImageMap("clickable", "", "title='{dataSetName} {xLabel}: {value} '")

        '----------------------------------------------------------
        ' Grafico 2
        labels2 = {"Compram de forma constante", "Novos", "Foram Recuperados", "Tornaram-se Inativos"}
        ' The bar colors repeat the line colors of chart 1, so each category keeps one color in
        ' both charts.
        colors = {&HEEBB22, &H66AAEE, &H8800, &HCC0000}

        ' Chart 2 shows the four focus-month values as horizontal bars.
        c2 = New XYChart(largura_grafico2, altura_grafico2)

        ' Gradient from white to white, which gives a plain white background.
        c2.setBackground(c2.linearGradientColor(0, 0, 0, c2.getHeight(), &HFFFFFF, &HFFFFFF))

        ' Add a title to the chart using 9pt Arial font
        c2.setRoundedFrame(&HFFFFFF, 30, 0, 30, 0)
        ' The title uses mesBase and anoBase, while the bar values come from the focus month in
        ' ModuloGlobal. The two agree only if the caller passes the same month.
        Dim title As ChartDirector.TextBox = c2.addTitle("em " & Cyreren.Analises.Utils.RetornaMesDeNumero(mesBase) & "/" & anoBase.ToString, "arial.ttf", TAMANHO_FONTE_GRAFICO)

        ' Add a subtitles
        title = c2.addTitle("", "arial.ttf", 1)
        ' An empty 1-point title acts as a spacer. Its height places the white divider line and
        ' the top of the packed plot area.
        title.setMargin2(0, 0, 0, 0)
        c2.addLine(20, title.getHeight(), c2.getWidth() - 21, title.getHeight(), &HFFFFFF)

        ' Starting plot area with transparent grid. packPlotArea below resizes it to fill the
        ' chart, so these numbers only seed the layout.
        c2.setPlotArea(70, 80, 480, 240, -1, -1, &HFF000000, &HFFFFFF)

        ' Swap the axis so that the bars are drawn horizontally
        c2.swapXY()

        ' Add a bar layer using the given colors
        c2.addBarLayer3(data, colors).setBorderColor(&HFF000000, Chart.barLighting(0.75, 2.0))

        ' Set the labels on the x axis.
        c2.xAxis().setLabels(labels2)

        ' Set the y-axis aligned
        c2.syncYAxis()

        ' Axis colors and label fonts
        c2.yAxis().setColors(&HFF000000)
        ' Transparent axis lines on both value axes and transparent x ticks hide the axes but keep
        ' their labels.
        c2.yAxis2().setColors(&HFF000000)
        ' Together with the y-axis settings, this leaves only labels around the bars.
        c2.xAxis().setTickColor(&HFF000000)
        ' 8-point Arial for category and value labels.
        c2.xAxis().setLabelStyle("arial.ttf", 8)

        ' The primary and secondary value axes are synced above, so both show the same scale in
        ' the same font.
        c2.yAxis().setLabelStyle("arial.ttf", 8)
        c2.yAxis2().setLabelStyle("arial.ttf", 8)

        ' Set the plot area to fill up the entire chart except for the bottom x-axis.
        c2.packPlotArea(30, title.getHeight() + 25, c2.getWidth() - 50, c2.getHeight() - 25)

        ' Output the chart
        Chart2.Chart = c2
        ' Saved as TelaGrafico7b.png beside the first chart image. The image map below gives each
        ' bar a hover title with its label and value.
        c2.makeChart(Environ("AppData") & "\Cyreren\Análises\html\TelaGrafico7b.png")

        ' Include tool tip for the chart
        Chart2.ImageMap = c2.getHTMLImageMap("clickable", "",
                                               "title='{xLabel}: {value} ' ")

        'tabela
        PrintLine(1, "<tr><td><br></td></tr></table>")
        ' Lists section starts with the focus month and year as shown in the combo boxes and the
        ' inactivity threshold.
        PrintLine(1, "<tr><td><strong><font size='1' face='verdana'>Movimentos em " & comboFocoMes.Text + " de " & cmbFocoAno1.Text & "</strong></tr></td>")
        PrintLine(1, "<tr><td><strong><font size='1' face='verdana'>Inativos não compram há mais de " & yConquista_Inativos & " meses</strong></td></tr>")
        PrintLine(2, "<tr><td><br></td></tr></table>")
        PrintLine(2, "<tr><td><strong><font size='1' face='verdana'>Movimentos em " + comboFocoMes.Text + " de " + cmbFocoAno1.Text + "</strong></tr></td>")
        PrintLine(2, "<tr><td><strong><font size='1' face='verdana'>Inativos não compram há mais de " & yConquista_Inativos & " meses</strong></td></tr>")
        builder.AppendLine("<tr></tr>")
        builder.AppendLine("<tr><td>Movimentos em " + comboFocoMes.Text + " de " + cmbFocoAno1.Text + "</td></tr>")
        builder.AppendLine("<tr><td>Inativos não compram há mais de " & yConquista_Inativos & "</td></tr>")
        PrintLine(1, "<tr><td><br></td></tr>")
        PrintLine(2, "<tr><td><br></td></tr>")

        ' Each list (constant, new, recovered, became inactive) has a grey heading row. For
        ' measures other than 1, the heading adds the measure name over a value column.
        PrintLine(1, "<tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Constantes</font></td>")
        PrintLine(2, "<tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Constantes</font></td>")
        builder.AppendLine("<tr></tr>")
        builder.AppendLine("<tr style=""background-color: #bebebe;""><td>Constantes</td>")

        ' For counts the heading has an empty cell, since the list shows only group names.
        If yConquista_TipoGrafico = 1 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>" & "<br>" & "</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>" & "<br>" & "</font></td>")
            builder.AppendLine("</tr>")
        ElseIf yConquista_TipoGrafico = 2 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Valor</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Valor</font></td>")
            builder.AppendLine("<td></td><td>Valor</td></tr>")
        ElseIf yConquista_TipoGrafico = 3 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Rentabilidade</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Rentabilidade</font></td>")
            builder.AppendLine("<td></td><td>Rentabilidade</td></tr>")
        ElseIf yConquista_TipoGrafico = 4 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Quantidade</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Quantidade</font></td>")
            builder.AppendLine("<td></td><td>Quantidade</td></tr>")
        ElseIf yConquista_TipoGrafico = 5 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Litros</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Litros</font></td>")
            builder.AppendLine("<td></td><td>Litros</td></tr>")
        ElseIf yConquista_TipoGrafico = 6 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Quilos</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Quilos</font></td>")
            builder.AppendLine("<td></td><td>Quilos</td></tr>")
        ElseIf yConquista_TipoGrafico = 7 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Metros</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Metros</font></td>")
            builder.AppendLine("<td></td><td>Metros</td></tr>")
        End If

        ' Thin spacer row before the group lines.
        PrintLine(1, "<tr><td><font size='0' face='verdana'><br></font></td>")
        PrintLine(2, "<tr><td><font size='0' face='verdana'><br></font></td>")
        builder.AppendLine("<tr></tr>")

        ' TotLista sums the values of the groups in one list and is reset before each list.
        yConquista_TotLista = 0

        ' Constant list: groups with status 1 from the second pass. With TipoGrafico 1 only names
        ' are written. Otherwise each group's focus-month total for the measure follows, taken
        ' from the Conq_QuebraStatusFoco* arrays filled in the record loop, and is added to
        ' TotLista.
        For ModuloGlobal.i = 1 To ModuloGlobal.yConquista_SomandoQuebra

            ' Only status 1 is listed here, so a group appears in at most one list.
            If ModuloGlobal.Conq_QuebraStatusFoco(ModuloGlobal.i) = 1 Then
                If yConquista_TipoGrafico = 1 Then
                    PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td></tr>")
                    PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td></tr>")
                    builder.AppendLine("<tr><td>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td></tr>")
                Else
                    PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td>")
                    PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td>")
                    builder.AppendLine("<tr><td>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td>")
                    If yConquista_TipoGrafico = 2 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Conq_QuebraStatusFocoValor(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Conq_QuebraStatusFocoValor(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoValor(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoValor(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 3 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Conq_QuebraStatusFocoRentab(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Conq_QuebraStatusFocoRentab(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoRentab(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoRentab(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 4 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuant(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuant(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoQuant(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoQuant(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 5 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantLT(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantLT(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoQuantLT(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoQuantLT(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 6 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantKG(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantKG(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoQuantKG(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoQuantKG(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 7 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantMT(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantMT(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoQuantMT(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoQuantMT(ModuloGlobal.i)
                    End If
                End If
            End If
        Next

        ' Constant list done.
        frmMovimentosFiltro.Barra1.Value = 80
        Barra1.Value = 80


        ' Total row only for an amount measure with a positive sum. A list with no groups, or with
        ' a zero or negative sum, ends without a total.
        If yConquista_TipoGrafico <> 1 And yConquista_TotLista > 0 Then
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Total</strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Total</strong></td>")
            builder.AppendLine("<tr><td><b>Total</b></td>") 'footer
            ' Money pattern for value and rentabilidade, no decimals for quantity, decimal pattern
            ' for the three unit measures.
            If yConquista_TipoGrafico = 2 Or yConquista_TipoGrafico = 3 Then
                PrintLine(1, "<td><strong><font size='1' face='verdana'>R$ " & Format(yConquista_TotLista, "###,###,###.00") & "</strong></td></tr>")
                PrintLine(2, "<td><strong><font size='1' face='verdana'>R$ " & Format(yConquista_TotLista, "###,###,###.00") & "</strong></td></tr>")
                builder.AppendLine("<td></td><td><b>" & Format(yConquista_TotLista, "###,###,###.00") & "</b></td>")
            ElseIf yConquista_TipoGrafico = 4 Then
                PrintLine(1, "<td><strong><font size='1' face='verdana'>" & Format(yConquista_TotLista, "###,###,###,##0") & "</strong></td></tr>")
                PrintLine(2, "<td><strong><font size='1' face='verdana'>" & Format(yConquista_TotLista, "###,###,###,##0") & "</strong></td></tr>")
                builder.AppendLine("<td></td><td><b>" & Format(yConquista_TotLista, "###,###,###,##0") & "</b></td>")
            ElseIf yConquista_TipoGrafico = 5 Or yConquista_TipoGrafico = 6 Or yConquista_TipoGrafico = 7 Then
                PrintLine(1, "<td><strong><font size='1' face='verdana'>" & Format(yConquista_TotLista, "###,###,###.##0") & "</strong></td></tr>")
                PrintLine(2, "<td><strong><font size='1' face='verdana'>" & Format(yConquista_TotLista, "###,###,###.##0") & "</strong></td></tr>")
                builder.AppendLine("<td></td><td><b>" & Format(yConquista_TotLista, "###,###,###,##0") & "</b></td></tr>")
            End If

        End If
        ' Blank row between lists.
        PrintLine(1, "<tr><td><br></td></tr>")
        PrintLine(2, "<tr><td><br></td></tr>")

        ' New list has the same structure as the constant list, for status 2.
        PrintLine(1, "<tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Novos</font></td>")
        PrintLine(2, "<tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Novos</font></td>")
        builder.AppendLine("<tr></tr>")
        builder.AppendLine("<tr style=""background-color: #bebebe;""><td>Novos</td>")

        ' Heading cell choice matches the constant list: empty for counts, measure name otherwise.
        If yConquista_TipoGrafico = 1 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>" & "<br>" & "</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>" & "<br>" & "</font></td>")
            builder.AppendLine("</tr>")
        ElseIf yConquista_TipoGrafico = 2 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Valor</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Valor</font></td>")
            builder.AppendLine("<td></td><td>Valor<td></tr>")
        ElseIf yConquista_TipoGrafico = 3 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Rentabilidade</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Rentabilidade</font></td>")
            builder.AppendLine("<td></td><td>Rentabilidade<td></tr>")
        ElseIf yConquista_TipoGrafico = 4 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Quantidade</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Quantidade</font></td>")
            builder.AppendLine("<td></td><td>Quantidade<td></tr>")
        ElseIf yConquista_TipoGrafico = 5 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Litros</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Litros</font></td>")
            builder.AppendLine("<td></td><td>Litros<td></tr>")
        ElseIf yConquista_TipoGrafico = 6 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Quilos</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Quilos</font></td>")
            builder.AppendLine("<td></td><td>Quilos<td></tr>")
        ElseIf yConquista_TipoGrafico = 7 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Metros</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Metros</font></td>")
            builder.AppendLine("<td></td><td>Metros<td></tr>")
        End If

        ' Spacer row before the group lines, as in the first list.
        PrintLine(1, "<tr><td><font size='0' face='verdana'><br></font></td>")
        PrintLine(2, "<tr><td><font size='0' face='verdana'><br></font></td>")

        ' Reset so the new list's total does not include the constant list.
        yConquista_TotLista = 0

        ' Status 2 means the group's first activity falls in the focus month.
        For ModuloGlobal.i = 1 To ModuloGlobal.yConquista_SomandoQuebra

            ' Names only for counts; otherwise name plus the group's focus-month total, summed
            ' into TotLista.
            If ModuloGlobal.Conq_QuebraStatusFoco(ModuloGlobal.i) = 2 Then
                If yConquista_TipoGrafico = 1 Then
                    PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td></tr>")
                    PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td></tr>")
                    builder.AppendLine("<tr><td>" & Conq_QuebraDescr(ModuloGlobal.i) & "<td></tr>")
                Else
                    PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td>")
                    PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td>")
                    builder.AppendLine("<tr><td>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td>")
                    If yConquista_TipoGrafico = 2 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Conq_QuebraStatusFocoValor(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Conq_QuebraStatusFocoValor(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoValor(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoValor(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 3 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Conq_QuebraStatusFocoRentab(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Conq_QuebraStatusFocoRentab(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoRentab(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoRentab(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 4 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuant(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuant(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoQuant(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoQuant(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 5 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantLT(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantLT(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoQuantLT(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoQuantLT(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 6 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantKG(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantKG(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoQuantKG(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoQuantKG(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 7 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantMT(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantMT(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoQuantMT(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoQuantMT(ModuloGlobal.i)
                    End If
                End If
            End If
        Next

        ' New list done.
        frmMovimentosFiltro.Barra1.Value = 85
        Barra1.Value = 85

        ' Same total rule as the constant list: amount measure and positive sum.
        If yConquista_TipoGrafico <> 1 And yConquista_TotLista > 0 Then
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Total</strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Total</strong></td>")
            builder.AppendLine("<tr><td><b>Total</b></td>") 'footer
            If yConquista_TipoGrafico = 2 Or yConquista_TipoGrafico = 3 Then
                PrintLine(1, "<td><strong><font size='1' face='verdana'>R$ " & Format(yConquista_TotLista, "###,###,###.00") & "</strong></td></tr>")
                PrintLine(2, "<td><strong><font size='1' face='verdana'>R$ " & Format(yConquista_TotLista, "###,###,###.00") & "</strong></td></tr>")
                builder.AppendLine("<td></td><td><b>" & Format(yConquista_TotLista, "###,###,###.00") & "</b></td></tr>")
            ElseIf yConquista_TipoGrafico = 4 Then
                PrintLine(1, "<td><strong><font size='1' face='verdana'>" & Format(yConquista_TotLista, "###,###,###,##0") & "</strong></td></tr>")
                PrintLine(2, "<td><strong><font size='1' face='verdana'>" & Format(yConquista_TotLista, "###,###,###,##0") & "</strong></td></tr>")
                builder.AppendLine("<td></td><td><b>" & Format(yConquista_TotLista, "###,###,###,##0") & "</b></td></tr>")
            ElseIf yConquista_TipoGrafico = 5 Or yConquista_TipoGrafico = 6 Or yConquista_TipoGrafico = 7 Then
                PrintLine(1, "<td><strong><font size='1' face='verdana'>" & Format(yConquista_TotLista, "###,###,###.##0") & "</strong></td></tr>")
                PrintLine(2, "<td><strong><font size='1' face='verdana'>" & Format(yConquista_TotLista, "###,###,###.##0") & "</strong></td></tr>")
                builder.AppendLine("<td></td><td><b>" & Format(yConquista_TotLista, "###,###,###.##0") & "</b></td></tr>")
            End If

        End If

        ' Blank row between lists.
        PrintLine(1, "<tr><td><br></td></tr>")
        PrintLine(2, "<tr><td><br></td></tr>")

        ' Recovered list, status 3: active in the focus month after a gap longer than the
        ' threshold.
        PrintLine(1, "<tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Foram Recuperados</font></td>")
        PrintLine(2, "<tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Foram Recuperados</font></td>")
        builder.AppendLine("<tr></tr>")
        builder.AppendLine("<tr style=""background-color: #bebebe;""><td>Foram Recuperados</td>")

        ' Heading cell as in the other lists.
        If yConquista_TipoGrafico = 1 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>" & "<br>" & "</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>" & "<br>" & "</font></td>")
            builder.AppendLine("</tr>")
        ElseIf yConquista_TipoGrafico = 2 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Valor</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Valor</font></td>")
            builder.AppendLine("<td></td><td>Valor</td></tr>")
        ElseIf yConquista_TipoGrafico = 3 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Rentabilidade</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Rentabilidade</font></td>")
            builder.AppendLine("<td></td><td>Rentabilidade</td></tr>")
        ElseIf yConquista_TipoGrafico = 4 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Quantidade</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Quantidade</font></td>")
            builder.AppendLine("<td></td><td>Quantidade</td></tr>")
        ElseIf yConquista_TipoGrafico = 5 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Litros</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Litros</font></td>")
            builder.AppendLine("<td></td><td>Litros</td></tr>")
        ElseIf yConquista_TipoGrafico = 6 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Quilos</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Quilos</font></td>")
            builder.AppendLine("<td></td><td>Quilos</td></tr>")
        ElseIf yConquista_TipoGrafico = 7 Then
            PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Metros</font></td>")
            PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>Metros</font></td>")
            builder.AppendLine("<td></td><td>Metros</td></tr>")
        End If

        ' Spacer row before the group lines.
        PrintLine(1, "<tr><td><font size='0' face='verdana'><br></font></td>")
        PrintLine(2, "<tr><td><font size='0' face='verdana'><br></font></td>")

        ' Reset before summing the recovered groups.
        yConquista_TotLista = 0

        ' Same per-group output as the other lists, filtered on status 3.
        For ModuloGlobal.i = 1 To ModuloGlobal.yConquista_SomandoQuebra

            If ModuloGlobal.Conq_QuebraStatusFoco(ModuloGlobal.i) = 3 Then
                If yConquista_TipoGrafico = 1 Then
                    PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td></tr>")
                    PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td></tr>")
                    builder.AppendLine("<tr><td>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td></tr>")
                Else
                    PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td>")
                    PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td>")
                    builder.AppendLine("<tr><td>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td>")
                    If yConquista_TipoGrafico = 2 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Conq_QuebraStatusFocoValor(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Conq_QuebraStatusFocoValor(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoValor(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoValor(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 3 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>R$ " & Format(Conq_QuebraStatusFocoRentab(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>R$ " & Format(Conq_QuebraStatusFocoRentab(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoRentab(ModuloGlobal.i), "###,###,###.00") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoRentab(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 4 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuant(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuant(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoQuant(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoQuant(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 5 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantLT(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantLT(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoQuantLT(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoQuantLT(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 6 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantKG(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantKG(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoQuantKG(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoQuantKG(ModuloGlobal.i)
                    ElseIf yConquista_TipoGrafico = 7 Then
                        PrintLine(1, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantMT(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        PrintLine(2, "<td><font size='1' face='verdana'>" & Format(Conq_QuebraStatusFocoQuantMT(ModuloGlobal.i), "###,###,###.##0") & "</td></tr>")
                        builder.AppendLine("<td></td><td>" & Format(Conq_QuebraStatusFocoQuantMT(ModuloGlobal.i), "###,###,###,##0") & "</td></tr>")
                        yConquista_TotLista += Conq_QuebraStatusFocoQuantMT(ModuloGlobal.i)
                    End If
                End If
            End If
        Next

        ' Recovered list done.
        frmMovimentosFiltro.Barra1.Value = 90
        Barra1.Value = 90

        ' Same total rule: amount measure and positive sum.
        If yConquista_TipoGrafico <> 1 And yConquista_TotLista > 0 Then
            PrintLine(1, "<td><strong><font size='1' face='verdana'>Total</strong></td>")
            PrintLine(2, "<td><strong><font size='1' face='verdana'>Total</strong></td>")
            builder.AppendLine("<tr><td><b>Total</b></td>") 'footer
            If yConquista_TipoGrafico = 2 Or yConquista_TipoGrafico = 3 Then
                PrintLine(1, "<td><strong><font size='1' face='verdana'>R$ " & Format(yConquista_TotLista, "###,###,###.00") & "</strong></td></tr>")
                PrintLine(2, "<td><strong><font size='1' face='verdana'>R$ " & Format(yConquista_TotLista, "###,###,###.00") & "</strong></td></tr>")
                builder.AppendLine("<td></td><td><b>" & Format(yConquista_TotLista, "###,###,###.00") & "</b></td></tr>")
            ElseIf yConquista_TipoGrafico = 4 Then
                PrintLine(1, "<td><strong><font size='1' face='verdana'>" & Format(yConquista_TotLista, "###,###,###,##0") & "</strong></td></tr>")
                PrintLine(2, "<td><strong><font size='1' face='verdana'>" & Format(yConquista_TotLista, "###,###,###,##0") & "</strong></td></tr>")
                builder.AppendLine("<td></td><td><b>" & Format(yConquista_TotLista, "###,###,###,##0") & "</b></td></tr>")
            ElseIf yConquista_TipoGrafico = 5 Or yConquista_TipoGrafico = 6 Or yConquista_TipoGrafico = 7 Then
                PrintLine(1, "<td><strong><font size='1' face='verdana'>" & Format(yConquista_TotLista, "###,###,###.##0") & "</strong></td></tr>")
                PrintLine(2, "<td><strong><font size='1' face='verdana'>" & Format(yConquista_TotLista, "###,###,###.##0") & "</strong></td></tr>")
                builder.AppendLine("<td></td><td><b>" & Format(yConquista_TotLista, "###,###,###,##0") & "</b></td></tr>")
            End If

        End If

        ' Blank row before the last list.
        PrintLine(1, "<tr><td><br></td></tr>")
        PrintLine(2, "<tr><td><br></td></tr>")

        ' The inactive list has no value column for any measure. The second pass only counts these
        ' groups and sums no amounts for them.
        PrintLine(1, "<tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Tornaram-se Inativos</font></td>")
        PrintLine(1, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>" & "<br>" & "</font></td>")

        ' Spacer row before the group names.
        PrintLine(1, "<tr><td><font size='0' face='verdana'><br></font></td>")

        ' Same heading and spacer for file 2.
        PrintLine(2, "<tr><td bgcolor='#A8A8A8'><font size='2' face='verdana'><strong>Tornaram-se Inativos </font></td>")
        PrintLine(2, "<td bgcolor='#A8A8A8'><font size='1' face='verdana'><strong>" & "<br>" & "</font></td>")

        ' Spacer row in file 2.
        PrintLine(2, "<tr><td><font size='0' face='verdana'><br></font></td>")
        ' Export heading for the inactive section.
        builder.AppendLine("<tr></tr>")
        builder.AppendLine("<tr style=""background-color: #bebebe;""><td>Tornaram-se Inativos<td></td></tr>")
        ' Status 4: idle in the focus month, exactly yConquista_Inativos + 1 months after the last
        ' activity.
        For ModuloGlobal.i = 1 To ModuloGlobal.yConquista_SomandoQuebra

            ' Only the group name is written, in all three outputs.
            If ModuloGlobal.Conq_QuebraStatusFoco(ModuloGlobal.i) = 4 Then
                PrintLine(1, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td></tr>")
                PrintLine(2, "<tr><td><font size='1' face='verdana'>" & Conq_QuebraDescr(ModuloGlobal.i) & "</td></tr>")
                builder.AppendLine("<tr><td>" & Conq_QuebraDescr(ModuloGlobal.i) & "<td></tr>")
            End If

        Next

        ' Closing spacer rows for both pages.
        PrintLine(1, "<tr><td><br></td></tr>")

        PrintLine(2, "<tr><td><br></td></tr>")

        ' Closing tags end file 1. It is closed before Navigate so the browser control reads the
        ' whole page.
        PrintLine(1, "<td width='20'>&nbsp;</td></tr></table></body></html>")
        FileClose(1)

        ' netControl1 loads the page from its file path, so what it shows is the file just
        ' written.
        netControl1.Navigate(New Uri(Environ("AppData") & "\Cyreren\Análises\html\TelaValores.htm"))

        ' Only file 2 gets the footer with the generator text and the user name.
        PrintLine(2, "<tr><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td><td>&nbsp;</td></tr></table></td></tr><tr> <td><div align='right'><font color='#666666' size='1' face='verdana'>Relat&oacute;rio gerado pelo Cyreren Análises - </font><font size='1' face='verdana'><a href='http://www.relatorios-vendas.example' target='_blank'>www.relatorios-vendas.example</a></font></div></td>")
        PrintLine(2, "<tr><td><div align='right'><font color='#666666' size='1' face='verdana'>" & xNomeUsuario & "</td></tr>")

        ' Closing tags, then file 2 is closed. Both file numbers are then free for the next call.
        PrintLine(2, "<td width='20'>&nbsp;</td></tr></table></body></html>")
        FileClose(2)

        ' The export footer names the user only when xNomeUsuario is not empty.
        builder.AppendLine("<tr></tr>")
        If xNomeUsuario <> "" Then
            builder.AppendLine("<tr><td><b><font  size='1'>Relatório gerado pelo Cyreren Análises para - " & xNomeUsuario + "</font></b></td>")
        Else
            builder.AppendLine("<tr><td><b><font  size='1'>Relatório gerado pelo Cyreren Análises</font></b></td>")
        End If
        ' Closes the export table.
        builder.AppendLine("</table></body></html>")

        'faz a exportacao
        If Dir(Environ("AppData") & "\Cyreren\Análises\html\tempxls7.dat") > "" Then
            ' Removes any earlier export file before writing a new one. Dir returns an empty
            ' string when the file does not exist, so Kill runs only for an existing file.
            Kill(Environ("AppData") & "\Cyreren\Análises\html\tempxls7.dat")
        End If

        ' ISO-8859-1 writes accented headings such as "Período" as single bytes. The writer is
        ' flushed, closed and disposed right after the single write.
        file = New System.IO.StreamWriter(Environ("AppData") & "\Cyreren\Análises\html\tempxls7.dat", False, System.Text.Encoding.GetEncoding("ISO-8859-1"))
        file.Write(builder.ToString())
        file.Flush()
        file.Close()
        file.Dispose()

        ' Generation finished; clears the flag set at the start.
        yConquista_Gerando = 0

        ' xGrfLst7 chooses the view: 1 shows both charts and the measure combo, 2 shows the HTML
        ' page. Any other value leaves the current visibility as it is.
        If xGrfLst7 = 1 Then
            netControl1.Visible = False
            Chart1.Visible = True
            Chart2.Visible = True
            cmbTipo.Visible = True
        ElseIf xGrfLst7 = 2 Then
            netControl1.Visible = True
            Chart1.Visible = False
            Chart2.Visible = False
        End If

        ' Finishes both progress bars and hides this form's bar.
        frmMovimentosFiltro.Barra1.Value = 100
        Barra1.Value = 100
        Barra1.Visible = False

    End Sub

End Class

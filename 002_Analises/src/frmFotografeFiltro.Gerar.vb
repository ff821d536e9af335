' Builds a two-period comparison, called a "fotografia", when the generate button is clicked. It
' sets captions from the period A and B dates and runs the query from
' frmFotografeResultado.LiteFotografe1. Rows are folded into parallel shared Fto_* arrays with one
' 1-based slot per elementoQuebra group, and each row's periodo column picks the Atu or Ant slot.
' A second pass then fills the difference (Var) and percentage (Per) slots. The result form's
' measure combo is then filled and the chart drawn, or a "no data" item is listed, and the result
' form is opened in both cases.
Option Compare Text

Imports Cyreren.Analises.Model
Imports Cyreren.Core.Model

Partial Class frmFotografeFiltro
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    ''' <summary>
    ''' Runs on the custom ClickBotao event. All state it fills is shared, so a second click reuses
    ''' and overwrites the arrays and totals of the previous run.
    ''' </summary>
    Private Sub botaoGerar_Click(sender As Object, e As EventArgs) Handles botaoGerar.ClickBotao

        frmIndex.menuVoltar.Visible = True
        FormularioAtual = "frmGrafico6G"

        Barra1.Visible = True
        Barra1.Value = 12

        frmFotografeResultado.imgGrafico.Enabled = False
        frmFotografeResultado.imgLista.Enabled = True

        TelaFotografeResultadoVisivel = True
        xGrfLst6 = "1"

        ' MONTA OS DADOS DO GRÁFICO EM CADA TIPO
        xDescricaoGrafico66b = "Período A  - " & yDetecta_AtuDiaInicial & "/" & yDetecta_AtuInicial2 & "/" & CStr(yDetecta_AtuAnoInicial) & "  a  " & yDetecta_AtuDiaFinal & "/" & yDetecta_AtuFinal2 & "/" & CStr(yDetecta_AtuAnoFinal)
        xDescricaoGrafico66c = "Período B - " & yDetecta_AntDiaInicial & "/" & yDetecta_AntInicial2 & "/" & CStr(yDetecta_AntAnoInicial) & "  a  " & yDetecta_AntDiaFinal & "/" & yDetecta_AntFinal2 & "/" & CStr(yDetecta_AntAnoFinal)

        ' The null check runs before the .Value read below, which needs a type. First throws
        ' InvalidOperationException when no entry in Tipos has that TipoColuna.
        If FotografeTipo Is Nothing Then
            FotografeTipo = FotografeUltimoFiltro
        End If

        Dim tipoString = Tipos.First(Function(t) t.TipoColuna = FotografeTipo.Value).DescricaoPlural
        If Filtros.Count > 0 Then
            ' When filters exist, their text is folded into the caption, giving "Fotografia de
            ' <plural> em <filters> ". Otherwise only the plural description is used.
            Dim str = Cyreren.Analises.Model.Help.TextoDeFiltros(Filtros, Tipos)
            xDescricaoGrafico66a = $"Fotografia de {tipoString} em {str} "
        Else
            xDescricaoGrafico66a = $"Fotografia de {tipoString} "
        End If

        MontaData()
        ' A counter of 0 means no group exists yet, and it also forces the first row read to open
        ' slot 1. The six totals start at zero so that sums from an earlier run do not leak into
        ' the measure choice below.
        yDetecta_Contador = 0
        yDetecta_Quebra = ""
        yDetecta_FazGrafValor = 0
        yDetecta_FazGrafRentab = 0
        yDetecta_FazGrafQuant = 0
        yDetecta_FazGrafQuantLT = 0
        yDetecta_FazGrafQuantKG = 0
        yDetecta_FazGrafQuantMT = 0

        ' The query gets both date ranges straight from the four date pickers, so captions and
        ' data come from different sources.
        strSql = frmFotografeResultado.LiteFotografe1(FotografeTipo, Filtros, dtPeriodoAInicial.Value, dtPeriodoAFinal.Value, dtPeriodoBInicial.Value, dtPeriodoBFinal.Value)

        Dim elemento As String
        Dim elementoQuebra As String
        Dim valor As String
        Dim rentab As String
        Dim quant As String
        Dim litros As String
        Dim quilos As String
        Dim metros As String
        Dim periodo As String

        ' The Finally closes the reader even when a CDbl conversion below throws partway through
        ' the rows.
        Dim reader As IDataReader = Banco.RetornarLeitor(strSql)
        Try
        While reader.Read

            If (FotografeTipo Is Nothing AndAlso FotografeUltimoFiltro = eTipoColuna.Cliente) OrElse FotografeTipo = eTipoColuna.Cliente Then

                elemento = reader("elemento").ToString()
                elementoQuebra = reader("elementoQuebra").ToString()
                valor = reader("valor").ToString()
                rentab = reader("rentab").ToString()
                quant = reader("quant").ToString()
                litros = reader("litros").ToString()
                quilos = reader("quilos").ToString()
                metros = reader("metros").ToString()
                periodo = reader("periodo").ToString()

            Else

                elemento = reader("elemento").ToString()
                elementoQuebra = reader("elementoQuebra").ToString()
                valor = reader("valor").ToString()
                rentab = reader("rentab").ToString()
                quant = reader("quant").ToString()
                litros = reader("litros").ToString()
                quilos = reader("quilos").ToString()
                metros = reader("metros").ToString()
                periodo = reader("periodo").ToString()

            End If

            ' CDbl converts using the current culture, so a dot decimal point is changed to a
            ' comma first. For example, "12.5" becomes "12,5", which a comma-decimal culture reads
            ' as twelve and a half.
            valor = Replace(valor, ".", ",")
            rentab = Replace(rentab, ".", ",")
            quant = Replace(quant, ".", ",")
            litros = Replace(litros, ".", ",")
            quilos = Replace(quilos, ".", ",")
            metros = Replace(metros, ".", ",")

            ' A new slot opens only when the group key changes. Rows must therefore arrive ordered
            ' by elementoQuebra, so that both period rows of one entry are adjacent; a key seen
            ' again later gets a second slot. Under Option Compare Text this comparison ignores
            ' letter case.
            If elementoQuebra <> yDetecta_Quebra Or yDetecta_Contador = 0 Then

                yDetecta_Quebra = elementoQuebra

                yDetecta_Contador = yDetecta_Contador + 1

                ' ReDim Preserve with upper bound yDetecta_Contador keeps earlier slots and adds
                ' one. Index 0 is never used, so the entries live at 1..yDetecta_Contador in all
                ' 25 arrays.
                ReDim Preserve Fto_Valor_Atu(yDetecta_Contador)
                ReDim Preserve Fto_Valor_Ant(yDetecta_Contador)
                ReDim Preserve Fto_Valor_Per(yDetecta_Contador)
                ReDim Preserve Fto_Valor_Var(yDetecta_Contador)

                ReDim Preserve Fto_Rentab_Atu(yDetecta_Contador)
                ReDim Preserve Fto_Rentab_Ant(yDetecta_Contador)
                ReDim Preserve Fto_Rentab_Per(yDetecta_Contador)
                ReDim Preserve Fto_Rentab_Var(yDetecta_Contador)

                ReDim Preserve Fto_Quant_Atu(yDetecta_Contador)
                ReDim Preserve Fto_Quant_Ant(yDetecta_Contador)
                ReDim Preserve Fto_Quant_Per(yDetecta_Contador)
                ReDim Preserve Fto_Quant_Var(yDetecta_Contador)

                ReDim Preserve Fto_QuantLT_Atu(yDetecta_Contador)
                ReDim Preserve Fto_QuantLT_Ant(yDetecta_Contador)
                ReDim Preserve Fto_QuantLT_Per(yDetecta_Contador)
                ReDim Preserve Fto_QuantLT_Var(yDetecta_Contador)

                ReDim Preserve Fto_QuantKG_Atu(yDetecta_Contador)
                ReDim Preserve Fto_QuantKG_Ant(yDetecta_Contador)
                ReDim Preserve Fto_QuantKG_Per(yDetecta_Contador)
                ReDim Preserve Fto_QuantKG_Var(yDetecta_Contador)

                ReDim Preserve Fto_QuantMT_Atu(yDetecta_Contador)
                ReDim Preserve Fto_QuantMT_Ant(yDetecta_Contador)
                ReDim Preserve Fto_QuantMT_Per(yDetecta_Contador)
                ReDim Preserve Fto_QuantMT_Var(yDetecta_Contador)

                ReDim Preserve Fto_Descricao(yDetecta_Contador)

                ' The description comes from the first row of the group; later rows of the same
                ' group do not change it.
                Fto_Descricao(yDetecta_Contador) = elemento

                ' All four are cleared here, as the arrays may keep an earlier run's values. Per and
                ' Var are filled only after all rows are read. The percentage needs both periods of
                ' the entry to be known.
                Fto_Valor_Per(yDetecta_Contador) = 0
                Fto_Valor_Var(yDetecta_Contador) = 0
                Fto_Valor_Atu(yDetecta_Contador) = 0
                Fto_Valor_Ant(yDetecta_Contador) = 0

                Fto_Rentab_Per(yDetecta_Contador) = 0
                Fto_Rentab_Var(yDetecta_Contador) = 0
                Fto_Rentab_Atu(yDetecta_Contador) = 0
                Fto_Rentab_Ant(yDetecta_Contador) = 0

                Fto_Quant_Per(yDetecta_Contador) = 0
                Fto_Quant_Var(yDetecta_Contador) = 0
                Fto_Quant_Atu(yDetecta_Contador) = 0
                Fto_Quant_Ant(yDetecta_Contador) = 0

                Fto_QuantLT_Per(yDetecta_Contador) = 0
                Fto_QuantLT_Var(yDetecta_Contador) = 0
                Fto_QuantLT_Atu(yDetecta_Contador) = 0
                Fto_QuantLT_Ant(yDetecta_Contador) = 0

                Fto_QuantKG_Per(yDetecta_Contador) = 0
                Fto_QuantKG_Var(yDetecta_Contador) = 0
                Fto_QuantKG_Atu(yDetecta_Contador) = 0
                Fto_QuantKG_Ant(yDetecta_Contador) = 0

                Fto_QuantMT_Per(yDetecta_Contador) = 0
                Fto_QuantMT_Var(yDetecta_Contador) = 0
                Fto_QuantMT_Atu(yDetecta_Contador) = 0
                Fto_QuantMT_Ant(yDetecta_Contador) = 0

            End If

            ' Period 1 writes the Atu slots and every other periodo value writes the Ant slots. If
            ' a group has two rows for the same side, the later row overwrites the earlier one
            ' instead of adding to it.
            If CDbl(periodo) = 1 Then

                Fto_Valor_Atu(yDetecta_Contador) = CDbl(valor)

                Fto_Rentab_Atu(yDetecta_Contador) = CDbl(rentab)

                Fto_Quant_Atu(yDetecta_Contador) = CDbl(quant)

                Fto_QuantLT_Atu(yDetecta_Contador) = CDbl(litros)

                Fto_QuantKG_Atu(yDetecta_Contador) = CDbl(quilos)

                Fto_QuantMT_Atu(yDetecta_Contador) = CDbl(metros)

            Else

                Fto_Valor_Ant(yDetecta_Contador) = CDbl(valor)

                Fto_Rentab_Ant(yDetecta_Contador) = CDbl(rentab)

                Fto_Quant_Ant(yDetecta_Contador) = CDbl(quant)

                Fto_QuantLT_Ant(yDetecta_Contador) = CDbl(litros)

                Fto_QuantKG_Ant(yDetecta_Contador) = CDbl(quilos)

                Fto_QuantMT_Ant(yDetecta_Contador) = CDbl(metros)

            End If

            ' These totals add every row of both periods and serve only to decide which measures
            ' the combo offers. A measure whose total is zero is hidden, and that includes
            ' positive and negative values cancelling out.
            yDetecta_FazGrafValor = yDetecta_FazGrafValor + CDbl(valor)
            yDetecta_FazGrafRentab = yDetecta_FazGrafRentab + CDbl(rentab)
            yDetecta_FazGrafQuant = yDetecta_FazGrafQuant + CDbl(quant)
            yDetecta_FazGrafQuantLT = yDetecta_FazGrafQuantLT + CDbl(litros)
            yDetecta_FazGrafQuantKG = yDetecta_FazGrafQuantKG + CDbl(quilos)
            yDetecta_FazGrafQuantMT = yDetecta_FazGrafQuantMT + CDbl(metros)

        End While
        Finally
            reader.Close()
        End Try
        ' i is not declared here, so this loop uses a shared counter.
        i = 1

        While i <= yDetecta_Contador

            ' Var is simply current minus previous: Atu 150 and Ant 120 give 30.
            Fto_Valor_Var(i) = Fto_Valor_Atu(i) - Fto_Valor_Ant(i)
            Fto_Rentab_Var(i) = Fto_Rentab_Atu(i) - Fto_Rentab_Ant(i)
            Fto_Quant_Var(i) = Fto_Quant_Atu(i) - Fto_Quant_Ant(i)
            Fto_QuantLT_Var(i) = Fto_QuantLT_Atu(i) - Fto_QuantLT_Ant(i)
            Fto_QuantKG_Var(i) = Fto_QuantKG_Atu(i) - Fto_QuantKG_Ant(i)
            Fto_QuantMT_Var(i) = Fto_QuantMT_Atu(i) - Fto_QuantMT_Ant(i)

            ' The formula reduces to (Atu/Ant − 1) × 100. For Atu 150 and Ant 120, 150*100/120 =
            ' 125 and −(100 − 125) = 25. A drop to Atu 90 gives −25. The guard avoids dividing by
            ' zero or by a negative base. When Ant is zero or below, Per is fixed at 100 whatever
            ' Atu is, so Atu 0 with Ant 0 also shows 100.
            If Fto_Valor_Ant(i) > 0 Then
                Fto_Valor_Per(i) = (-1) * (100 - (Fto_Valor_Atu(i) * 100) / Fto_Valor_Ant(i))
            Else
                Fto_Valor_Per(i) = 100
            End If

            ' The same percentage rule and the same fixed 100 for a non-positive previous value
            ' apply to each remaining measure.
            If Fto_Rentab_Ant(i) > 0 Then
                Fto_Rentab_Per(i) = (-1) * (100 - (Fto_Rentab_Atu(i) * 100) / Fto_Rentab_Ant(i))
            Else
                Fto_Rentab_Per(i) = 100
            End If

            If Fto_Quant_Ant(i) > 0 Then
                Fto_Quant_Per(i) = (-1) * (100 - (Fto_Quant_Atu(i) * 100) / Fto_Quant_Ant(i))
            Else
                Fto_Quant_Per(i) = 100
            End If

            If Fto_QuantLT_Ant(i) > 0 Then
                Fto_QuantLT_Per(i) = (-1) * (100 - (Fto_QuantLT_Atu(i) * 100) / Fto_QuantLT_Ant(i))
            Else
                Fto_QuantLT_Per(i) = 100
            End If

            If Fto_QuantKG_Ant(i) > 0 Then
                Fto_QuantKG_Per(i) = (-1) * (100 - (Fto_QuantKG_Atu(i) * 100) / Fto_QuantKG_Ant(i))
            Else
                Fto_QuantKG_Per(i) = 100
            End If

            If Fto_QuantMT_Ant(i) > 0 Then
                Fto_QuantMT_Per(i) = (-1) * (100 - (Fto_QuantMT_Atu(i) * 100) / Fto_QuantMT_Ant(i))
            Else
                Fto_QuantMT_Per(i) = 100
            End If

            i = i + 1

        End While

        ' No row was read, so no slot exists. The list shows a message instead, and the generate
        ' button is switched off. The result form is still opened at the end.
        If yDetecta_Contador = 0 Then
            LimpaLista()
            ListaValores.Add(New ItemLista With {.Check = False, .Valor = "Não existem informações a serem analisadas no período"})
            Barra1.Visible = False

            TelaFotografeResultadoVisivel = False
            botaoGerar.Ativo = False
        Else

            ' The combo is rebuilt from scratch, so its order is fixed: Valores, Rentabilidade,
            ' Quantidades, Litros, Quilos, Metros, with empty measures skipped.
            With frmFotografeResultado.cmbTipo

                .Items.Clear()

                ' Value and profitability also need their permission flags. The quantity measures
                ' depend only on a non-zero total.
                If yDetecta_FazGrafValor <> 0 And PermiteVisualizarValor Then
                    .Items.Add("Valores")
                End If

                If yDetecta_FazGrafRentab <> 0 And PermiteVisualizarRentabilidade Then
                    .Items.Add("Rentabilidade")
                End If

                If yDetecta_FazGrafQuant <> 0 Then
                    .Items.Add("Quantidades")
                End If

                If yDetecta_FazGrafQuantLT <> 0 Then
                    .Items.Add("Litros")
                End If

                If yDetecta_FazGrafQuantKG <> 0 Then
                    .Items.Add("Quilos")
                End If

                If yDetecta_FazGrafQuantMT <> 0 Then
                    .Items.Add("Metros")
                End If

                ' Index 0 is set only when a measure was added above, since setting index 0 on an
                ' empty list raises ArgumentOutOfRangeException.
                If .Items.Count > 0 Then
                    .SelectedIndex = 0
                End If

                ' The chart is drawn after the combo selection is set, and it uses this form's
                ' current Width and Height.
                frmFotografeResultado.GeraGrafico(Width, Height)

            End With

        End If

        ' The filter buttons of both lists are re-enabled whatever the outcome, including the
        ' empty case.
        btnUnidade.Enabled = True
        btnCoringa.Enabled = True
        btnEstado.Enabled = True
        btnCidade.Enabled = True
        btnRegiao.Enabled = True
        btnGerente.Enabled = True
        btnRepresentante.Enabled = True
        btnCanal.Enabled = True
        btnSegmento.Enabled = True
        btnMarca.Enabled = True
        btnLinha.Enabled = True
        btnGrupo.Enabled = True
        btnSubgrupo.Enabled = True
        btnProduto.Enabled = True
        btnCliente.Enabled = True
        btnCoringa.Enabled = True
        btnTodos.Visible = True

        btnUnidade2.Enabled = True
        btnCoringa2.Enabled = True
        btnEstado2.Enabled = True
        btnCidade2.Enabled = True
        btnRegiao2.Enabled = True
        btnGerente2.Enabled = True
        btnRepresentante2.Enabled = True
        btnCanal2.Enabled = True
        btnSegmento2.Enabled = True
        btnMarca2.Enabled = True
        btnLinha2.Enabled = True
        btnGrupo2.Enabled = True
        btnSubgrupo2.Enabled = True
        btnProduto2.Enabled = True
        btnCliente2.Enabled = True
        btnCoringa2.Enabled = True

        ' The result form opens whether or not any data was found.
        frmIndex.AbreFormulario(frmFotografeResultado)

    End Sub

End Class

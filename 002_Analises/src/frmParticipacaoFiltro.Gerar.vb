' Runs the participation report from this filter screen. The generate button queries the chosen
' period twice: once with the base filters, and once with the base filters plus the extra filters.
' Each result fills its own group of shared arrays (Prt1_* and Prt2_*), and every row of both
' results adds into the yParticipa_FazGraf* totals. The grid's cell clicks and the subgroup
' buttons build the two filter lists, base list first, and those clicks switch the generate button
' on or off. Once the data is loaded, the result form gets its chart-type choices, is opened, and
' is asked to draw the chart sized from this window.
Option Compare Text
Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Core
Imports Cyreren.Core.Model
Partial Friend Class frmParticipacaoFiltro
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    ''' <summary>
    ''' Base filters, used alone by the first query and placed first in the combined second query;
    ''' List1 clicks add and remove entries.
    ''' </summary>
    Public Property Filtros As List(Of Filtro)
    ''' <summary>
    ''' Extra filters, appended after Filtros for the second query only. Both lists must hold a list
    ''' when Gerar runs, because AddRange rejects Nothing.
    ''' </summary>
    Public Property Filtros2 As List(Of Filtro)

#Region " BOTÕES "

    ''' <summary>
    ''' Fills the Prt1_* arrays from the base-filter query and the Prt2_* arrays from the combined
    ''' query, then hands off to frmParticipacaoResultado. The progress bar steps through 5, 12, 20
    ''' and 30 as each stage finishes, and is hidden before the result form opens.
    ''' </summary>
    Private Sub botaoGerar_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles botaoGerar.ClickBotao
        frmIndex.menuVoltar.Visible = True

        FormularioAtual = "frmGrafico3G"
        Barra1.Visible = True
        Barra1.Value = 5

        ' The result form opens in chart mode, so its chart button is disabled and its list button
        ' is enabled.
        frmParticipacaoResultado.imgGrafico.Enabled = False
        frmParticipacaoResultado.imgLista.Enabled = True
        Barra1.Value = 12

        TelaResultadoParticipacaoVisivel = True
        xGrfLst3 = 1

        ' The caption shows day/month/year for both ends of the period, joined by "  a  ".
        xDescricaoGrafico33b = "Período de " & yParticipa_DiaInicial1 & "/" & yParticipa_MesInicial2 & "/" & yParticipa_AnoInicial1 & "  a  " & yParticipa_DiaFinal1 & "/" & yParticipa_MesFinal2 & "/" & yParticipa_AnoFinal1

        ' PeriodoAnteriorTipo becomes 1 when start and end share month and year, and 2 otherwise.
        ' The two tests are exact opposites, so only one of the assignments takes effect.
        If yParticipa_MesInicial1 = yParticipa_MesFinal1 And yParticipa_AnoInicial1 = yParticipa_AnoFinal1 Then
            yParticipa_PeriodoAnteriorTipo = 1
        End If

        If yParticipa_MesInicial1 <> yParticipa_MesFinal1 Or Not yParticipa_AnoInicial1 = yParticipa_AnoFinal1 Then
            yParticipa_PeriodoAnteriorTipo = 2
        End If

        LimpaLista()

        ' Totals restart at zero here. Both query loops below add into them, so they end up
        ' covering the base rows and the combined rows together.
        yParticipa_FazGrafValor = 0
        yParticipa_FazGrafRentab = 0
        yParticipa_FazGrafQuant = 0
        yParticipa_FazGrafQuantLT = 0
        yParticipa_FazGrafQuantKG = 0
        yParticipa_FazGrafQuantMT = 0


        ' The counter both counts rows and serves as the top array index. yDiaBarra is only set in
        ' the single-month case, so it carries its last value from row to row.
        yParticipa_Contador = 0
        Dim yMesTraco As String = ""
        Dim yDiaBarra As String = ""

        'Filtra Data  e Grafico  -----------------------
        Dim sql = Participacao.RetornaQueryPesquisa(dtPeriodoInicial.Value, dtPeriodoFinal.Value, Filtros)
        ' The first query covers the period under the base filters only. The reader is closed in
        ' Finally even when a row fails to convert.
        Dim dr = Banco.RetornarLeitor(sql)
        Try
        While dr.Read

            Dim yAno, yData, yDia, yValor, yRentab, yQuant, yLitros, yQuilos, yMetros As String
            ' When the start and end pickers fall in the same month and year, rows come per day
            ' and the dia column is read. Otherwise rows come per month and yDia stays empty.
            If dtPeriodoInicial.Value.Year = dtPeriodoFinal.Value.Year And dtPeriodoInicial.Value.Month = dtPeriodoFinal.Value.Month Then
                yAno = dr("ano").ToString()
                yData = dr("mes").ToString()
                yDia = dr("dia").ToString()
                yValor = dr("valor").ToString()
                yRentab = dr("rentab").ToString()
                yQuant = dr("quantidade").ToString()
                yLitros = dr("litros").ToString()
                yQuilos = dr("quilos").ToString()
                yMetros = dr("metros").ToString()
            Else
                yAno = dr("ano").ToString()
                yData = dr("mes").ToString()
                yDia = ""
                yValor = dr("valor").ToString()
                yRentab = dr("rentab").ToString()
                yQuant = dr("quantidade").ToString()
                yLitros = dr("litros").ToString()
                yQuilos = dr("quilos").ToString()
                yMetros = dr("metros").ToString()
            End If

            ' Dots become commas because CType to Double parses by the current culture, so values
            ' read correctly where the decimal separator is a comma. For example, "12.5" becomes
            ' "12,5" and then 12.5.
            yValor = Replace(yValor, ".", ",")
            yRentab = Replace(yRentab, ".", ",")
            yQuant = Replace(yQuant, ".", ",")
            yLitros = Replace(yLitros, ".", ",")
            yQuilos = Replace(yQuilos, ".", ",")
            yMetros = Replace(yMetros, ".", ",")

            ' Each row grows all eight arrays by one with ReDim Preserve, keeping them the same
            ' length. This loop writes only indices 1 through yParticipa_Contador.
            yParticipa_Contador = yParticipa_Contador + 1
            ReDim Preserve Prt1_Escala1(yParticipa_Contador)
            ReDim Preserve Prt1_Escala2(yParticipa_Contador)
            ReDim Preserve Prt1_Valor(yParticipa_Contador)
            ReDim Preserve Prt1_Rentab(yParticipa_Contador)
            ReDim Preserve Prt1_Quant(yParticipa_Contador)
            ReDim Preserve Prt1_QuantLT(yParticipa_Contador)
            ReDim Preserve Prt1_QuantKG(yParticipa_Contador)
            ReDim Preserve Prt1_QuantMT(yParticipa_Contador)

            If dtPeriodoInicial.Value.Year = dtPeriodoFinal.Value.Year And dtPeriodoInicial.Value.Month = dtPeriodoFinal.Value.Month Then
                ' The day is zero-padded so the sort key has a fixed width; day "7" becomes "07".
                ' The month is padded the same way just below.
                yDiaBarra = yDia.PadLeft(2, "0"c)
            End If

            yMesTraco = yData.PadLeft(2, "0"c)

            ' If a column's text is not a number in the current culture, CType throws, and the
            ' reader is still closed by Finally.
            Prt1_Valor(yParticipa_Contador) = CType(yValor, Double)
            Prt1_Rentab(yParticipa_Contador) = CType(yRentab, Double)
            Prt1_Quant(yParticipa_Contador) = CType(yQuant, Double)
            Prt1_QuantLT(yParticipa_Contador) = CType(yLitros, Double)
            Prt1_QuantKG(yParticipa_Contador) = CType(yQuilos, Double)
            Prt1_QuantMT(yParticipa_Contador) = CType(yMetros, Double)


            ' Escala1 is a numeric sort key. For a year A with mes 3 and dia 7 it is A0307 per
            ' day, or A03 per month. Escala2 is the axis label, "7/mar" per day or "mar/A" per
            ' month. The string yData is compared with the numbers numerically, and a month
            ' outside 1 to 12 leaves the label unset.
            If dtPeriodoInicial.Value.Year = dtPeriodoFinal.Value.Year And dtPeriodoInicial.Value.Month = dtPeriodoFinal.Value.Month Then
                Prt1_Escala1(yParticipa_Contador) = CType(yAno & yMesTraco & yDiaBarra, Integer)
                If yData = 1 Then Prt1_Escala2(yParticipa_Contador) = yDia & "/jan"
                If yData = 2 Then Prt1_Escala2(yParticipa_Contador) = yDia & "/fev"
                If yData = 3 Then Prt1_Escala2(yParticipa_Contador) = yDia & "/mar"
                If yData = 4 Then Prt1_Escala2(yParticipa_Contador) = yDia & "/abr"
                If yData = 5 Then Prt1_Escala2(yParticipa_Contador) = yDia & "/mai"
                If yData = 6 Then Prt1_Escala2(yParticipa_Contador) = yDia & "/jun"
                If yData = 7 Then Prt1_Escala2(yParticipa_Contador) = yDia & "/jul"
                If yData = 8 Then Prt1_Escala2(yParticipa_Contador) = yDia & "/ago"
                If yData = 9 Then Prt1_Escala2(yParticipa_Contador) = yDia & "/set"
                If yData = 10 Then Prt1_Escala2(yParticipa_Contador) = yDia & "/out"
                If yData = 11 Then Prt1_Escala2(yParticipa_Contador) = yDia & "/nov"
                If yData = 12 Then Prt1_Escala2(yParticipa_Contador) = yDia & "/dez"
            Else
                Prt1_Escala1(yParticipa_Contador) = CType(yAno & yMesTraco, Integer)
                If yData = 1 Then Prt1_Escala2(yParticipa_Contador) = "jan/" & yAno
                If yData = 2 Then Prt1_Escala2(yParticipa_Contador) = "fev/" & yAno
                If yData = 3 Then Prt1_Escala2(yParticipa_Contador) = "mar/" & yAno
                If yData = 4 Then Prt1_Escala2(yParticipa_Contador) = "abr/" & yAno
                If yData = 5 Then Prt1_Escala2(yParticipa_Contador) = "mai/" & yAno
                If yData = 6 Then Prt1_Escala2(yParticipa_Contador) = "jun/" & yAno
                If yData = 7 Then Prt1_Escala2(yParticipa_Contador) = "jul/" & yAno
                If yData = 8 Then Prt1_Escala2(yParticipa_Contador) = "ago/" & yAno
                If yData = 9 Then Prt1_Escala2(yParticipa_Contador) = "set/" & yAno
                If yData = 10 Then Prt1_Escala2(yParticipa_Contador) = "out/" & yAno
                If yData = 11 Then Prt1_Escala2(yParticipa_Contador) = "nov/" & yAno
                If yData = 12 Then Prt1_Escala2(yParticipa_Contador) = "dez/" & yAno
            End If

            ' The running totals later decide which unit options the result form offers.
            yParticipa_FazGrafValor = yParticipa_FazGrafValor + CType(yValor, Double)
            yParticipa_FazGrafRentab = yParticipa_FazGrafRentab + CType(yRentab, Double)
            yParticipa_FazGrafQuant = yParticipa_FazGrafQuant + CType(yQuant, Double)
            yParticipa_FazGrafQuantLT = yParticipa_FazGrafQuantLT + CType(yLitros, Double)
            yParticipa_FazGrafQuantKG = yParticipa_FazGrafQuantKG + CType(yQuilos, Double)
            yParticipa_FazGrafQuantMT = yParticipa_FazGrafQuantMT + CType(yMetros, Double)
        End While
        Finally
            dr.Close()
        End Try

        Barra1.Value = 20

        ' The second pass mirrors the first but writes the Prt2_* arrays, using its own counter.
        yParticipa_Contador2 = 0

        Dim yAno2, yData2, yDia2, yValor2, yRentab2, yQuant2, yLitros2, yQuilos2, yMetros2 As String


        'Filtra Data  e Grafico  -----------------------
        Dim listaFiltros = New List(Of Filtro)
        ' The combined list puts the base filters first and the extra filters after them.
        listaFiltros.AddRange(Me.Filtros)
        listaFiltros.AddRange(Me.Filtros2)

        sql = Participacao.RetornaQueryPesquisa(dtPeriodoInicial.Value, dtPeriodoFinal.Value, listaFiltros)
        ' The reader variable is reused here; the first reader was already closed by its Finally.
        dr = Banco.RetornarLeitor(sql)
        Try
        While dr.Read

            ' The same per-day or per-month choice as the first pass, read from the same column
            ' names.
            If dtPeriodoInicial.Value.Year = dtPeriodoFinal.Value.Year And dtPeriodoInicial.Value.Month = dtPeriodoFinal.Value.Month Then
                yAno2 = dr("ano").ToString()
                yData2 = dr("mes").ToString()
                yDia2 = dr("dia").ToString()
                yValor2 = dr("valor").ToString()
                yRentab2 = dr("rentab").ToString()
                yQuant2 = dr("quantidade").ToString()
                yLitros2 = dr("litros").ToString()
                yQuilos2 = dr("quilos").ToString()
                yMetros2 = dr("metros").ToString()
            Else
                yAno2 = dr("ano").ToString()
                yData2 = dr("mes").ToString()
                yDia2 = ""
                yValor2 = dr("valor").ToString()
                yRentab2 = dr("rentab").ToString()
                yQuant2 = dr("quantidade").ToString()
                yLitros2 = dr("litros").ToString()
                yQuilos2 = dr("quilos").ToString()
                yMetros2 = dr("metros").ToString()
            End If

            yValor2 = Replace(yValor2, ".", ",")
            yRentab2 = Replace(yRentab2, ".", ",")
            yQuant2 = Replace(yQuant2, ".", ",")
            yLitros2 = Replace(yLitros2, ".", ",")
            yQuilos2 = Replace(yQuilos2, ".", ",")
            yMetros2 = Replace(yMetros2, ".", ",")

            yParticipa_Contador2 = yParticipa_Contador2 + 1
            ReDim Preserve Prt2_Escala1(yParticipa_Contador2)
            ReDim Preserve Prt2_Escala2(yParticipa_Contador2)
            ReDim Preserve Prt2_Valor(yParticipa_Contador2)
            ReDim Preserve Prt2_Rentab(yParticipa_Contador2)
            ReDim Preserve Prt2_Quant(yParticipa_Contador2)
            ReDim Preserve Prt2_QuantLT(yParticipa_Contador2)
            ReDim Preserve Prt2_QuantKG(yParticipa_Contador2)
            ReDim Preserve Prt2_QuantMT(yParticipa_Contador2)

            If dtPeriodoInicial.Value.Year = dtPeriodoFinal.Value.Year And dtPeriodoInicial.Value.Month = dtPeriodoFinal.Value.Month Then
                ' Padding here compares the text numerically with 10 instead of using PadLeft,
                ' which gives the same two-digit result: "7" becomes "07" and "15" stays "15". The
                ' month is padded the same way below.
                If yDia2 < 10 Then
                    yDiaBarra = "0" & yDia2
                Else
                    yDiaBarra = yDia2
                End If
            End If

            If yData2 < 10 Then
                yMesTraco = "0" & yData2
            Else
                yMesTraco = yData2
            End If

            ' Same conversion and key building as the first pass, but into the Prt2_* arrays.
            Prt2_Valor(yParticipa_Contador2) = CType(yValor2, Double)
            Prt2_Rentab(yParticipa_Contador2) = CType(yRentab2, Double)
            Prt2_Quant(yParticipa_Contador2) = CType(yQuant2, Double)
            Prt2_QuantLT(yParticipa_Contador2) = CType(yLitros2, Double)
            Prt2_QuantKG(yParticipa_Contador2) = CType(yQuilos2, Double)
            Prt2_QuantMT(yParticipa_Contador2) = CType(yMetros2, Double)

            If dtPeriodoInicial.Value.Year = dtPeriodoFinal.Value.Year And dtPeriodoInicial.Value.Month = dtPeriodoFinal.Value.Month Then
                Prt2_Escala1(yParticipa_Contador2) = CType(yAno2 & yMesTraco & yDiaBarra, Integer)
                If yData2 = 1 Then Prt2_Escala2(yParticipa_Contador2) = yDia2 & "/jan"
                If yData2 = 2 Then Prt2_Escala2(yParticipa_Contador2) = yDia2 & "/fev"
                If yData2 = 3 Then Prt2_Escala2(yParticipa_Contador2) = yDia2 & "/mar"
                If yData2 = 4 Then Prt2_Escala2(yParticipa_Contador2) = yDia2 & "/abr"
                If yData2 = 5 Then Prt2_Escala2(yParticipa_Contador2) = yDia2 & "/mai"
                If yData2 = 6 Then Prt2_Escala2(yParticipa_Contador2) = yDia2 & "/jun"
                If yData2 = 7 Then Prt2_Escala2(yParticipa_Contador2) = yDia2 & "/jul"
                If yData2 = 8 Then Prt2_Escala2(yParticipa_Contador2) = yDia2 & "/ago"
                If yData2 = 9 Then Prt2_Escala2(yParticipa_Contador2) = yDia2 & "/set"
                If yData2 = 10 Then Prt2_Escala2(yParticipa_Contador2) = yDia2 & "/out"
                If yData2 = 11 Then Prt2_Escala2(yParticipa_Contador2) = yDia2 & "/nov"
                If yData2 = 12 Then Prt2_Escala2(yParticipa_Contador2) = yDia2 & "/dez"
            Else
                Prt2_Escala1(yParticipa_Contador2) = CType(yAno2 & yMesTraco, Integer)
                If yData2 = 1 Then Prt2_Escala2(yParticipa_Contador2) = "jan/" & yAno2
                If yData2 = 2 Then Prt2_Escala2(yParticipa_Contador2) = "fev/" & yAno2
                If yData2 = 3 Then Prt2_Escala2(yParticipa_Contador2) = "mar/" & yAno2
                If yData2 = 4 Then Prt2_Escala2(yParticipa_Contador2) = "abr/" & yAno2
                If yData2 = 5 Then Prt2_Escala2(yParticipa_Contador2) = "mai/" & yAno2
                If yData2 = 6 Then Prt2_Escala2(yParticipa_Contador2) = "jun/" & yAno2
                If yData2 = 7 Then Prt2_Escala2(yParticipa_Contador2) = "jul/" & yAno2
                If yData2 = 8 Then Prt2_Escala2(yParticipa_Contador2) = "ago/" & yAno2
                If yData2 = 9 Then Prt2_Escala2(yParticipa_Contador2) = "set/" & yAno2
                If yData2 = 10 Then Prt2_Escala2(yParticipa_Contador2) = "out/" & yAno2
                If yData2 = 11 Then Prt2_Escala2(yParticipa_Contador2) = "nov/" & yAno2
                If yData2 = 12 Then Prt2_Escala2(yParticipa_Contador2) = "dez/" & yAno2
            End If

            ' The combined rows add into the same totals as the base rows, not into separate ones.
            yParticipa_FazGrafValor = yParticipa_FazGrafValor + CType(yValor2, Double)
            yParticipa_FazGrafRentab = yParticipa_FazGrafRentab + CType(yRentab2, Double)
            yParticipa_FazGrafQuant = yParticipa_FazGrafQuant + CType(yQuant2, Double)
            yParticipa_FazGrafQuantLT = yParticipa_FazGrafQuantLT + CType(yLitros2, Double)
            yParticipa_FazGrafQuantKG = yParticipa_FazGrafQuantKG + CType(yQuilos2, Double)
            yParticipa_FazGrafQuantMT = yParticipa_FazGrafQuantMT + CType(yMetros2, Double)

        End While
        Finally
            dr.Close()
        End Try

        Barra1.Value = 30

        'Apresentar Tipos de Gráfico -----------------------
        frmParticipacaoResultado.cmbTipo.Items.Clear()
        ' Values and Rentabilidade depend on permissions, Quantidades is always added, and each
        ' unit appears only when its total is nonzero. Because Quantidades is always present,
        ' SelectedIndex 0 always finds an item and selects whichever option was added first.
        If PermiteVisualizarValor Then frmParticipacaoResultado.cmbTipo.Items.Add("Valores")
        If PermiteVisualizarRentabilidade Then frmParticipacaoResultado.cmbTipo.Items.Add("Rentabilidade")
        frmParticipacaoResultado.cmbTipo.Items.Add("Quantidades")
        If yParticipa_FazGrafQuantLT <> 0 Then frmParticipacaoResultado.cmbTipo.Items.Add("Litros")
        If yParticipa_FazGrafQuantKG <> 0 Then frmParticipacaoResultado.cmbTipo.Items.Add("Quilos")
        If yParticipa_FazGrafQuantMT <> 0 Then frmParticipacaoResultado.cmbTipo.Items.Add("Metros")
        frmParticipacaoResultado.cmbTipo.SelectedIndex = 0

        Barra1.Visible = False
        ' The result form is opened before it draws. The chart size is this window minus 50 in
        ' width and 100 in height, so a 1000 by 700 window gives 950 by 600.
        frmIndex.AbreFormulario(frmParticipacaoResultado)
        frmParticipacaoResultado.FazGrafico_Participa1(Me.Width - 50, Me.Height - 100)

    End Sub

    ''' <summary>
    ''' Records Subgrupo as the base-row column that later List1 clicks filter on, then refills the
    ''' list. PreencheListaAsync is not awaited, so the handler returns before the list is filled.
    ''' </summary>
    Private Sub btnSubgrupo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubgrupo.Click
        ParticipacaoUltimoFiltro1 = eTipoColuna.Subgrupo
        PreencheListaAsync(eTipoColuna.Subgrupo)
    End Sub

#End Region


    ''' <summary>
    ''' The filter screen's controls follow the window through their anchors and panels.
    ''' </summary>
    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
    End Sub

    ''' <summary>
    ''' Repeats the frmGrafico3 call that Load also makes.
    ''' </summary>
    Public Sub IniciaTela() Implements iFormFilho.IniciaTela
        frmGrafico3()
    End Sub

    ''' <summary>
    ''' Setting ParticipacaoUltimoFiltro2 to a nonzero value switches every later List1 click over
    ''' to the extra filters.
    ''' </summary>
    Private Sub btnSubgrupo2_Click(sender As Object, e As EventArgs) Handles btnSubgrupo2.Click
        ParticipacaoUltimoFiltro2 = eTipoColuna.Subgrupo
        PreencheListaAsync(eTipoColuna.Subgrupo)
    End Sub

    ''' <summary>
    ''' Clicking a value in the list checks it and adds it to the base filters, or in the second row to the extra
    ''' ones (clicking again takes it out); once a base value is chosen the second row opens.
    ''' </summary>
    Private Sub List1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles List1.CellClick
        ' Once any second-row button has set ParticipacaoUltimoFiltro2, clicks go to Filtros2 with
        ' that column type; until then they go to Filtros with ParticipacaoUltimoFiltro1. When
        ' AlternaFiltroDaLista returns False, nothing else below runs.
        Dim segunda As Boolean = ParticipacaoUltimoFiltro2 <> 0
        If Not AlternaFiltroDaLista(List1, e.RowIndex, If(segunda, ParticipacaoUltimoFiltro2, ParticipacaoUltimoFiltro1), If(segunda, Filtros2, Filtros)) Then Return
        If Not segunda Then
            ' Only base-row clicks touch the second-row buttons. Each button is enabled while
            ' Filtros has an entry and disabled again when the last entry is removed.
            For Each botao As Control In FlowLayoutPanel2.Controls
                botao.Enabled = Filtros.Count > 0
            Next
        End If
        ' The help text is rebuilt from both lists and the current period on every accepted click.
        botaoGerar.Ativo = Filtros2.Count > 0
        Help_Participa(Filtros, Filtros2, dtPeriodoInicial.Value, dtPeriodoFinal.Value)
    End Sub

    ''' <summary>
    ''' Because this is an Async Sub, the Try also catches failures after the telemetry Await. Any
    ''' error, including a missing column name, shows the message instead of ending the load
    ''' unhandled.
    ''' </summary>
    Private Async Sub frmGrafico3_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            carregaBotoes()
            frmGrafico3()
            List1.Columns("colunaQuantidade").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            List1.Columns("colunaValor").HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            ' The value column is hidden only when security is enabled and value permission is
            ' lacking. With security off, its visibility is left as it was.
            If Seguranca.SegurancaHabilitada Then List1.Columns("colunaValor").Visible = PermiteVisualizarValor
            Await Cyreren.Analises.Services.TelemetriaStorage.RegistrarEventoAsync("Participação - Filtro")
        Catch ex As Exception
            MessageBox.Show("Ocorre um problema ao carregar este módulo." & vbNewLine & vbNewLine & "Detalhes: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The arrow next to the start date shows and hides along with that picker's enabled state.
    ''' </summary>
    Private Sub dtPeriodoInicial_EnabledChanged(sender As Object, e As EventArgs) Handles dtPeriodoInicial.EnabledChanged
        setaPeriodo.Visible = dtPeriodoInicial.Enabled
    End Sub

End Class

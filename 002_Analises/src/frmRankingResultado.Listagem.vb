Imports System.IO
Imports System.Text
Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Core.Model

''' <summary>
''' The rest of the Ranking result screen: the spreadsheet export, the detail breakdown of one
''' ranked element (LiteRanking00 into the R3* arrays, FazDatagridRanking into Grid1) and the view,
''' measure, export and print handlers.
''' </summary>
Partial Class frmRankingResultado

    ''' <summary>
    ''' Writes the ranking as an HTML table in ISO-8859-1 to html\tempxls2.dat, the file the Excel
    ''' and e-mail exports copy.
    ''' </summary>
    Private Sub GeraExcel()
        Dim tabela As New StringBuilder()
        tabela.AppendLine("<html><body><table>")
        tabela.AppendLine("<tr><td>" & xDescricaoGrafico2a & "</td></tr><tr><td>" & xDescricaoGrafico2b & "</td></tr><tr><td>Período: " & xDescricaoGrafico22b & "</td></tr><tr></tr>")
        tabela.AppendLine("<tr><td>Classe</td><td>" & yQuemeQuem_Campo3List & "</td><td>Valor</td><td>Rentabilidade</td><td>Quantidade</td><td>Litros</td><td>Quilos</td><td>Metros</td></tr>")
        For i As Integer = 1 To yQuemeQuem_Contador1
            Dim classe As String = If(QeQ_Porcentual2(i) = 1, "A", If(QeQ_Porcentual2(i) = 2, "B", "C"))
            tabela.AppendLine("<tr><td>" & classe & "</td><td>" & QeQ_Descricao2(i) & "</td><td>" & QeQ_Valor2(i) & "</td><td>" & QeQ_Rentab2(i) & "</td><td>" &
                              QeQ_Quantidade2(i) & "</td><td>" & QeQ_QuantLT2(i) & "</td><td>" & QeQ_QuantKG2(i) & "</td><td>" & QeQ_QuantMT2(i) & "</td></tr>")
        Next
        tabela.AppendLine("</table></body></html>")
        File.WriteAllText(Environ("AppData") & "\Cyreren\Análises\html\tempxls2.dat", tabela.ToString(), Encoding.GetEncoding("ISO-8859-1"))
    End Sub

    ''' <summary>
    ''' The sales of one ranked element broken down by RankingTipoDetalhe, in the ranking's period
    ''' (DataInicial/DataFinal): R3* arrays from index 1, Contando one past the last row.
    ''' </summary>
    Private Sub LiteRanking00(filtros As List(Of Filtro))
        Dim linhas As List(Of LinhaVendas) = LinhaVendas.Le(Pesquisa.Nome(RankingTipoDetalhe) & " AS Elemento", filtros, DataInicial, DataFinal, Pesquisa.Chave(RankingTipoDetalhe), "Valor DESC")
        Dim n As Integer = linhas.Count
        ReDim R3Elemento(n) : ReDim R3Valor(n) : ReDim R3Rentab(n) : ReDim R3Quant(n) : ReDim R3Litros(n) : ReDim R3Quilos(n) : ReDim R3Metros(n)
        Contando = 1
        For Each linha In linhas
            R3Elemento(Contando) = linha.Elemento
            R3Valor(Contando) = linha.Valor : R3Rentab(Contando) = linha.Rentab : R3Quant(Contando) = linha.Quant
            R3Litros(Contando) = linha.Litros : R3Quilos(Contando) = linha.Quilos : R3Metros(Contando) = linha.Metros
            Contando += 1
        Next
    End Sub

    ''' <summary>
    ''' Shows the breakdown read by LiteRanking00 in Grid1, with the measure chosen in cmbTipo.
    ''' </summary>
    Private Sub FazDatagridRanking()
        Dim tabela As New DataTable()
        tabela.Columns.Add(comboDetalhe2.Text, GetType(String))
        tabela.Columns.Add(cmbTipo.Text, GetType(Double))
        tabela.Columns.Add("%", GetType(Double))
        Dim medida As Double() = MedidaDetalhe(cmbTipo.Text)
        Dim total As Double = 0
        For i As Integer = 1 To R3Contando
            total += medida(i)
        Next
        For i As Integer = 1 To R3Contando
            tabela.Rows.Add(R3Elemento(i), Math.Round(medida(i), 2), If(total = 0, 0, Math.Round(medida(i) / total * 100, 2)))
        Next
        Grid1.DataSource = tabela
    End Sub

    Private Shared Function MedidaDetalhe(tipo As String) As Double()
        Select Case tipo
            Case "Rentabilidade" : Return R3Rentab
            Case "Quantidades" : Return R3Quant
            Case "Litros" : Return R3Litros
            Case "Quilos" : Return R3Quilos
            Case "Metros" : Return R3Metros
            Case Else : Return R3Valor
        End Select
    End Function

    Private Sub cmbTipo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbTipo.SelectedIndexChanged
        ' The first change comes from the filter screen filling the combo, before the chart exists.
        If yQuemeQuem_PrimeiroGrafico = "1" Then
            yQuemeQuem_PrimeiroGrafico = "0"
            Return
        End If
        FazGrafico_QuemeQuem1(Width - 50, Height - 100)
        If RankingAbaVisivel = "3" Then AtualizaGrid()
    End Sub

    Private Sub imgGrafico_ClickBotao(sender As Object, e As EventArgs) Handles imgGrafico.ClickBotao
        RankingAbaVisivel = "1"
        MostraGraficoOuLista(True, Chart1, netControl1, imgGrafico, imgLista)
        Grid1.Visible = False
        panelDetalhado.Visible = False
        botaoDetalhes.Enabled = True
    End Sub

    Private Sub imgLista_ClickBotao(sender As Object, e As EventArgs) Handles imgLista.ClickBotao
        RankingAbaVisivel = "2"
        MostraGraficoOuLista(False, Chart1, netControl1, imgGrafico, imgLista)
        Grid1.Visible = False
        panelDetalhado.Visible = False
        botaoDetalhes.Enabled = True
    End Sub

    Private Sub botaoExportar_MouseEnter(sender As Object, e As EventArgs) Handles botaoExportar.MouseEnter
        botaoExportar.Image = My.Resources.icone_exportar_hover
    End Sub

    Private Sub botaoExportar_MouseLeave(sender As Object, e As EventArgs) Handles botaoExportar.MouseLeave
        botaoExportar.Image = My.Resources.icone_exportar_normal
    End Sub

    Private Sub botaoExportar_Click(sender As Object, e As EventArgs) Handles botaoExportar.Click
        menuExportar.Show(botaoExportar, botaoExportar.PointToClient(Cursor.Position))
    End Sub

    ''' <summary>
    ''' Prints the chart image rotated and fitted to the page, as the Movimentos result does.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(sender As Object, e As Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        ImprimeImagemGirada(e, Path.Combine(pastaPadrao, "html", "TelaGrafico2.png"))
    End Sub

    Private Sub menuEmail_Click(sender As Object, e As EventArgs) Handles menuEmail.Click
        If String.IsNullOrEmpty(objConfiguracao.EmailRemetente) Then
            If MessageBox.Show("Seu email parece ainda não estar configurado." & vbNewLine & vbNewLine & "Deseja configurá-lo agora?",
                               "Configurar email", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim frm = New frmConfiguracoes(frmConfiguracoes.eAbaInicial.Email)
                frm.ShowDialog()
            End If
        Else
            Modulo = 2
            GeraExcel()
            FileCopy(Environ("AppData") & "\Cyreren\Análises\html\tempxls2.dat", Environ("AppData") & "\Cyreren\Análises\html\Ranking.xls")
            File.WriteAllLines(Environ("AppData") & "\Cyreren\Análises\Email.txt", {"2", cmbTipo.Text, xDescricaoGrafico2a, yQuemeQuem_ListHelpCampo})
            frmEmail.ShowDialog()
        End If
    End Sub

End Class

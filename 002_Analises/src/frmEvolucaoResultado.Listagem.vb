' Builds and exports a multi-period analysis shown three ways: as a chart, as a list and as a
' detailed grid. FazDataGrid reads the period series Inv_Escala21 and the record arrays Inv2_*
' into gridDetalhes, using the measure chosen in cmbTipo and the breakdown in yInvestiga_Campo2.
' The toolbar handlers switch between views, using xGrfLst1 to record the current one. The export
' menu saves or emails a spreadsheet through FazExcel, and printing scales a saved chart image to
' the page. yInvestiga_PrimeiroGrid and yInvestiga_Campo2 are shared with the detailed-grid code,
' so the export paths set them first when that grid has not been built.
Imports System.Linq
Imports Cyreren.Analises.Services
Imports Cyreren.Core.Model

Partial Friend Class frmEvolucaoResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    ''' <summary>
    ''' Save dialog whose chosen path receives a copy of the temporary spreadsheet in
    ''' menuExcel_Click.
    ''' </summary>
    Public Caixa1Save As System.Windows.Forms.SaveFileDialog
    Friend WithEvents imgGrafico As Menu
    Friend WithEvents imgLista As Menu
    Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
    Friend WithEvents botaoExportar As System.Windows.Forms.PictureBox

    ''' <summary>
    ''' Rebuilds gridDetalhes from scratch: column 0 holds the element, columns
    ''' 1..yInvestiga_ContadorDt hold the periods, and the last two hold Total and Média. A final
    ''' Total row holds the column sums.
    ''' </summary>
    Private Sub FazDataGrid()
        gridDetalhes.Columns.Clear()
        gridDetalhes.Rows.Clear()
        Dim Titulo As String
        ' First throws if no entry in Tipos matches the current breakdown, so yInvestiga_Campo2
        ' must already be set.
        Titulo = (From t In Tipos Where t.TipoColuna = yInvestiga_Campo2).First.DescricaoPlural
        gridDetalhes.Columns.Add(Titulo, Titulo)
        gridDetalhes.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        gridDetalhes.Columns(0).Frozen = True

        yInvestiga_ContadorDt = 0
        yInvestiga_ComparaDt = ""
        ' A column is added only when the period differs from the previous one, so the input must
        ' be grouped by period. For example, Jan, Jan, Feb gives two columns. yInvestiga_ArrayDt
        ' keeps them 1-based, so its index equals the grid column index.
        For i = 1 To yInvestiga_Contador1
            If Inv_Escala21(i) <> yInvestiga_ComparaDt Then
                yInvestiga_ContadorDt = yInvestiga_ContadorDt + 1
                ReDim Preserve yInvestiga_ArrayDt(yInvestiga_ContadorDt)
                yInvestiga_ArrayDt(yInvestiga_ContadorDt) = Inv_Escala21(i)
                yInvestiga_ComparaDt = Inv_Escala21(i)
                gridDetalhes.Columns.Add("a", Inv_Escala21(i))
                gridDetalhes.Columns(yInvestiga_ContadorDt).Width = 80
                gridDetalhes.Columns(yInvestiga_ContadorDt).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next i

        ' After the loop, Total sits at yInvestiga_ContadorDt + 1 and Média at
        ' yInvestiga_ContadorDt + 2.
        gridDetalhes.Columns.Add("a", "Total")
        gridDetalhes.Columns(yInvestiga_ContadorDt + 1).Width = 100
        gridDetalhes.Columns(yInvestiga_ContadorDt + 1).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

        gridDetalhes.Columns.Add("a", "Média")
        gridDetalhes.Columns(yInvestiga_ContadorDt + 2).Width = 100
        gridDetalhes.Columns(yInvestiga_ContadorDt + 2).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight


        Dim Linha As Integer
        Dim Coluna As Integer
        Linha = 0
        Coluna = 0
        yInvestiga_ComparaDt = ""
        Dim TotalElemento As Double
        ' Sized from yInvestiga_Contador1, which is at least the number of distinct periods, so
        ' each period column index fits.
        Dim TotalColuna(yInvestiga_Contador1 + 2) As Double
        Dim TotalGeral As Double

        TotalGeral = 0
        ' Records must be grouped by element: a new grid row starts only when Inv2_Elemento
        ' changes. The Or i = 1 check forces the first row even when the first element equals the
        ' empty comparison value.
        For i = 1 To yInvestiga_Contador2
            Coluna = 1
            If Inv2_Elemento(i) <> yInvestiga_ComparaDt Or i = 1 Then
                yInvestiga_ComparaDt = Inv2_Elemento(i)
                Linha = Linha + 1
                ' The client breakdown shows the description instead of the code.
                If yInvestiga_Campo2 = eTipoColuna.Cliente Then
                    gridDetalhes.Rows.Add(Inv2_Descricao(i))
                Else
                    gridDetalhes.Rows.Add(Inv2_Elemento(i))
                End If
                TotalElemento = 0
            End If
            ' Scans every period column to find the one matching this record's period, and writes
            ' the chosen measure there. The value is also added to the row total, the column total
            ' and the grand total.
            Do While Coluna <= yInvestiga_ContadorDt
                If yInvestiga_ArrayDt(Coluna) = Inv2_Escala21(i) Then
                    If cmbTipo.Text = "Valores" Then
                        gridDetalhes.Rows(Linha - 1).Cells(Coluna).Value = Convert.ToDecimal(Inv2_Valor2(i))
                        TotalElemento += Inv2_Valor2(i)
                        TotalColuna(Coluna) = TotalColuna(Coluna) + Inv2_Valor2(i)
                        TotalGeral += Inv2_Valor2(i)
                    ElseIf cmbTipo.Text = "Rentabilidade" Then
                        gridDetalhes.Rows(Linha - 1).Cells(Coluna).Value = Convert.ToDecimal(Inv2_Valor22(i))
                        TotalElemento += Inv2_Valor22(i)
                        TotalColuna(Coluna) = TotalColuna(Coluna) + Inv2_Valor22(i)
                        TotalGeral += Inv2_Valor22(i)
                    ElseIf cmbTipo.Text = "Quantidades" Then
                        gridDetalhes.Rows(Linha - 1).Cells(Coluna).Value = Convert.ToDecimal(Inv2_Quant2(i))
                        TotalElemento += Inv2_Quant2(i)
                        TotalColuna(Coluna) = TotalColuna(Coluna) + Inv2_Quant2(i)
                        TotalGeral += Inv2_Quant2(i)
                    ElseIf cmbTipo.Text = "Litros" Then
                        gridDetalhes.Rows(Linha - 1).Cells(Coluna).Value = Convert.ToDecimal(Inv2_QuantLT2(i))
                        TotalElemento += Inv2_QuantLT2(i)
                        TotalColuna(Coluna) = TotalColuna(Coluna) + Inv2_QuantLT2(i)
                        TotalGeral += Inv2_QuantLT2(i)
                    ElseIf cmbTipo.Text = "Quilos" Then
                        gridDetalhes.Rows(Linha - 1).Cells(Coluna).Value = Convert.ToDecimal(Inv2_QuantKG2(i))
                        TotalElemento += Inv2_QuantKG2(i)
                        TotalColuna(Coluna) = TotalColuna(Coluna) + Inv2_QuantKG2(i)
                        TotalGeral += Inv2_QuantKG2(i)
                    ElseIf cmbTipo.Text = "Metros" Then
                        gridDetalhes.Rows(Linha - 1).Cells(Coluna).Value = Convert.ToDecimal(Inv2_QuantMT2(i))
                        TotalElemento += Inv2_QuantMT2(i)
                        TotalColuna(Coluna) = TotalColuna(Coluna) + Inv2_QuantMT2(i)
                        TotalGeral += Inv2_QuantMT2(i)
                    End If
                End If
                gridDetalhes.Columns(Coluna).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

                Coluna = Coluna + 1

            Loop
            ' When the scan ends, Coluna is one past the last period, so it addresses the Total
            ' column. The row total is rewritten after each record, and the last write for the
            ' element wins. Média divides by every period column, not only those with data. For
            ' example, values 10 and 20 over 3 periods give a total of 30 and a Média of 10.
            gridDetalhes.Rows(Linha - 1).Cells(Coluna).Value = Convert.ToDecimal(TotalElemento)
            gridDetalhes.Rows(Linha - 1).Cells(Coluna + 1).Value = Convert.ToDecimal(TotalElemento) / (Coluna - 1)
            yInvestiga_ComparaDt = Inv2_Elemento(i)
        Next i
        ' Linha now counts the element rows, so Rows(Linha) is this newly added Total row.
        gridDetalhes.Rows.Add("Total")
        gridDetalhes.Rows(gridDetalhes.Rows.Count - 1).DefaultCellStyle.BackColor = Color.FromArgb(230, 230, 230)
        Dim Formato As String
        ' Each branch writes the same column sum; only the display format differs by measure, and
        ' it is set below.
        For i = 1 To yInvestiga_ContadorDt
            If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
                gridDetalhes.Rows(Linha).Cells(i).Value = Convert.ToDecimal(TotalColuna(i))
            ElseIf cmbTipo.Text = "Quantidades" Then
                gridDetalhes.Rows(Linha).Cells(i).Value = Convert.ToDecimal(TotalColuna(i))
            Else
                gridDetalhes.Rows(Linha).Cells(i).Value = Convert.ToDecimal(TotalColuna(i))
            End If
        Next
        ' In the else branch, i is one past yInvestiga_ContadorDt after the loop above, so it
        ' points at the same Total and Média columns as Coluna.
        If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Or cmbTipo.Text = "Quantidades" Then
            gridDetalhes.Rows(Linha).Cells(Coluna).Value = Convert.ToDecimal(TotalGeral)
            gridDetalhes.Rows(Linha).Cells(Coluna + 1).Value = Convert.ToDecimal(TotalGeral) / (Coluna - 1)
        Else
            gridDetalhes.Rows(Linha).Cells(i).Value = Convert.ToDecimal(TotalGeral)
            gridDetalhes.Rows(Linha).Cells(i + 1).Value = Convert.ToDecimal(TotalGeral) / (Coluna - 1)
        End If
        gridDetalhes.Columns(0).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        gridDetalhes.Columns(Coluna).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        ' Two decimals for money and profitability, whole numbers for quantities, and three
        ' decimals for litres, kilos and metres. The format is applied to every column except the
        ' element column.
        If cmbTipo.Text = "Valores" Or cmbTipo.Text = "Rentabilidade" Then
            Formato = "###,###,###.00"
        ElseIf cmbTipo.Text = "Quantidades" Then
            Formato = "###,###,##0"
        Else
            Formato = "###,###,###.000"
        End If
        For k As Integer = 1 To gridDetalhes.Columns.Count - 1
            gridDetalhes.Columns(k).DefaultCellStyle.Format = Formato
        Next k
    End Sub

    ''' <summary>
    ''' Switches to the chart view. Even when the chart is already showing, the detailed grid is
    ''' hidden before the early exit.
    ''' </summary>
    Private Sub imgGrafico_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles imgGrafico.ClickBotao
        gridDetalhes.Visible = False
        If xGrfLst1 = "1" Then Exit Sub
        xGrfLst1 = "1"
        ' The period text is kept in xDescricaoGrafico11c because the email export writes it out.
        xDescricaoGrafico11c = "Período de " & yInvestiga_MesInicial2 & "/" & yInvestiga_AnoInicial1 & "  a  " & yInvestiga_MesFinal2 & "/" & yInvestiga_AnoFinal1
        netControl1.Visible = False
        comboDetalhes.Visible = False
        labelAnalisar.Visible = False
        Chart1.Visible = True
        imgGrafico.Enabled = False
        imgLista.Enabled = True
        imgDetalhado.Enabled = True
    End Sub

    ''' <summary>
    ''' Mirror of the chart handler for the list view (xGrfLst1 = 2). It shows netControl1 and hides
    ''' the chart.
    ''' </summary>
    Private Sub imgLista_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles imgLista.ClickBotao
        gridDetalhes.Visible = False
        If xGrfLst1 = 2 Then Exit Sub
        xGrfLst1 = 2
        xDescricaoGrafico11c = "Período de " & yInvestiga_MesInicial2 & "/" & yInvestiga_AnoInicial1 & "  a  " & yInvestiga_MesFinal2 & "/" & yInvestiga_AnoFinal1
        netControl1.Visible = True
        comboDetalhes.Visible = False
        labelAnalisar.Visible = False
        Chart1.Visible = False
        imgGrafico.Enabled = True
        imgLista.Enabled = False
        imgDetalhado.Enabled = True

    End Sub

    ''' <summary>
    ''' Regenerates the chart to fit the form, leaving a margin of 50 pixels in width and 100 in
    ''' height.
    ''' </summary>
    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
        GeraGrafico(Me.Width - 50, Me.Height - 100)
    End Sub

    ''' <summary>
    ''' Prints the chart image saved under AppData. The image is turned 90 degrees and scaled to fit
    ''' the page margins without distortion.
    ''' </summary>
    Private Sub PrintDocument1_PrintPage(ByVal sender As System.Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Dim AppCaminho As String
        AppCaminho = Environ$("AppData") & "\Cyreren\Análises\html\TelaGrafico1.png"
        ' Using disposes the image at the end, which releases the file that Image.FromFile keeps
        ' open.
        Using img As Image = Image.FromFile(AppCaminho)
        img.RotateFlip(RotateFlipType.Rotate90FlipNone)
        Dim w As Integer
        Dim h As Integer
        ' Picks the tighter scale factor. For example, margins of 600x900 and a rotated image of
        ' 1200x800 give 0.5 against 1.125, so the width becomes 600 and the height 400.
        If (CDbl(e.MarginBounds.Width) / CDbl(img.Width)) < (CDbl(e.MarginBounds.Height) / CDbl(img.Height)) Then
            w = e.MarginBounds.Width
            h = CInt((CDbl(w) / CDbl(img.Width)) * img.Height)
        Else
            h = e.MarginBounds.Height
            w = CInt((CDbl(h) / CDbl(img.Height)) * img.Width)
        End If
        e.Graphics.DrawImage(img, e.MarginBounds.Left, e.MarginBounds.Y, w, h)
        End Using
    End Sub

    Private Sub botaoExportar_MouseEnter(sender As Object, e As EventArgs) Handles botaoExportar.MouseEnter
        botaoExportar.Image = My.Resources.icone_exportar_hover
    End Sub

    Private Sub botaoExportar_MouseLeave(sender As Object, e As EventArgs) Handles botaoExportar.MouseLeave
        botaoExportar.Image = My.Resources.icone_exportar_normal
    End Sub

    Private Sub botaoExportar_Click(sender As Object, e As EventArgs) Handles botaoExportar.Click
        ' Opens the export menu at the cursor, converted to coordinates relative to the button.
        menuExportar.Show(botaoExportar, botaoExportar.PointToClient(Windows.Forms.Cursor.Position))
    End Sub

    Private Sub menuEmail_Click(sender As Object, e As EventArgs) Handles menuEmail.Click

        ' Without a sender address, the user may only open the email settings tab. Nothing is sent
        ' on this pass.
        If String.IsNullOrEmpty(objConfiguracao.EmailRemetente) Then
            If MessageBox.Show("Seu email parece ainda não estar configurado." + vbCrLf + vbCrLf +
                               "Deseja configurá-lo agora?", "Configurar email", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = Windows.Forms.DialogResult.Yes Then
                Dim frm As New frmConfiguracoes(frmConfiguracoes.eAbaInicial.Email)
                frm.ShowDialog()
            End If

        Else
            ' An empty yInvestiga_PrimeiroGrid means the detailed grid was never built, so the
            ' breakdown code is taken from the combo here. Subgrupo is never assigned, and both
            ' client options map to Cliente.
            If yInvestiga_PrimeiroGrid = "" Then
                yInvestiga_PrimeiroGrid = "x"
                Select Case comboDetalhes.Text
                    Case "Filiais"
                        yInvestiga_Campo2 = eTipoColuna.Filial
                    Case "Estados"
                        yInvestiga_Campo2 = eTipoColuna.Estado
                    Case "Cidades"
                        yInvestiga_Campo2 = eTipoColuna.Cidade
                    Case "Regiões"
                        yInvestiga_Campo2 = eTipoColuna.Regiao
                    Case "Gerentes"
                        yInvestiga_Campo2 = eTipoColuna.Gerente
                    Case "Representantes"
                        yInvestiga_Campo2 = eTipoColuna.Representante
                    Case "Canais"
                        yInvestiga_Campo2 = eTipoColuna.Canal
                    Case "Segmentos"
                        yInvestiga_Campo2 = eTipoColuna.Segmento
                    Case "Marcas"
                        yInvestiga_Campo2 = eTipoColuna.Marca
                    Case "Linhas"
                        yInvestiga_Campo2 = eTipoColuna.Linha
                    Case "Grupos"
                        yInvestiga_Campo2 = eTipoColuna.Grupo
                    Case "Produtos"
                        yInvestiga_Campo2 = eTipoColuna.Produto
                    Case "Clientes"
                        yInvestiga_Campo2 = eTipoColuna.Cliente
                    Case "Clientes agrupando filiais"
                        yInvestiga_Campo2 = eTipoColuna.Cliente
                End Select
            End If
            ' FazExcel runs before the copy, and the copy reads tempxls1.dat. The copy becomes the
            ' Evolucao.xls file.
            FazExcel()
            Modulo = 1
            FileCopy(Environ$("AppData") & "\Cyreren\Análises\html\tempxls1.dat", Environ$("AppData") & "\Cyreren\Análises\html\Evolucao.xls")
            Dim mArquivo As Short
            Dim mArquivoNome As String
            mArquivo = 1
            mArquivoNome = Environ$("AppData") & "\Cyreren\Análises\Email.txt"
            ' Email.txt is written and closed before frmEmail opens. It holds four lines: the
            ' constant 1, the measure, yInvestiga_ListHelpCampo and the period text.
            FileOpen(mArquivo, mArquivoNome, OpenMode.Output)
            PrintLine(mArquivo, 1)
            PrintLine(mArquivo, cmbTipo.Text)
            PrintLine(mArquivo, yInvestiga_ListHelpCampo)
            PrintLine(mArquivo, xDescricaoGrafico11c)
            FileClose(mArquivo)
            frmEmail.ShowDialog()
        End If
    End Sub

    Private Sub menuExcel_Click(sender As Object, e As EventArgs) Handles menuExcel.Click

        ' Same fallback as the email export, but the breakdown is looked up in Tipos by its plural
        ' description. First throws if the combo text matches no entry.
        If yInvestiga_PrimeiroGrid = "" Then
            yInvestiga_PrimeiroGrid = "x"
            yInvestiga_Campo2 = (From t In Tipos Where t.DescricaoPlural = comboDetalhes.Text).First.TipoColuna
        End If

        'manda para o excel
        FazExcel()

        ' Cancelling the dialog leaves silently. Only an OK with an empty file name reaches the
        ' failure message.
        If Caixa1Save.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
        If Caixa1Save.FileName <> "" Then
            FileCopy(Environ$("AppData") & "\Cyreren\Análises\html\tempxls1.dat", Caixa1Save.FileName)
            MsgBox("O arquivo foi exportado com sucesso!", MsgBoxStyle.Information, "Exportação")
            Exit Sub
        End If
        MsgBox("Não foi possível exportar o arquivo!")
    End Sub

    Private Sub menuGrafico_Click(sender As Object, e As EventArgs) Handles menuGrafico.Click
        ' Printing the chart goes through PrintDocument1_PrintPage, which draws the saved chart
        ' image.
        PrintDocument1.Print()
    End Sub

    Private Sub ImprimirListagemToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImprimirListagemToolStripMenuItem.Click
        netControl1.Print()
    End Sub

    ''' <summary>
    ''' The detailed view enables both other view buttons and shows the breakdown combo, then
    ''' refreshes the grid. It leaves xGrfLst1 as it was.
    ''' </summary>
    Private Sub imgDetalhado_Click(sender As Object, e As EventArgs) Handles imgDetalhado.ClickBotao
        imgGrafico.Enabled = True
        imgLista.Enabled = True
        imgDetalhado.Enabled = False
        comboDetalhes.Visible = True
        labelAnalisar.Visible = True
        AtualizaGridDetalhado()
    End Sub

    Public Sub IniciaTela() Implements iFormFilho.IniciaTela
    End Sub

    ''' <summary>
    ''' Async Sub: the Load handler returns to the form at the Await, so the telemetry call finishes
    ''' after the form has loaded.
    ''' </summary>
    Private Async Sub frmGrafico1G_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        gridDetalhes.Visible = False
        barraProgresso.Visible = False

        ' Export visibility is changed only when security is enabled. Otherwise the button keeps
        ' its designer setting.
        If Seguranca.SegurancaHabilitada Then botaoExportar.Visible = PermiteExportar

        Await TelemetriaStorage.RegistrarEventoAsync("Evolução - Resultado")

    End Sub

End Class

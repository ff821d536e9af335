' Runs the ranking result screen: exporting to a spreadsheet file, printing the chart or list, and
' a details tab that re-ranks by a second category. The details combos and tab button all funnel
' into AtualizaGrid, which adds the selected item as an extra filter on top of Filtros and
' rebuilds the ranking and grid. RankingAbaVisivel marks the active tab and RgrdAtivo records
' whether netControl1 is currently narrowed by 340 pixels.
Imports Cyreren.Analises.Services
Imports Cyreren.Core.Model

Partial Class frmRankingResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    Private Sub menuExcel_Click(sender As Object, e As EventArgs) Handles menuExcel.Click
        Barra1.Visible = True
        Barra1.Value = 50
        GeraExcel()
        Barra1.Visible = False
        ' The copy runs only if the user confirms with a non-empty file name; any failure during
        ' the copy shows one generic message.
        If Caixa1Save.ShowDialog() = System.Windows.Forms.DialogResult.OK AndAlso Caixa1Save.FileName <> "" Then
            Try
                FileCopy(Environ("AppData") & "\Cyreren\Análises\html\tempxls2.dat", Caixa1Save.FileName)
                MsgBox("O arquivo foi exportado com sucesso!", MsgBoxStyle.Information, "Exportação")
            Catch
                MsgBox("Não foi possível exportar o arquivo!")
            End Try
        End If
    End Sub

    Private Sub menuGrafico_Click(sender As Object, e As EventArgs) Handles menuGrafico.Click
        PrintDocument1.Print()
    End Sub

    Private Sub ImprimirListagemToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ImprimirListagemToolStripMenuItem.Click
        netControl1.Print()
    End Sub

    Private Sub botaoDetalhes_Click(sender As Object, e As EventArgs) Handles botaoDetalhes.ClickBotao
        ' Tab "3" is the details view, so repeated clicks return early and do not rebuild the
        ' grid.
        If RankingAbaVisivel = "3" Then Exit Sub
        RankingAbaVisivel = "3"
        panelDetalhado.Visible = True
        Grid1.Visible = True
        netControl1.Visible = False
        Chart1.Visible = False
        imgGrafico.Enabled = True
        imgLista.Enabled = True
        botaoDetalhes.Enabled = False
        AtualizaGrid()
    End Sub

    Private Sub comboDetalhe1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles comboDetalhe1.SelectedIndexChanged
        If comboDetalhe2.SelectedValue Is Nothing Then
            comboDetalhe2.SelectedIndex = 0
        End If

        ' Restoring the width here, with AtualizaGrid narrowing it again, keeps netControl1 at
        ' either its full width or full minus 340, never shrunk twice.
        If RgrdAtivo = 1 Then
            netControl1.Width += 340
            RgrdAtivo = 0
        End If

        comboDetalhe2.Visible = True
        AtualizaGrid()
    End Sub

    Private Sub comboDetalhe2_SelectedIndexChanged(sender As Object, e As EventArgs) Handles comboDetalhe2.SelectedIndexChanged
        AtualizaGrid()
    End Sub

    Private Sub AtualizaGrid()
        ' "And" evaluates every operand, and nothing happens unless a second category is chosen, a
        ' ranking type exists and the details tab is active.
        If comboDetalhe2.Text <> "" And RankingTipo.HasValue And RankingAbaVisivel = "3" Then
            If RgrdAtivo = 0 Then
                netControl1.Width -= 340
                RgrdAtivo = 1
            End If

            ' First throws if no entry's plural description matches the combo text.
            RankingTipoDetalhe = Tipos.First(Function(t) t.DescricaoPlural = comboDetalhe2.Text).TipoColuna
            Dim id As Integer = Cyreren.Core.Model.Tipo.RetornaIdDeValor(Tipos, comboDetalhe1.Text, RankingTipo.Value, StringConexao)
            Dim fv As Filtro = New Filtro(RankingTipo.Value, id, comboDetalhe1.Text)
            ' A new list is used, so the extra filter is not added to Filtros itself.
            Dim lst As New List(Of Filtro)
            lst.AddRange(Filtros)
            lst.Add(fv)
            LiteRanking00(lst)
            ' Contando is read after LiteRanking00 has run.
            R3Contando = Contando - 1
            FazDatagridRanking()
            imgLista.Enabled = True
        End If
    End Sub

    Public Sub IniciaTela() Implements iFormFilho.IniciaTela
    End Sub

    Private Sub frmGrafico2G_FormClosed(eventSender As Object, eventArgs As FormClosedEventArgs) Handles Me.FormClosed
        ' Closing this form ends the whole application, as on the other screens.
        Application.Exit()
    End Sub

    Private Async Sub frmGrafico2G_Load(eventSender As Object, eventArgs As EventArgs) Handles MyBase.Load
        Chart1.Height = 320
        Barra1.Visible = False
        ' The export button follows PermiteExportar only when security is enabled.
        If Seguranca.SegurancaHabilitada Then botaoExportar.Visible = PermiteExportar
        Await TelemetriaStorage.RegistrarEventoAsync("Ranking - Resultado")
    End Sub


    ''' <summary>
    ''' Redraws the chart at the form's new size, as the type combo does.
    ''' </summary>
    Public Sub RedimensionaForm() Implements iFormFilho.RedimensionaForm
        ' For example, a 1000 by 700 form gives a 950 by 600 chart.
        FazGrafico_QuemeQuem1(Me.Width - 50, Me.Height - 100)
    End Sub

End Class

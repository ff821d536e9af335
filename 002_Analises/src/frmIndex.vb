''' <summary>
''' Main window: one tab per analysis opens its filter screen; each screen (iFormFilho) is shown
''' inside the window. "Voltar" returns from a result screen to the screen it came from.
''' </summary>
Public Class frmIndex

    ''' <summary>
    ''' The screen shown in panelConteudo now; Nothing before the first screen opens, and briefly
    ''' while AbreAnalise switches tabs.
    ''' </summary>
    Private formularioAberto As Form
    ''' <summary>
    ''' Screens hidden by AbreFormulario, newest on top; menuVoltar_Click pops them, and AbreAnalise
    ''' empties the stack, so Voltar never leads back into another analysis.
    ''' </summary>
    Private ReadOnly anteriores As New Stack(Of Form)

    ''' <summary>
    ''' Shows the screen inside the main window, in place of the one open now.
    ''' </summary>
    Public Sub AbreFormulario(formulario As Form)
        ' Reopening the screen already shown returns at once, so it is never pushed onto the stack
        ' as its own previous screen.
        If formulario Is formularioAberto Then Return
        If formularioAberto IsNot Nothing Then
            anteriores.Push(formularioAberto)
            formularioAberto.Hide()
        End If
        formularioAberto = formulario
        ' A form must stop being top-level before it can be added as a child control of the panel.
        formulario.TopLevel = False
        formulario.FormBorderStyle = FormBorderStyle.None
        formulario.Dock = DockStyle.Fill
        ' A screen shown before is already in the panel, so it is not added twice.
        If Not panelConteudo.Controls.Contains(formulario) Then panelConteudo.Controls.Add(formulario)
        formulario.Show()
        formulario.BringToFront()
    End Sub

    ''' <summary>
    ''' Opens an analysis from its tab: the tab shows as selected and the filter screen starts over.
    ''' </summary>
    Private Sub AbreAnalise(menu As Menu, formulario As Form)
        For Each aba As Control In panelMenu.Controls
            ' Every tab is enabled except the one clicked, which cannot be clicked again until
            ' another tab is chosen.
            If TypeOf aba Is Menu Then aba.Enabled = aba IsNot menu
        Next
        anteriores.Clear()
        ' Clearing formularioAberto here keeps AbreFormulario from pushing the old screen onto the
        ' emptied stack, and lets a tab reopen its own screen past that early return.
        If formularioAberto IsNot Nothing AndAlso formularioAberto IsNot formulario Then formularioAberto.Hide()
        formularioAberto = Nothing
        menuVoltar.Visible = False
        AbreFormulario(formulario)
        ' The screen must implement iFormFilho, or the cast throws; IniciaTela runs after the
        ' screen is shown.
        CType(formulario, iFormFilho).IniciaTela()
    End Sub

    Private Sub menuEvolucao_ClickBotao(sender As Object, e As EventArgs) Handles menuEvolucao.ClickBotao
        AbreAnalise(menuEvolucao, frmEvolucaoFiltro)
    End Sub

    Private Sub menuRanking_ClickBotao(sender As Object, e As EventArgs) Handles menuRanking.ClickBotao
        AbreAnalise(menuRanking, frmRankingFiltro)
    End Sub

    Private Sub menuComparacao_ClickBotao(sender As Object, e As EventArgs) Handles menuComparacao.ClickBotao
        AbreAnalise(menuComparacao, frmComparacaoFiltro)
    End Sub

    Private Sub menuParticipacao_ClickBotao(sender As Object, e As EventArgs) Handles menuParticipacao.ClickBotao
        AbreAnalise(menuParticipacao, frmParticipacaoFiltro)
    End Sub

    Private Sub menuFotografe_ClickBotao(sender As Object, e As EventArgs) Handles menuFotografe.ClickBotao
        AbreAnalise(menuFotografe, frmFotografeFiltro)
    End Sub

    Private Sub menuMovimentos_ClickBotao(sender As Object, e As EventArgs) Handles menuMovimentos.ClickBotao
        AbreAnalise(menuMovimentos, frmMovimentosFiltro)
    End Sub

    Private Sub menuTendencias_ClickBotao(sender As Object, e As EventArgs) Handles menuTendencias.ClickBotao
        AbreAnalise(menuTendencias, frmTendenciasFiltro)
    End Sub

    Private Sub menuVoltar_Click(sender As Object, e As EventArgs) Handles menuVoltar.Click
        If anteriores.Count = 0 Then Return
        formularioAberto.Hide()
        formularioAberto = anteriores.Pop()
        formularioAberto.Show()
        formularioAberto.BringToFront()
        ' The button stays visible only while there is a screen left to return to.
        menuVoltar.Visible = anteriores.Count > 0
    End Sub

    Private Sub menuVoltar_MouseEnter(sender As Object, e As EventArgs) Handles menuVoltar.MouseEnter
        menuVoltar.Image = My.Resources.voltar_hover
    End Sub

    Private Sub menuVoltar_MouseLeave(sender As Object, e As EventArgs) Handles menuVoltar.MouseLeave
        menuVoltar.Image = My.Resources.voltar
    End Sub

    Private Sub panelConteudo_Resize(sender As Object, e As EventArgs) Handles panelConteudo.Resize
        ' The open screen must implement iFormFilho, or the cast throws.
        If formularioAberto IsNot Nothing Then CType(formularioAberto, iFormFilho).RedimensionaForm()
    End Sub

    Private Sub frmIndex_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The suffix is added only when a configuration is loaded and BancoDemo is set.
        Text = "Cyreren Análises" & If(objConfiguracao IsNot Nothing AndAlso objConfiguracao.BancoDemo, " - Demonstração", "")
    End Sub

End Class

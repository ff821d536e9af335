<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmParticipacaoFiltro
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents btnEstado2 As System.Windows.Forms.Button
    Public WithEvents btnCidade2 As System.Windows.Forms.Button
    Public WithEvents btnRegiao2 As System.Windows.Forms.Button
    Public WithEvents btnGerente2 As System.Windows.Forms.Button
    Public WithEvents btnRepresentante2 As System.Windows.Forms.Button
    Public WithEvents btnCanal2 As System.Windows.Forms.Button
    Public WithEvents btnSegmento2 As System.Windows.Forms.Button
    Public WithEvents btnMarca2 As System.Windows.Forms.Button
    Public WithEvents btnLinha2 As System.Windows.Forms.Button
    Public WithEvents btnGrupo2 As System.Windows.Forms.Button
    Public WithEvents btnProduto2 As System.Windows.Forms.Button
    Public WithEvents btnCliente2 As System.Windows.Forms.Button
    Public WithEvents btnCoringa2 As System.Windows.Forms.Button
    Public WithEvents btnUnidade2 As System.Windows.Forms.Button
    Public WithEvents btnUnidade As System.Windows.Forms.Button
    Public WithEvents btnEstado As System.Windows.Forms.Button
    Public WithEvents btnCidade As System.Windows.Forms.Button
    Public WithEvents btnRegiao As System.Windows.Forms.Button
    Public WithEvents btnGerente As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents imagemAguarde As System.Windows.Forms.PictureBox
    Friend WithEvents List1 As System.Windows.Forms.DataGridView
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents botaoGerar As BotaoGerar
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colunaTipo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colunaId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colunaQuantidade As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colunaValor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colCnpj As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents FlowLayoutPanel2 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents Label4 As System.Windows.Forms.Label
End Class

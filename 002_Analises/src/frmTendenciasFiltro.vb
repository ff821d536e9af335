' Designer half of a Windows Forms window that declares the controls it holds, builds them in the
' constructor and releases the designer's component container on disposal. The WithEvents fields
' let event handlers elsewhere in this partial class attach through Handles clauses.
Imports Cyreren.Analises.Model
Imports Cyreren.Core.Model

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend Class frmTendenciasFiltro
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' These Public buttons can be reached from outside the form. btnEstado, btnCidade, btnRegiao
    ''' and btnGerente also appear below without the 2 suffix, as a second set.
    ''' </summary>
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
    Public WithEvents btnEstado As System.Windows.Forms.Button
    Public WithEvents btnCidade As System.Windows.Forms.Button
    Public WithEvents btnRegiao As System.Windows.Forms.Button
    Public WithEvents btnGerente As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents imagemAguarde As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' A grid whose first column is a checkbox, followed by text columns for type, id, quantity,
    ''' value and CNPJ.
    ''' </summary>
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

    ''' <summary>
    ''' DebuggerNonUserCode makes the debugger step over this generated constructor.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' Disposing is True only on an explicit Dispose call. From a finalizer it is False, and
        ' managed objects such as components must not be touched then.
        If Disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        ' The base call runs on every path, even when components is Nothing, so the form's own
        ' resources are still released.
        MyBase.Dispose(Disposing)
    End Sub

End Class

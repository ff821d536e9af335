' Declares the fields and disposal logic of frmMovimentosFiltro, a Windows Forms form that also
' implements iFormFilho. The constructor runs InitializeComponent, and Dispose releases the
' components container before handing off to the base form.
Imports System.ComponentModel
Imports Cyreren.Analises.Model
Imports Cyreren.Core
Imports Cyreren.Core.Model

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmMovimentosFiltro
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' The container is released only on an explicit Dispose call, not when the finalizer runs
        ' with Disposing set to False.
        If Disposing Then
            ' The guard covers a form whose container was never assigned.
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        ' The base class is called last, so the form's own resources are freed after the contained
        ' components.
        MyBase.Dispose(Disposing)
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these buttons, and Public exposes them to code
    ''' outside the form.
    ''' </summary>
    Public WithEvents btnEstado2 As Button
    Public WithEvents btnCidade2 As Button
    Public WithEvents btnRegiao2 As Button
    Public WithEvents btnGerente2 As Button
    Public WithEvents btnRepresentante2 As Button
    Public WithEvents btnCanal2 As Button
    Public WithEvents btnSegmento2 As Button
    Public WithEvents btnMarca2 As Button
    Public WithEvents btnLinha2 As Button
    Public WithEvents btnGrupo2 As Button
    Public WithEvents btnProduto2 As Button
    Public WithEvents btnCliente2 As Button
    Public WithEvents btnCoringa2 As Button
    Public WithEvents btnUnidade2 As Button
    Public WithEvents btnEstado As Button
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents imagemAguarde As PictureBox
    ''' <summary>
    ''' The grid's rows use the checkbox column Column1 followed by colunaTipo, colunaId,
    ''' colunaQuantidade, colunaValor and colCnpj.
    ''' </summary>
    Friend WithEvents List1 As DataGridView
    Friend WithEvents Label3 As Label
    Friend WithEvents botaoGerar As BotaoGerar
    Friend WithEvents Column1 As DataGridViewCheckBoxColumn
    Friend WithEvents colunaTipo As DataGridViewTextBoxColumn
    Friend WithEvents colunaId As DataGridViewTextBoxColumn
    Friend WithEvents colunaQuantidade As DataGridViewTextBoxColumn
    Friend WithEvents colunaValor As DataGridViewTextBoxColumn
    Friend WithEvents colCnpj As DataGridViewTextBoxColumn
    Friend WithEvents FlowLayoutPanel1 As FlowLayoutPanel
    Friend WithEvents FlowLayoutPanel2 As FlowLayoutPanel
    Friend WithEvents Label4 As Label

End Class

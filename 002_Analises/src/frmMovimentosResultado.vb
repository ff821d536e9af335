' Designer-side part of a Windows Forms form that also implements iFormFilho. It declares the
' form's controls as public fields, with WithEvents on most so their events can be handled. It
' also holds a base month and year, a filter list and a print page counter. The constructor runs
' InitializeComponent, and Dispose releases the components container before the base form is
' disposed.
Imports System.Drawing.Printing
Imports ChartDirector
Imports Cyreren.Core.Model

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMovimentosResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents cmbInativos As System.Windows.Forms.TextBox
    Public WithEvents comboFocoMes As System.Windows.Forms.ComboBox
    Public WithEvents cmbTipo As System.Windows.Forms.ComboBox
    Public Caixa1Save As System.Windows.Forms.SaveFileDialog
    Public WithEvents Barra1 As System.Windows.Forms.ProgressBar
    Public WithEvents netControl1 As System.Windows.Forms.WebBrowser
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents lblInativos0 As System.Windows.Forms.Label
    Public WithEvents lblFoco As System.Windows.Forms.Label

    ''' <summary>
    ''' Print page counter, starting at the first page rather than zero.
    ''' </summary>
    Private printPaginaAtual As Integer = 1
    Public Property MesBase As Integer
    Public Property AnoBase As Integer
    ''' <summary>
    ''' The filter list is public and never created here, so it is Nothing until a caller assigns
    ''' it.
    ''' </summary>
    Public Filtros As List(Of Filtro)

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' The components container is released only on explicit disposal, and only when it exists.
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' Base disposal runs in every case, so the form's own resources are freed even without a
        ' components container.
        MyBase.Dispose(Disposing)
    End Sub
End Class

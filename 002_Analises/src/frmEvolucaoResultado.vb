' Declares the controls of a partial Windows Forms class implementing iFormFilho as WithEvents
' fields, so event handlers can bind to them, plus start and end dates and a filter list that
' callers can set.
Partial Friend Class frmEvolucaoResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    Friend WithEvents menuExportar As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents menuEmail As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuExcel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuGrafico As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ImprimirListagemToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents imgDetalhado As Menu
    Public WithEvents labelAnalisar As System.Windows.Forms.Label
    Public WithEvents gridDetalhes As System.Windows.Forms.DataGridView
    Private WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox

    ''' <summary>
    ''' Plain auto-properties with no check, so nothing here keeps the start date at or before the
    ''' end date.
    ''' </summary>
    Public Property PeriodoInicial As Date
    Public Property PeriodoFinal As Date
    ''' <summary>
    ''' Has no initializer, so it stays Nothing until a caller assigns a list.
    ''' </summary>
    Public Property Filtros As List(Of Cyreren.Core.Model.Filtro)
End Class

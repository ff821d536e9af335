Partial Class frmRankingResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
    Friend WithEvents botaoExportar As System.Windows.Forms.PictureBox
    Friend WithEvents menuExportar As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents menuEmail As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents menuExcel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents menuGrafico As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ImprimirListagemToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents botaoDetalhes As Analises.Menu
    Private WithEvents Label1 As System.Windows.Forms.Label
    Private WithEvents lblinicial As System.Windows.Forms.Label
    Public WithEvents comboDetalhe2 As System.Windows.Forms.ComboBox
    Public WithEvents comboDetalhe1 As System.Windows.Forms.ComboBox
    Public WithEvents panelDetalhado As System.Windows.Forms.Panel
    Friend WithEvents Grid1 As DataGridView
    Private WithEvents Label2 As Label
End Class

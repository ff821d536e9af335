Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports ChartDirector

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRankingResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    ''' <summary>
    ''' Holds ToolTip1, PrintForm1 and menuExportar, which are created with it. menuExportar is
    ''' never added to Controls, so disposing this container is the only thing that releases it.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' ToolTip1 is created with the components container, so it is disposed with the form; it
    ''' carries the hints for cmbTipo and botaoExportar.
    ''' </summary>
    Public ToolTip1 As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' cmbTipo is a DropDownList, so the user can only pick items already in its list, never type
    ''' one.
    ''' </summary>
    Public WithEvents cmbTipo As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Caixa1Save proposes the name RANKING and its filter offers only the .xls type.
    ''' </summary>
    Public Caixa1Save As System.Windows.Forms.SaveFileDialog
    ''' <summary>
    ''' Chart1, Grid1 and netControl1 share the same bounds below the divider line. Only Chart1
    ''' starts visible, so switching views must hide the other two.
    ''' </summary>
    Public WithEvents netControl1 As System.Windows.Forms.WebBrowser
    ''' <summary>
    ''' Barra1 is anchored top-right and ends at x 834 (649 + 185), leaving a 6-pixel gap before
    ''' botaoExportar at x 840.
    ''' </summary>
    Public WithEvents Barra1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Chart1 As ChartDirector.WinChartViewer
    Friend WithEvents imgLista As Menu
    ''' <summary>
    ''' imgGrafico starts disabled while imgLista starts enabled, matching Chart1 as the only view
    ''' visible at start.
    ''' </summary>
    Friend WithEvents imgGrafico As Menu

    ''' <summary>
    ''' Filtros is created with the form, so it is an empty list rather than Nothing until it is
    ''' filled or reassigned.
    ''' </summary>
    Public Filtros As New List(Of Cyreren.Core.Model.Filtro)

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' Managed components are released only on an explicit Dispose, never on the finalizer
        ' path.
        If Disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        ' The base form is disposed on both paths.
        MyBase.Dispose(Disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRankingResultado))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmbTipo = New System.Windows.Forms.ComboBox()
        Me.botaoExportar = New System.Windows.Forms.PictureBox()
        Me.Caixa1Save = New System.Windows.Forms.SaveFileDialog()
        Me.netControl1 = New System.Windows.Forms.WebBrowser()
        Me.Barra1 = New System.Windows.Forms.ProgressBar()
        Me.Chart1 = New ChartDirector.WinChartViewer()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.menuExportar = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.menuEmail = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.menuExcel = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.menuGrafico = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImprimirListagemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.panelDetalhado = New System.Windows.Forms.Panel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblinicial = New System.Windows.Forms.Label()
        Me.comboDetalhe2 = New System.Windows.Forms.ComboBox()
        Me.comboDetalhe1 = New System.Windows.Forms.ComboBox()
        Me.Grid1 = New System.Windows.Forms.DataGridView()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.botaoDetalhes = New Menu()
        Me.imgLista = New Menu()
        Me.imgGrafico = New Menu()
        CType(Me.botaoExportar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.menuExportar.SuspendLayout()
        Me.panelDetalhado.SuspendLayout()
        CType(Me.Grid1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmbTipo
        '
        Me.cmbTipo.BackColor = System.Drawing.Color.FromArgb(240, 240, 240)
        Me.cmbTipo.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbTipo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmbTipo.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.cmbTipo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbTipo.Location = New System.Drawing.Point(15, 29)
        Me.cmbTipo.Name = "cmbTipo"
        Me.cmbTipo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbTipo.Size = New System.Drawing.Size(125, 22)
        Me.cmbTipo.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.cmbTipo, "Alterne suas análises entre Valores, Rentabilidade, Quantidades, Litros, Quilos e Metros")
        '
        'botaoExportar
        '
        Me.botaoExportar.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.botaoExportar.Image = My.Resources.icone_exportar_normal
        Me.botaoExportar.Location = New System.Drawing.Point(840, 5)
        Me.botaoExportar.Name = "botaoExportar"
        Me.botaoExportar.Size = New System.Drawing.Size(32, 26)
        Me.botaoExportar.TabIndex = 56
        Me.botaoExportar.TabStop = False
        Me.ToolTip1.SetToolTip(Me.botaoExportar, "Exportar")
        '
        'Caixa1Save
        '
        Me.Caixa1Save.FileName = "RANKING"
        Me.Caixa1Save.Filter = "Planilha do Microsoft Excel 97-2003  (*.xls)|*.xls"
        Me.Caixa1Save.InitialDirectory = " "
        Me.Caixa1Save.Title = "Exportar arquivo"
        '
        'netControl1
        '
        Me.netControl1.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.netControl1.Location = New System.Drawing.Point(0, 96)
        Me.netControl1.Name = "netControl1"
        Me.netControl1.ScriptErrorsSuppressed = True
        Me.netControl1.Size = New System.Drawing.Size(885, 454)
        Me.netControl1.TabIndex = 0
        Me.netControl1.Visible = False
        '
        'Barra1
        '
        Me.Barra1.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
        Me.Barra1.Location = New System.Drawing.Point(649, 5)
        Me.Barra1.Name = "Barra1"
        Me.Barra1.Size = New System.Drawing.Size(185, 26)
        Me.Barra1.TabIndex = 3
        '
        'Chart1
        '
        Me.Chart1.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.Chart1.Location = New System.Drawing.Point(0, 96)
        Me.Chart1.Name = "Chart1"
        Me.Chart1.Size = New System.Drawing.Size(885, 454)
        Me.Chart1.TabIndex = 25
        Me.Chart1.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.PictureBox1.BackColor = System.Drawing.Color.FromArgb(146, 177, 197)
        Me.PictureBox1.Location = New System.Drawing.Point(0, 95)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(919, 1)
        Me.PictureBox1.TabIndex = 50
        Me.PictureBox1.TabStop = False
        '
        '
        'menuExportar
        '
        Me.menuExportar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuEmail, Me.ToolStripMenuItem1, Me.menuExcel, Me.ToolStripMenuItem2, Me.menuGrafico, Me.ImprimirListagemToolStripMenuItem})
        Me.menuExportar.Name = "menuExportar"
        Me.menuExportar.Size = New System.Drawing.Size(262, 104)
        '
        'menuEmail
        '
        Me.menuEmail.Name = "menuEmail"
        Me.menuEmail.Size = New System.Drawing.Size(261, 22)
        Me.menuEmail.Text = "Enviar análises por email..."
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(258, 6)
        '
        'menuExcel
        '
        Me.menuExcel.Name = "menuExcel"
        Me.menuExcel.Size = New System.Drawing.Size(261, 22)
        Me.menuExcel.Text = "Salvar listagem como planilha Excel"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(258, 6)
        '
        'menuGrafico
        '
        Me.menuGrafico.Name = "menuGrafico"
        Me.menuGrafico.Size = New System.Drawing.Size(261, 22)
        Me.menuGrafico.Text = "Imprimir gráfico"
        '
        'ImprimirListagemToolStripMenuItem
        '
        Me.ImprimirListagemToolStripMenuItem.Name = "ImprimirListagemToolStripMenuItem"
        Me.ImprimirListagemToolStripMenuItem.Size = New System.Drawing.Size(261, 22)
        Me.ImprimirListagemToolStripMenuItem.Text = "Imprimir listagem"
        '
        'panelDetalhado
        '
        Me.panelDetalhado.Controls.Add(Me.Label1)
        Me.panelDetalhado.Controls.Add(Me.lblinicial)
        Me.panelDetalhado.Controls.Add(Me.comboDetalhe2)
        Me.panelDetalhado.Controls.Add(Me.comboDetalhe1)
        Me.panelDetalhado.Location = New System.Drawing.Point(155, 0)
        Me.panelDetalhado.Name = "panelDetalhado"
        Me.panelDetalhado.Size = New System.Drawing.Size(471, 53)
        Me.panelDetalhado.TabIndex = 60
        Me.panelDetalhado.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(64, 83, 98)
        Me.Label1.Location = New System.Drawing.Point(165, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(45, 14)
        Me.Label1.TabIndex = 63
        Me.Label1.Text = "analisar"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblinicial
        '
        Me.lblinicial.BackColor = System.Drawing.Color.Transparent
        Me.lblinicial.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblinicial.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblinicial.ForeColor = System.Drawing.Color.FromArgb(64, 83, 98)
        Me.lblinicial.Location = New System.Drawing.Point(3, 12)
        Me.lblinicial.Name = "lblinicial"
        Me.lblinicial.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblinicial.Size = New System.Drawing.Size(70, 14)
        Me.lblinicial.TabIndex = 62
        Me.lblinicial.Text = "Dentro de:"
        Me.lblinicial.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'comboDetalhe2
        '
        Me.comboDetalhe2.BackColor = System.Drawing.Color.FromArgb(240, 240, 240)
        Me.comboDetalhe2.Cursor = System.Windows.Forms.Cursors.Default
        Me.comboDetalhe2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboDetalhe2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.comboDetalhe2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.comboDetalhe2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.comboDetalhe2.Location = New System.Drawing.Point(216, 29)
        Me.comboDetalhe2.Name = "comboDetalhe2"
        Me.comboDetalhe2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.comboDetalhe2.Size = New System.Drawing.Size(168, 22)
        Me.comboDetalhe2.TabIndex = 61
        '
        'comboDetalhe1
        '
        Me.comboDetalhe1.BackColor = System.Drawing.Color.FromArgb(240, 240, 240)
        Me.comboDetalhe1.Cursor = System.Windows.Forms.Cursors.Default
        Me.comboDetalhe1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboDetalhe1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.comboDetalhe1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.comboDetalhe1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.comboDetalhe1.Location = New System.Drawing.Point(6, 29)
        Me.comboDetalhe1.Name = "comboDetalhe1"
        Me.comboDetalhe1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.comboDetalhe1.Size = New System.Drawing.Size(153, 22)
        Me.comboDetalhe1.Sorted = True
        Me.comboDetalhe1.TabIndex = 60
        '
        'Grid1
        '
        Me.Grid1.AllowUserToAddRows = False
        Me.Grid1.AllowUserToDeleteRows = False
        Me.Grid1.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(247, 248, 249)
        Me.Grid1.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.Grid1.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        Me.Grid1.BackgroundColor = System.Drawing.Color.White
        Me.Grid1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Grid1.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleVertical
        Me.Grid1.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.Grid1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Arial", 8.25!)
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Grid1.DefaultCellStyle = DataGridViewCellStyle2
        Me.Grid1.GridColor = System.Drawing.Color.Gainsboro
        Me.Grid1.Location = New System.Drawing.Point(0, 96)
        Me.Grid1.Name = "Grid1"
        Me.Grid1.ReadOnly = True
        Me.Grid1.RowHeadersVisible = False
        Me.Grid1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.Grid1.Size = New System.Drawing.Size(885, 454)
        Me.Grid1.TabIndex = 64
        Me.Grid1.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(64, 83, 98)
        Me.Label2.Location = New System.Drawing.Point(12, 12)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(75, 14)
        Me.Label2.TabIndex = 65
        Me.Label2.Text = "Visualizar em:"
        '
        'botaoDetalhes
        '
        Me.botaoDetalhes.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.botaoDetalhes.ImagemClicked = Nothing
        Me.botaoDetalhes.ImagemHover = Nothing
        Me.botaoDetalhes.ImagemNormal = Nothing
        Me.botaoDetalhes.Location = New System.Drawing.Point(310, 65)
        Me.botaoDetalhes.Name = "botaoDetalhes"
        Me.botaoDetalhes.Size = New System.Drawing.Size(139, 31)
        Me.botaoDetalhes.TabIndex = 57
        Me.botaoDetalhes.Texto = "Detalhado"
        '
        'imgLista
        '
        Me.imgLista.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.imgLista.ImagemClicked = Nothing
        Me.imgLista.ImagemHover = Nothing
        Me.imgLista.ImagemNormal = Nothing
        Me.imgLista.Location = New System.Drawing.Point(161, 65)
        Me.imgLista.Name = "imgLista"
        Me.imgLista.Size = New System.Drawing.Size(139, 31)
        Me.imgLista.TabIndex = 51
        Me.imgLista.Texto = "Listagem"
        '
        'imgGrafico
        '
        Me.imgGrafico.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.imgGrafico.Enabled = False
        Me.imgGrafico.ImagemClicked = Nothing
        Me.imgGrafico.ImagemHover = Nothing
        Me.imgGrafico.ImagemNormal = Nothing
        Me.imgGrafico.Location = New System.Drawing.Point(12, 65)
        Me.imgGrafico.Name = "imgGrafico"
        Me.imgGrafico.Size = New System.Drawing.Size(139, 31)
        Me.imgGrafico.TabIndex = 49
        Me.imgGrafico.Texto = "Gráfico"
        '
        'frmRankingResultado
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(252, 252, 253)
        Me.ClientSize = New System.Drawing.Size(884, 550)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Chart1)
        Me.Controls.Add(Me.Grid1)
        Me.Controls.Add(Me.panelDetalhado)
        Me.Controls.Add(Me.botaoDetalhes)
        Me.Controls.Add(Me.botaoExportar)
        Me.Controls.Add(Me.imgLista)
        Me.Controls.Add(Me.imgGrafico)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.cmbTipo)
        Me.Controls.Add(Me.netControl1)
        Me.Controls.Add(Me.Barra1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(170, 194)
        Me.MaximizeBox = False
        Me.Name = "frmRankingResultado"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Ranking"
        CType(Me.botaoExportar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.menuExportar.ResumeLayout(False)
        Me.panelDetalhado.ResumeLayout(False)
        Me.panelDetalhado.PerformLayout()
        CType(Me.Grid1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

End Class

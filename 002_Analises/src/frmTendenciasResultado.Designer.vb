<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTendenciasResultado
    Inherits System.Windows.Forms.Form
    Implements iFormFilho

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents cmbToleraMenos As System.Windows.Forms.TextBox
    Public WithEvents cmbToleraMais As System.Windows.Forms.TextBox
    Public WithEvents cmbTipo As System.Windows.Forms.ComboBox
    Public Caixa1Save As System.Windows.Forms.SaveFileDialog
    Public WithEvents netControl1 As System.Windows.Forms.WebBrowser
    Public WithEvents Barra1 As System.Windows.Forms.ProgressBar
    Public WithEvents lblMais As System.Windows.Forms.Label
    Public WithEvents lblMenos As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTendenciasResultado))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmbToleraMenos = New System.Windows.Forms.TextBox()
        Me.cmbToleraMais = New System.Windows.Forms.TextBox()
        Me.cmbTipo = New System.Windows.Forms.ComboBox()
        Me.botaoExportar = New System.Windows.Forms.PictureBox()
        Me.Caixa1Save = New System.Windows.Forms.SaveFileDialog()
        Me.netControl1 = New System.Windows.Forms.WebBrowser()
        Me.Barra1 = New System.Windows.Forms.ProgressBar()
        Me.lblMais = New System.Windows.Forms.Label()
        Me.lblMenos = New System.Windows.Forms.Label()
        Me.Chart1 = New ChartDirector.WinChartViewer()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.imgLista = New Analises.Menu()
        Me.imgGrafico = New Analises.Menu()
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.menuExportar = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.menuEmail = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.menuExcel = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.menuGrafico = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImprimirListagemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        CType(Me.botaoExportar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.menuExportar.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmbToleraMenos
        '
        Me.cmbToleraMenos.AcceptsReturn = True
        Me.cmbToleraMenos.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.cmbToleraMenos.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.cmbToleraMenos.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.cmbToleraMenos.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbToleraMenos.Location = New System.Drawing.Point(161, 29)
        Me.cmbToleraMenos.MaxLength = 3
        Me.cmbToleraMenos.Name = "cmbToleraMenos"
        Me.cmbToleraMenos.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbToleraMenos.Size = New System.Drawing.Size(23, 20)
        Me.cmbToleraMenos.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.cmbToleraMenos, "Tolerância % para menos sobre a média histórica das vendas.")
        '
        'cmbToleraMais
        '
        Me.cmbToleraMais.AcceptsReturn = True
        Me.cmbToleraMais.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.cmbToleraMais.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.cmbToleraMais.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.cmbToleraMais.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbToleraMais.Location = New System.Drawing.Point(278, 29)
        Me.cmbToleraMais.MaxLength = 3
        Me.cmbToleraMais.Name = "cmbToleraMais"
        Me.cmbToleraMais.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbToleraMais.Size = New System.Drawing.Size(23, 20)
        Me.cmbToleraMais.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.cmbToleraMais, "Tolerância % para mais sobre a média histórica das vendas.")
        '
        'cmbTipo
        '
        Me.cmbTipo.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.cmbTipo.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbTipo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmbTipo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbTipo.Location = New System.Drawing.Point(15, 29)
        Me.cmbTipo.Name = "cmbTipo"
        Me.cmbTipo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbTipo.Size = New System.Drawing.Size(125, 21)
        Me.cmbTipo.TabIndex = 1
        Me.ToolTip1.SetToolTip(Me.cmbTipo, "Alterne suas análises entre Valores, Rentabilidade, Quantidades, Litros, Quilos e" & _
        " Metros")
        '
        'botaoExportar
        '
        Me.botaoExportar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.botaoExportar.Image = My.Resources.Resources.icone_exportar_normal
        Me.botaoExportar.Location = New System.Drawing.Point(840, 5)
        Me.botaoExportar.Name = "botaoExportar"
        Me.botaoExportar.Size = New System.Drawing.Size(32, 26)
        Me.botaoExportar.TabIndex = 58
        Me.botaoExportar.TabStop = False
        Me.ToolTip1.SetToolTip(Me.botaoExportar, "Exportar")
        '
        'Caixa1Save
        '
        Me.Caixa1Save.FileName = "TENDÊNCIA"
        Me.Caixa1Save.Filter = "Planilha do Microsoft Excel 97-2003  (*.xls)|*.xls"
        Me.Caixa1Save.Title = "Exportar arquivo"
        '
        'netControl1
        '
        Me.netControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.netControl1.Location = New System.Drawing.Point(0, 96)
        Me.netControl1.Name = "netControl1"
        Me.netControl1.ScriptErrorsSuppressed = True
        Me.netControl1.Size = New System.Drawing.Size(885, 454)
        Me.netControl1.TabIndex = 2
        Me.netControl1.Visible = False
        '
        'Barra1
        '
        Me.Barra1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Barra1.Location = New System.Drawing.Point(649, 5)
        Me.Barra1.Name = "Barra1"
        Me.Barra1.Size = New System.Drawing.Size(185, 11)
        Me.Barra1.TabIndex = 4
        '
        'lblMais
        '
        Me.lblMais.AutoSize = True
        Me.lblMais.BackColor = System.Drawing.Color.Transparent
        Me.lblMais.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMais.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMais.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.lblMais.Location = New System.Drawing.Point(302, 32)
        Me.lblMais.Name = "lblMais"
        Me.lblMais.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMais.Size = New System.Drawing.Size(67, 14)
        Me.lblMais.TabIndex = 7
        Me.lblMais.Text = "% para mais"
        '
        'lblMenos
        '
        Me.lblMenos.AutoSize = True
        Me.lblMenos.BackColor = System.Drawing.Color.Transparent
        Me.lblMenos.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMenos.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMenos.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.lblMenos.Location = New System.Drawing.Point(185, 32)
        Me.lblMenos.Name = "lblMenos"
        Me.lblMenos.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMenos.Size = New System.Drawing.Size(77, 14)
        Me.lblMenos.TabIndex = 6
        Me.lblMenos.Text = "% para menos"
        '
        'Chart1
        '
        Me.Chart1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Chart1.Location = New System.Drawing.Point(0, 96)
        Me.Chart1.Name = "Chart1"
        Me.Chart1.Size = New System.Drawing.Size(885, 454)
        Me.Chart1.TabIndex = 21
        Me.Chart1.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(146, Byte), Integer), CType(CType(177, Byte), Integer), CType(CType(197, Byte), Integer))
        Me.PictureBox1.Location = New System.Drawing.Point(0, 95)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(885, 1)
        Me.PictureBox1.TabIndex = 50
        Me.PictureBox1.TabStop = False
        '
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
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(12, 12)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(75, 14)
        Me.Label2.TabIndex = 66
        Me.Label2.Text = "Visualizar em:"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(158, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(59, 14)
        Me.Label1.TabIndex = 67
        Me.Label1.Text = "Tolerância:"
        '
        'frmTendenciasResultado
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(252, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(884, 550)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.botaoExportar)
        Me.Controls.Add(Me.imgLista)
        Me.Controls.Add(Me.imgGrafico)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.cmbToleraMenos)
        Me.Controls.Add(Me.cmbToleraMais)
        Me.Controls.Add(Me.cmbTipo)
        Me.Controls.Add(Me.Barra1)
        Me.Controls.Add(Me.lblMais)
        Me.Controls.Add(Me.lblMenos)
        Me.Controls.Add(Me.Chart1)
        Me.Controls.Add(Me.netControl1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(170, 194)
        Me.MaximizeBox = False
        Me.Name = "frmTendenciasResultado"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Tendências"
        CType(Me.botaoExportar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.menuExportar.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Chart1 As ChartDirector.WinChartViewer
    Friend WithEvents imgLista As Analises.Menu
    Friend WithEvents imgGrafico As Analises.Menu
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
    Private WithEvents Label2 As System.Windows.Forms.Label
    Private WithEvents Label1 As System.Windows.Forms.Label
End Class

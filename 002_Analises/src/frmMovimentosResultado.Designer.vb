Partial Class frmMovimentosResultado
    Inherits System.Windows.Forms.Form 


    'Observação: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmMovimentosResultado))
        Me.ToolTip1 = New ToolTip(components)
        Me.cmbInativos = New TextBox()
        Me.comboFocoMes = New ComboBox()
        Me.cmbTipo = New ComboBox()
        Me.cmbFocoAno1 = New ComboBox()
        Me.botaoExportar = New PictureBox()
        Me.Caixa1Save = New SaveFileDialog()
        Me.Barra1 = New ProgressBar()
        Me.netControl1 = New WebBrowser()
        Me.Label1 = New Label()
        Me.lblInativos0 = New Label()
        Me.lblFoco = New Label()
        Me.Chart1 = New ChartDirector.WinChartViewer()
        Me.Chart2 = New ChartDirector.WinChartViewer()
        Me.PictureBox1 = New PictureBox()
        Me.TableLayoutPanel1 = New TableLayoutPanel()
        Me.PrintDocument1 = New Printing.PrintDocument()
        Me.menuExportar = New ContextMenuStrip(components)
        Me.menuEmail = New ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New ToolStripSeparator()
        Me.menuExcel = New ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New ToolStripSeparator()
        Me.menuGrafico = New ToolStripMenuItem()
        Me.ImprimirListagemToolStripMenuItem = New ToolStripMenuItem()
        Me.Label2 = New Label()
        Me.imgLista = New Analises.Menu()
        Me.imgGrafico = New Analises.Menu()
        CType(Me.botaoExportar, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Chart1, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Chart2, ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.menuExportar.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmbInativos
        '
        Me.cmbInativos.AcceptsReturn = True
        Me.cmbInativos.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.cmbInativos.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.cmbInativos.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbInativos.Location = New System.Drawing.Point(387, 29)
        Me.cmbInativos.MaxLength = 2
        Me.cmbInativos.Name = "cmbInativos"
        Me.cmbInativos.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbInativos.Size = New System.Drawing.Size(29, 20)
        Me.cmbInativos.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.cmbInativos, "Informe o número de meses para ser considerado inativo. Essa informação irá deter" &
                "minar constantes, novos, recuperados ou inativos.")
        '
        'comboFocoMes
        '
        Me.comboFocoMes.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.comboFocoMes.Cursor = System.Windows.Forms.Cursors.Default
        Me.comboFocoMes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboFocoMes.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.comboFocoMes.ForeColor = System.Drawing.SystemColors.WindowText
        Me.comboFocoMes.Items.AddRange(New Object() {"Janeiro", "Fevereiro", "Março", "Abril", "Maio", "Junho", "Julho", "Agosto", "Setembro", "Outubro", "Novembro", "Dezembro"})
        Me.comboFocoMes.Location = New System.Drawing.Point(231, 29)
        Me.comboFocoMes.Name = "comboFocoMes"
        Me.comboFocoMes.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.comboFocoMes.Size = New System.Drawing.Size(73, 21)
        Me.comboFocoMes.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.comboFocoMes, "Altere o mês do foco para análise dos movimentos")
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
        Me.cmbTipo.Size = New System.Drawing.Size(195, 21)
        Me.cmbTipo.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.cmbTipo, "Alterne suas análises entre Valores, Rentabilidade, Quantidades, Litros, Quilos e" &
                " Metros")
        '
        'cmbFocoAno1
        '
        Me.cmbFocoAno1.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.cmbFocoAno1.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbFocoAno1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFocoAno1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmbFocoAno1.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbFocoAno1.Location = New System.Drawing.Point(310, 29)
        Me.cmbFocoAno1.Name = "cmbFocoAno1"
        Me.cmbFocoAno1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbFocoAno1.Size = New System.Drawing.Size(51, 21)
        Me.cmbFocoAno1.TabIndex = 55
        Me.ToolTip1.SetToolTip(Me.cmbFocoAno1, "Altere o mês do foco para análise dos movimentos")
        '
        'botaoExportar
        '
        Me.botaoExportar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.botaoExportar.Image = Global.Analises.My.Resources.Resources.icone_exportar_normal
        Me.botaoExportar.Location = New System.Drawing.Point(840, 5)
        Me.botaoExportar.Name = "botaoExportar"
        Me.botaoExportar.Size = New System.Drawing.Size(32, 26)
        Me.botaoExportar.TabIndex = 57
        Me.botaoExportar.TabStop = False
        Me.ToolTip1.SetToolTip(Me.botaoExportar, "Exportar")
        '
        'Caixa1Save
        '
        Me.Caixa1Save.FileName = "MOVIMENTOS"
        Me.Caixa1Save.Filter = "Planilha do Microsoft Excel 97-2003  (*.xls)|*.xls"
        Me.Caixa1Save.Title = "Exportar arquivo"
        '
        'Barra1
        '
        Me.Barra1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Barra1.Location = New System.Drawing.Point(649, 5)
        Me.Barra1.Name = "Barra1"
        Me.Barra1.Size = New System.Drawing.Size(185, 26)
        Me.Barra1.TabIndex = 9
        '
        'netControl1
        '
        Me.netControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.netControl1.Location = New System.Drawing.Point(0, 98)
        Me.netControl1.Name = "netControl1"
        Me.netControl1.ScriptErrorsSuppressed = True
        Me.netControl1.Size = New System.Drawing.Size(885, 455)
        Me.netControl1.TabIndex = 1
        Me.netControl1.Visible = False
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(422, 32)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(54, 17)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "mês(es)"
        '
        'lblInativos0
        '
        Me.lblInativos0.BackColor = System.Drawing.Color.Transparent
        Me.lblInativos0.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblInativos0.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblInativos0.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.lblInativos0.Location = New System.Drawing.Point(384, 12)
        Me.lblInativos0.Name = "lblInativos0"
        Me.lblInativos0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblInativos0.Size = New System.Drawing.Size(132, 17)
        Me.lblInativos0.TabIndex = 7
        Me.lblInativos0.Text = "Torna-se inativo com:"
        '
        'lblFoco
        '
        Me.lblFoco.BackColor = System.Drawing.Color.Transparent
        Me.lblFoco.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFoco.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFoco.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.lblFoco.Location = New System.Drawing.Point(228, 12)
        Me.lblFoco.Name = "lblFoco"
        Me.lblFoco.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFoco.Size = New System.Drawing.Size(46, 17)
        Me.lblFoco.TabIndex = 8
        Me.lblFoco.Text = "Foco:"
        '
        'Chart1
        '
        Me.Chart1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Chart1.Location = New System.Drawing.Point(3, 230)
        Me.Chart1.Name = "Chart1"
        Me.Chart1.Size = New System.Drawing.Size(879, 222)
        Me.Chart1.TabIndex = 26
        Me.Chart1.TabStop = False
        '
        'Chart2
        '
        Me.Chart2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Chart2.Location = New System.Drawing.Point(3, 3)
        Me.Chart2.Name = "Chart2"
        Me.Chart2.Size = New System.Drawing.Size(879, 221)
        Me.Chart2.TabIndex = 27
        Me.Chart2.TabStop = False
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
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New Windows.Forms.ColumnStyle(Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Chart1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Chart2, 0, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 96)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New Windows.Forms.RowStyle(Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New Windows.Forms.RowStyle(Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(885, 455)
        Me.TableLayoutPanel1.TabIndex = 56
        '
        'menuExportar
        '
        Me.menuExportar.Items.AddRange(New ToolStripItem() {Me.menuEmail, Me.ToolStripMenuItem1, Me.menuExcel, Me.ToolStripMenuItem2, Me.menuGrafico, Me.ImprimirListagemToolStripMenuItem})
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
        'imgLista
        '
        Me.imgLista.BackgroundImageLayout = ImageLayout.Center
        Me.imgLista.ImagemClicked = CType(resources.GetObject("imgLista.ImagemClicked"), Bitmap)
        Me.imgLista.ImagemHover = CType(resources.GetObject("imgLista.ImagemHover"), Bitmap)
        Me.imgLista.ImagemNormal = CType(resources.GetObject("imgLista.ImagemNormal"), Bitmap)
        Me.imgLista.Location = New System.Drawing.Point(161, 65)
        Me.imgLista.Name = "imgLista"
        Me.imgLista.Size = New System.Drawing.Size(139, 31)
        Me.imgLista.TabIndex = 72
        Me.imgLista.Texto = "Listagem"
        '
        'imgGrafico
        '
        Me.imgGrafico.BackgroundImageLayout = ImageLayout.Center
        Me.imgGrafico.Enabled = False
        Me.imgGrafico.ImagemClicked = CType(resources.GetObject("imgGrafico.ImagemClicked"), Bitmap)
        Me.imgGrafico.ImagemHover = CType(resources.GetObject("imgGrafico.ImagemHover"), Bitmap)
        Me.imgGrafico.ImagemNormal = CType(resources.GetObject("imgGrafico.ImagemNormal"), Bitmap)
        Me.imgGrafico.Location = New System.Drawing.Point(12, 65)
        Me.imgGrafico.Name = "imgGrafico"
        Me.imgGrafico.Size = New System.Drawing.Size(139, 31)
        Me.imgGrafico.TabIndex = 71
        Me.imgGrafico.Texto = "Gráfico"
        '
        'frmMovimentosResultado
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(252, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(884, 550)
        Me.Controls.Add(Me.imgLista)
        Me.Controls.Add(Me.imgGrafico)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.botaoExportar)
        Me.Controls.Add(Me.netControl1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.cmbFocoAno1)
        Me.Controls.Add(Me.cmbInativos)
        Me.Controls.Add(Me.comboFocoMes)
        Me.Controls.Add(Me.cmbTipo)
        Me.Controls.Add(Me.Barra1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblInativos0)
        Me.Controls.Add(Me.lblFoco)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(170, 194)
        Me.MaximizeBox = False
        Me.Name = "frmMovimentosResultado"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Movimentos"
        CType(Me.botaoExportar, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Chart1, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Chart2, ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.menuExportar.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Chart1 As ChartDirector.WinChartViewer
    Friend WithEvents Chart2 As ChartDirector.WinChartViewer
    Friend WithEvents PictureBox1 As PictureBox
    Public WithEvents cmbFocoAno1 As ComboBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents PrintDocument1 As Printing.PrintDocument
    Friend WithEvents botaoExportar As PictureBox
    Friend WithEvents menuExportar As ContextMenuStrip
    Friend WithEvents menuEmail As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripSeparator
    Friend WithEvents menuExcel As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As ToolStripSeparator
    Friend WithEvents menuGrafico As ToolStripMenuItem
    Friend WithEvents ImprimirListagemToolStripMenuItem As ToolStripMenuItem
    Private WithEvents Label2 As Label
    Friend WithEvents imgLista As Menu
    Friend WithEvents imgGrafico As Menu

End Class

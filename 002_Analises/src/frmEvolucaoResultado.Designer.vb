<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend Class frmEvolucaoResultado

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.imgGrafico = New Analises.Menu()
        Me.imgLista = New Analises.Menu()
        Me.imgDetalhado = New Analises.Menu()
        Me.cmbTipo = New System.Windows.Forms.ComboBox()
        Me.labelAnalisar = New System.Windows.Forms.Label()
        Me.comboDetalhes = New System.Windows.Forms.ComboBox()
        Me.barraProgresso = New System.Windows.Forms.ProgressBar()
        Me.botaoExportar = New System.Windows.Forms.PictureBox()
        Me.Chart1 = New ChartDirector.WinChartViewer()
        Me.netControl1 = New System.Windows.Forms.WebBrowser()
        Me.gridDetalhes = New System.Windows.Forms.DataGridView()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.menuExportar = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.menuEmail = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripSeparator()
        Me.menuExcel = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.menuGrafico = New System.Windows.Forms.ToolStripMenuItem()
        Me.ImprimirListagemToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.Caixa1Save = New System.Windows.Forms.SaveFileDialog()
        CType(Me.botaoExportar, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gridDetalhes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.menuExportar.SuspendLayout()
        Me.SuspendLayout()
        '
        'imgGrafico, imgLista, imgDetalhado
        '
        Me.imgGrafico.Location = New System.Drawing.Point(12, 12)
        Me.imgGrafico.Name = "imgGrafico"
        Me.imgGrafico.Size = New System.Drawing.Size(139, 31)
        Me.imgGrafico.Texto = "Gráfico"
        Me.imgLista.Location = New System.Drawing.Point(157, 12)
        Me.imgLista.Name = "imgLista"
        Me.imgLista.Size = New System.Drawing.Size(139, 31)
        Me.imgLista.Texto = "Listagem"
        Me.imgDetalhado.Location = New System.Drawing.Point(302, 12)
        Me.imgDetalhado.Name = "imgDetalhado"
        Me.imgDetalhado.Size = New System.Drawing.Size(139, 31)
        Me.imgDetalhado.Texto = "Detalhado"
        '
        'cmbTipo
        '
        Me.cmbTipo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipo.Location = New System.Drawing.Point(460, 17)
        Me.cmbTipo.Name = "cmbTipo"
        Me.cmbTipo.Size = New System.Drawing.Size(140, 21)
        '
        'labelAnalisar, comboDetalhes
        '
        Me.labelAnalisar.AutoSize = True
        Me.labelAnalisar.Location = New System.Drawing.Point(615, 20)
        Me.labelAnalisar.Name = "labelAnalisar"
        Me.labelAnalisar.Text = "Analisar por:"
        Me.labelAnalisar.Visible = False
        Me.comboDetalhes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboDetalhes.Location = New System.Drawing.Point(690, 17)
        Me.comboDetalhes.Name = "comboDetalhes"
        Me.comboDetalhes.Size = New System.Drawing.Size(140, 21)
        Me.comboDetalhes.Visible = False
        '
        'barraProgresso
        '
        Me.barraProgresso.Location = New System.Drawing.Point(460, 45)
        Me.barraProgresso.Name = "barraProgresso"
        Me.barraProgresso.Size = New System.Drawing.Size(200, 8)
        Me.barraProgresso.Visible = False
        '
        'botaoExportar
        '
        Me.botaoExportar.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.botaoExportar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.botaoExportar.Image = Global.Analises.My.Resources.Resources.icone_exportar_normal
        Me.botaoExportar.Location = New System.Drawing.Point(845, 12)
        Me.botaoExportar.Name = "botaoExportar"
        Me.botaoExportar.Size = New System.Drawing.Size(30, 30)
        Me.botaoExportar.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.botaoExportar.TabStop = False
        '
        'Chart1, netControl1, gridDetalhes (same place; one is shown at a time)
        '
        Me.Chart1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Chart1.Location = New System.Drawing.Point(0, 56)
        Me.Chart1.Name = "Chart1"
        Me.Chart1.Size = New System.Drawing.Size(885, 494)
        Me.Chart1.TabStop = False
        Me.netControl1.Anchor = Me.Chart1.Anchor
        Me.netControl1.Location = New System.Drawing.Point(0, 56)
        Me.netControl1.Name = "netControl1"
        Me.netControl1.Size = New System.Drawing.Size(885, 494)
        Me.netControl1.Visible = False
        Me.gridDetalhes.AllowUserToAddRows = False
        Me.gridDetalhes.AllowUserToDeleteRows = False
        Me.gridDetalhes.Anchor = Me.Chart1.Anchor
        Me.gridDetalhes.BackgroundColor = System.Drawing.Color.White
        Me.gridDetalhes.Location = New System.Drawing.Point(0, 56)
        Me.gridDetalhes.Name = "gridDetalhes"
        Me.gridDetalhes.ReadOnly = True
        Me.gridDetalhes.RowHeadersVisible = False
        Me.gridDetalhes.Size = New System.Drawing.Size(885, 494)
        Me.gridDetalhes.Visible = False
        '
        'Label2, PictureBox1 (the divider line under the tabs)
        '
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(196, Byte), Integer), CType(CType(227, Byte), Integer), CType(CType(217, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(0, 53)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(885, 1)
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(0, 0)
        Me.PictureBox1.TabStop = False
        '
        'menuExportar
        '
        Me.menuExportar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuEmail, Me.ToolStripMenuItem1, Me.menuExcel, Me.ToolStripMenuItem2, Me.menuGrafico, Me.ImprimirListagemToolStripMenuItem})
        Me.menuExportar.Name = "menuExportar"
        Me.menuEmail.Text = "Enviar por e-mail"
        Me.menuExcel.Text = "Exportar para Excel"
        Me.menuGrafico.Text = "Imprimir gráfico"
        Me.ImprimirListagemToolStripMenuItem.Text = "Imprimir listagem"
        '
        'Caixa1Save
        '
        Me.Caixa1Save.DefaultExt = "xls"
        Me.Caixa1Save.Filter = "Planilha (*.xls)|*.xls"
        '
        'frmEvolucaoResultado
        '
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(885, 550)
        Me.Controls.Add(Me.imgGrafico)
        Me.Controls.Add(Me.imgLista)
        Me.Controls.Add(Me.imgDetalhado)
        Me.Controls.Add(Me.cmbTipo)
        Me.Controls.Add(Me.labelAnalisar)
        Me.Controls.Add(Me.comboDetalhes)
        Me.Controls.Add(Me.barraProgresso)
        Me.Controls.Add(Me.botaoExportar)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Chart1)
        Me.Controls.Add(Me.netControl1)
        Me.Controls.Add(Me.gridDetalhes)
        Me.Name = "frmEvolucaoResultado"
        Me.Text = "Evolução"
        CType(Me.botaoExportar, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gridDetalhes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.menuExportar.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class

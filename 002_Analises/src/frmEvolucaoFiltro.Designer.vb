<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmEvolucaoFiltro
    Inherits System.Windows.Forms.Form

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
        Me.lblinicial = New System.Windows.Forms.Label()
        Me.dtPeriodoInicial = New System.Windows.Forms.DateTimePicker()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.dtPeriodoFinal = New System.Windows.Forms.DateTimePicker()
        Me.setaPeriodo = New System.Windows.Forms.Label()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnUnidade = New System.Windows.Forms.Button()
        Me.btnEstado = New System.Windows.Forms.Button()
        Me.btnCidade = New System.Windows.Forms.Button()
        Me.btnRegiao = New System.Windows.Forms.Button()
        Me.btnGerente = New System.Windows.Forms.Button()
        Me.btnRepresentante = New System.Windows.Forms.Button()
        Me.btnCanal = New System.Windows.Forms.Button()
        Me.btnSegmento = New System.Windows.Forms.Button()
        Me.btnMarca = New System.Windows.Forms.Button()
        Me.btnLinha = New System.Windows.Forms.Button()
        Me.btnGrupo = New System.Windows.Forms.Button()
        Me.btnSubgrupo = New System.Windows.Forms.Button()
        Me.btnProduto = New System.Windows.Forms.Button()
        Me.btnCliente = New System.Windows.Forms.Button()
        Me.btnCoringa = New System.Windows.Forms.Button()
        Me.txtPesquisa = New System.Windows.Forms.TextBox()
        Me.List1 = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colunaTipo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colunaQuantidade = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colunaValor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.imagemAguarde = New System.Windows.Forms.PictureBox()
        Me.NetControl1 = New System.Windows.Forms.WebBrowser()
        Me.Barra1 = New System.Windows.Forms.ProgressBar()
        Me.botaoGerar = New Analises.BotaoGerar()
        Me.FlowLayoutPanel1.SuspendLayout()
        CType(Me.List1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imagemAguarde, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblinicial, dtPeriodoInicial, Label1, dtPeriodoFinal, setaPeriodo
        '
        Me.lblinicial.AutoSize = True
        Me.lblinicial.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.lblinicial.Location = New System.Drawing.Point(47, 14)
        Me.lblinicial.Text = "Período:"
        Me.dtPeriodoInicial.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtPeriodoInicial.Location = New System.Drawing.Point(50, 32)
        Me.dtPeriodoInicial.Name = "dtPeriodoInicial"
        Me.dtPeriodoInicial.Size = New System.Drawing.Size(103, 20)
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(162, 36)
        Me.Label1.Text = "a"
        Me.dtPeriodoFinal.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtPeriodoFinal.Location = New System.Drawing.Point(184, 32)
        Me.dtPeriodoFinal.Name = "dtPeriodoFinal"
        Me.dtPeriodoFinal.Size = New System.Drawing.Size(103, 20)
        Me.setaPeriodo.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.setaPeriodo.Location = New System.Drawing.Point(5, 8)
        Me.setaPeriodo.Size = New System.Drawing.Size(5, 47)
        '
        'FlowLayoutPanel1 (the dimensions to filter on)
        '
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(14, 63)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(112, 464)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnUnidade)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnEstado)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCidade)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnRegiao)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnGerente)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnRepresentante)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCanal)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnSegmento)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnMarca)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnLinha)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnGrupo)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnSubgrupo)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnProduto)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCliente)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCoringa)
        Me.btnUnidade.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnUnidade.FlatAppearance.BorderSize = 0
        Me.btnUnidade.Margin = New System.Windows.Forms.Padding(0)
        Me.btnUnidade.Name = "btnUnidade"
        Me.btnUnidade.Size = New System.Drawing.Size(112, 30)
        Me.btnEstado.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnEstado.FlatAppearance.BorderSize = 0
        Me.btnEstado.Margin = New System.Windows.Forms.Padding(0)
        Me.btnEstado.Name = "btnEstado"
        Me.btnEstado.Size = New System.Drawing.Size(112, 30)
        Me.btnCidade.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCidade.FlatAppearance.BorderSize = 0
        Me.btnCidade.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCidade.Name = "btnCidade"
        Me.btnCidade.Size = New System.Drawing.Size(112, 30)
        Me.btnRegiao.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRegiao.FlatAppearance.BorderSize = 0
        Me.btnRegiao.Margin = New System.Windows.Forms.Padding(0)
        Me.btnRegiao.Name = "btnRegiao"
        Me.btnRegiao.Size = New System.Drawing.Size(112, 30)
        Me.btnGerente.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnGerente.FlatAppearance.BorderSize = 0
        Me.btnGerente.Margin = New System.Windows.Forms.Padding(0)
        Me.btnGerente.Name = "btnGerente"
        Me.btnGerente.Size = New System.Drawing.Size(112, 30)
        Me.btnRepresentante.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRepresentante.FlatAppearance.BorderSize = 0
        Me.btnRepresentante.Margin = New System.Windows.Forms.Padding(0)
        Me.btnRepresentante.Name = "btnRepresentante"
        Me.btnRepresentante.Size = New System.Drawing.Size(112, 30)
        Me.btnCanal.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCanal.FlatAppearance.BorderSize = 0
        Me.btnCanal.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCanal.Name = "btnCanal"
        Me.btnCanal.Size = New System.Drawing.Size(112, 30)
        Me.btnSegmento.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSegmento.FlatAppearance.BorderSize = 0
        Me.btnSegmento.Margin = New System.Windows.Forms.Padding(0)
        Me.btnSegmento.Name = "btnSegmento"
        Me.btnSegmento.Size = New System.Drawing.Size(112, 30)
        Me.btnMarca.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMarca.FlatAppearance.BorderSize = 0
        Me.btnMarca.Margin = New System.Windows.Forms.Padding(0)
        Me.btnMarca.Name = "btnMarca"
        Me.btnMarca.Size = New System.Drawing.Size(112, 30)
        Me.btnLinha.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnLinha.FlatAppearance.BorderSize = 0
        Me.btnLinha.Margin = New System.Windows.Forms.Padding(0)
        Me.btnLinha.Name = "btnLinha"
        Me.btnLinha.Size = New System.Drawing.Size(112, 30)
        Me.btnGrupo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnGrupo.FlatAppearance.BorderSize = 0
        Me.btnGrupo.Margin = New System.Windows.Forms.Padding(0)
        Me.btnGrupo.Name = "btnGrupo"
        Me.btnGrupo.Size = New System.Drawing.Size(112, 30)
        Me.btnSubgrupo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSubgrupo.FlatAppearance.BorderSize = 0
        Me.btnSubgrupo.Margin = New System.Windows.Forms.Padding(0)
        Me.btnSubgrupo.Name = "btnSubgrupo"
        Me.btnSubgrupo.Size = New System.Drawing.Size(112, 30)
        Me.btnProduto.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnProduto.FlatAppearance.BorderSize = 0
        Me.btnProduto.Margin = New System.Windows.Forms.Padding(0)
        Me.btnProduto.Name = "btnProduto"
        Me.btnProduto.Size = New System.Drawing.Size(112, 30)
        Me.btnCliente.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCliente.FlatAppearance.BorderSize = 0
        Me.btnCliente.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCliente.Name = "btnCliente"
        Me.btnCliente.Size = New System.Drawing.Size(112, 30)
        Me.btnCoringa.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCoringa.FlatAppearance.BorderSize = 0
        Me.btnCoringa.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCoringa.Name = "btnCoringa"
        Me.btnCoringa.Size = New System.Drawing.Size(112, 30)
        '
        'txtPesquisa
        '
        Me.txtPesquisa.Location = New System.Drawing.Point(135, 63)
        Me.txtPesquisa.Name = "txtPesquisa"
        Me.txtPesquisa.Size = New System.Drawing.Size(592, 20)
        '
        'List1
        '
        Me.List1.AllowUserToAddRows = False
        Me.List1.AllowUserToDeleteRows = False
        Me.List1.AllowUserToResizeRows = False
        Me.List1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.List1.AutoGenerateColumns = False
        Me.List1.BackgroundColor = System.Drawing.Color.White
        Me.List1.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.List1.ColumnHeadersVisible = False
        Me.List1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.colunaTipo, Me.colunaQuantidade, Me.colunaValor})
        Me.List1.Location = New System.Drawing.Point(135, 85)
        Me.List1.MultiSelect = False
        Me.List1.Name = "List1"
        Me.List1.ReadOnly = True
        Me.List1.RowHeadersVisible = False
        Me.List1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.List1.Size = New System.Drawing.Size(592, 442)
        Me.Column1.DataPropertyName = "Check"
        Me.Column1.Name = "Column1"
        Me.Column1.Width = 30
        Me.colunaTipo.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colunaTipo.DataPropertyName = "Valor"
        Me.colunaTipo.Name = "colunaTipo"
        Me.colunaQuantidade.DataPropertyName = "Itens"
        Me.colunaQuantidade.HeaderText = "Clientes"
        Me.colunaQuantidade.Name = "colunaQuantidade"
        Me.colunaQuantidade.Width = 70
        Me.colunaValor.DataPropertyName = "Vendas"
        Me.colunaValor.DefaultCellStyle.Format = "C2"
        Me.colunaValor.HeaderText = "Valor total"
        Me.colunaValor.Name = "colunaValor"
        Me.colunaValor.Width = 110
        '
        'imagemAguarde
        '
        Me.imagemAguarde.Image = Global.Analises.My.Resources.wait2
        Me.imagemAguarde.Location = New System.Drawing.Point(155, 105)
        Me.imagemAguarde.Size = New System.Drawing.Size(552, 359)
        Me.imagemAguarde.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.imagemAguarde.Visible = False
        '
        'NetControl1 (the help)
        '
        Me.NetControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NetControl1.Location = New System.Drawing.Point(733, 0)
        Me.NetControl1.Name = "NetControl1"
        Me.NetControl1.Size = New System.Drawing.Size(251, 597)
        '
        'Barra1, botaoGerar
        '
        Me.Barra1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Barra1.Location = New System.Drawing.Point(378, 552)
        Me.Barra1.Size = New System.Drawing.Size(202, 33)
        Me.Barra1.Visible = False
        Me.botaoGerar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.botaoGerar.Location = New System.Drawing.Point(586, 552)
        Me.botaoGerar.Name = "botaoGerar"
        Me.botaoGerar.Size = New System.Drawing.Size(140, 33)
        '
        'frmEvolucaoFiltro
        '
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(251, Byte), Integer), CType(CType(251, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(984, 597)
        Me.Controls.Add(Me.imagemAguarde)
        Me.Controls.Add(Me.lblinicial)
        Me.Controls.Add(Me.dtPeriodoInicial)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.dtPeriodoFinal)
        Me.Controls.Add(Me.setaPeriodo)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Controls.Add(Me.txtPesquisa)
        Me.Controls.Add(Me.List1)
        Me.Controls.Add(Me.NetControl1)
        Me.Controls.Add(Me.Barra1)
        Me.Controls.Add(Me.botaoGerar)
        Me.Name = "frmEvolucaoFiltro"
        Me.Text = "Evolução"
        Me.FlowLayoutPanel1.ResumeLayout(False)
        CType(Me.List1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imagemAguarde, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblinicial As System.Windows.Forms.Label
    Friend WithEvents dtPeriodoInicial As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents dtPeriodoFinal As System.Windows.Forms.DateTimePicker
    Friend WithEvents setaPeriodo As System.Windows.Forms.Label
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents btnUnidade As System.Windows.Forms.Button
    Friend WithEvents btnEstado As System.Windows.Forms.Button
    Friend WithEvents btnCidade As System.Windows.Forms.Button
    Friend WithEvents btnRegiao As System.Windows.Forms.Button
    Friend WithEvents btnGerente As System.Windows.Forms.Button
    Friend WithEvents btnRepresentante As System.Windows.Forms.Button
    Friend WithEvents btnCanal As System.Windows.Forms.Button
    Friend WithEvents btnSegmento As System.Windows.Forms.Button
    Friend WithEvents btnMarca As System.Windows.Forms.Button
    Friend WithEvents btnLinha As System.Windows.Forms.Button
    Friend WithEvents btnGrupo As System.Windows.Forms.Button
    Friend WithEvents btnSubgrupo As System.Windows.Forms.Button
    Friend WithEvents btnProduto As System.Windows.Forms.Button
    Friend WithEvents btnCliente As System.Windows.Forms.Button
    Friend WithEvents btnCoringa As System.Windows.Forms.Button
    Friend WithEvents txtPesquisa As System.Windows.Forms.TextBox
    Friend WithEvents List1 As System.Windows.Forms.DataGridView
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colunaTipo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colunaQuantidade As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colunaValor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents imagemAguarde As System.Windows.Forms.PictureBox
    Friend WithEvents NetControl1 As System.Windows.Forms.WebBrowser
    Friend WithEvents Barra1 As System.Windows.Forms.ProgressBar
    Friend WithEvents botaoGerar As Analises.BotaoGerar
End Class

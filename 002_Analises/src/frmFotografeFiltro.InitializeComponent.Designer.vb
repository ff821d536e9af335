Partial Class frmFotografeFiltro
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnEstado2 = New System.Windows.Forms.Button()
        Me.btnCidade2 = New System.Windows.Forms.Button()
        Me.btnRegiao2 = New System.Windows.Forms.Button()
        Me.btnGerente2 = New System.Windows.Forms.Button()
        Me.btnRepresentante2 = New System.Windows.Forms.Button()
        Me.btnCanal2 = New System.Windows.Forms.Button()
        Me.btnSegmento2 = New System.Windows.Forms.Button()
        Me.btnMarca2 = New System.Windows.Forms.Button()
        Me.btnLinha2 = New System.Windows.Forms.Button()
        Me.btnGrupo2 = New System.Windows.Forms.Button()
        Me.btnProduto2 = New System.Windows.Forms.Button()
        Me.btnCliente2 = New System.Windows.Forms.Button()
        Me.btnCoringa2 = New System.Windows.Forms.Button()
        Me.btnUnidade2 = New System.Windows.Forms.Button()
        Me.btnEstado = New System.Windows.Forms.Button()
        Me.btnCidade = New System.Windows.Forms.Button()
        Me.btnRegiao = New System.Windows.Forms.Button()
        Me.btnGerente = New System.Windows.Forms.Button()
        Me.btnCanal = New System.Windows.Forms.Button()
        Me.btnRepresentante = New System.Windows.Forms.Button()
        Me.btnSegmento = New System.Windows.Forms.Button()
        Me.btnMarca = New System.Windows.Forms.Button()
        Me.btnLinha = New System.Windows.Forms.Button()
        Me.btnGrupo = New System.Windows.Forms.Button()
        Me.btnProduto = New System.Windows.Forms.Button()
        Me.btnCliente = New System.Windows.Forms.Button()
        Me.btnTodos = New System.Windows.Forms.Button()
        Me.btnCoringa = New System.Windows.Forms.Button()
        Me.btnUnidade = New System.Windows.Forms.Button()
        Me.txtPesquisa = New System.Windows.Forms.TextBox()
        Me.Barra1 = New System.Windows.Forms.ProgressBar()
        Me.NetControl1 = New System.Windows.Forms.WebBrowser()
        Me.imgSetaDireita2 = New System.Windows.Forms.Label()
        Me.imgSetaAcima2 = New System.Windows.Forms.Label()
        Me.imgSetaAbaixo1 = New System.Windows.Forms.Label()
        Me.setaTodos = New System.Windows.Forms.Label()
        Me.imgSetaEsquerda1 = New System.Windows.Forms.Label()
        Me.setaPeriodoA = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblAntPeriodo = New System.Windows.Forms.Label()
        Me.lblAtuPeriodo = New System.Windows.Forms.Label()
        Me.dtPeriodoAInicial = New System.Windows.Forms.DateTimePicker()
        Me.dtPeriodoAFinal = New System.Windows.Forms.DateTimePicker()
        Me.dtPeriodoBInicial = New System.Windows.Forms.DateTimePicker()
        Me.dtPeriodoBFinal = New System.Windows.Forms.DateTimePicker()
        Me.btnSubgrupo2 = New System.Windows.Forms.Button()
        Me.btnSubgrupo = New System.Windows.Forms.Button()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.setaPeriodoB = New System.Windows.Forms.Label()
        Me.imagemAguarde = New System.Windows.Forms.PictureBox()
        Me.List1 = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colunaTipo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colunaId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colunaQuantidade = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colunaValor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colCnpj = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.botaoGerar = New Analises.BotaoGerar()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.FlowLayoutPanel2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.Label4 = New System.Windows.Forms.Label()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imagemAguarde, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.List1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.FlowLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnEstado2
        '
        Me.btnEstado2.AutoEllipsis = True
        Me.btnEstado2.BackColor = System.Drawing.Color.White
        Me.btnEstado2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnEstado2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnEstado2.FlatAppearance.BorderSize = 0
        Me.btnEstado2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnEstado2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnEstado2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnEstado2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnEstado2.Location = New System.Drawing.Point(0, 28)
        Me.btnEstado2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnEstado2.Name = "btnEstado2"
        Me.btnEstado2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnEstado2.Size = New System.Drawing.Size(70, 28)
        Me.btnEstado2.TabIndex = 51
        Me.btnEstado2.Text = "Estados"
        Me.btnEstado2.UseVisualStyleBackColor = False
        '
        'btnCidade2
        '
        Me.btnCidade2.AutoEllipsis = True
        Me.btnCidade2.BackColor = System.Drawing.Color.White
        Me.btnCidade2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCidade2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnCidade2.FlatAppearance.BorderSize = 0
        Me.btnCidade2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnCidade2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCidade2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCidade2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnCidade2.Location = New System.Drawing.Point(70, 0)
        Me.btnCidade2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCidade2.Name = "btnCidade2"
        Me.btnCidade2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCidade2.Size = New System.Drawing.Size(70, 28)
        Me.btnCidade2.TabIndex = 50
        Me.btnCidade2.Text = "Cidades"
        Me.btnCidade2.UseVisualStyleBackColor = False
        '
        'btnRegiao2
        '
        Me.btnRegiao2.AutoEllipsis = True
        Me.btnRegiao2.BackColor = System.Drawing.Color.White
        Me.btnRegiao2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnRegiao2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnRegiao2.FlatAppearance.BorderSize = 0
        Me.btnRegiao2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnRegiao2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRegiao2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegiao2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnRegiao2.Location = New System.Drawing.Point(70, 28)
        Me.btnRegiao2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnRegiao2.Name = "btnRegiao2"
        Me.btnRegiao2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnRegiao2.Size = New System.Drawing.Size(70, 28)
        Me.btnRegiao2.TabIndex = 49
        Me.btnRegiao2.Text = "Regiões"
        Me.btnRegiao2.UseVisualStyleBackColor = False
        '
        'btnGerente2
        '
        Me.btnGerente2.AutoEllipsis = True
        Me.btnGerente2.BackColor = System.Drawing.Color.White
        Me.btnGerente2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnGerente2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnGerente2.FlatAppearance.BorderSize = 0
        Me.btnGerente2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnGerente2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnGerente2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGerente2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnGerente2.Location = New System.Drawing.Point(140, 0)
        Me.btnGerente2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnGerente2.Name = "btnGerente2"
        Me.btnGerente2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnGerente2.Size = New System.Drawing.Size(70, 28)
        Me.btnGerente2.TabIndex = 48
        Me.btnGerente2.Text = "Gerentes"
        Me.btnGerente2.UseVisualStyleBackColor = False
        '
        'btnRepresentante2
        '
        Me.btnRepresentante2.AutoEllipsis = True
        Me.btnRepresentante2.BackColor = System.Drawing.Color.White
        Me.btnRepresentante2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnRepresentante2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnRepresentante2.FlatAppearance.BorderSize = 0
        Me.btnRepresentante2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnRepresentante2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRepresentante2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRepresentante2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnRepresentante2.Location = New System.Drawing.Point(140, 28)
        Me.btnRepresentante2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnRepresentante2.Name = "btnRepresentante2"
        Me.btnRepresentante2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnRepresentante2.Size = New System.Drawing.Size(70, 28)
        Me.btnRepresentante2.TabIndex = 47
        Me.btnRepresentante2.Text = "Representantes"
        Me.btnRepresentante2.UseVisualStyleBackColor = False
        '
        'btnCanal2
        '
        Me.btnCanal2.AutoEllipsis = True
        Me.btnCanal2.BackColor = System.Drawing.Color.White
        Me.btnCanal2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCanal2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnCanal2.FlatAppearance.BorderSize = 0
        Me.btnCanal2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnCanal2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCanal2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCanal2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnCanal2.Location = New System.Drawing.Point(210, 0)
        Me.btnCanal2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCanal2.Name = "btnCanal2"
        Me.btnCanal2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCanal2.Size = New System.Drawing.Size(70, 28)
        Me.btnCanal2.TabIndex = 46
        Me.btnCanal2.Text = "Canais"
        Me.btnCanal2.UseVisualStyleBackColor = False
        '
        'btnSegmento2
        '
        Me.btnSegmento2.AutoEllipsis = True
        Me.btnSegmento2.BackColor = System.Drawing.Color.White
        Me.btnSegmento2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSegmento2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnSegmento2.FlatAppearance.BorderSize = 0
        Me.btnSegmento2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnSegmento2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSegmento2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSegmento2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnSegmento2.Location = New System.Drawing.Point(210, 28)
        Me.btnSegmento2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnSegmento2.Name = "btnSegmento2"
        Me.btnSegmento2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSegmento2.Size = New System.Drawing.Size(70, 28)
        Me.btnSegmento2.TabIndex = 45
        Me.btnSegmento2.Text = "Segmentos"
        Me.btnSegmento2.UseVisualStyleBackColor = False
        '
        'btnMarca2
        '
        Me.btnMarca2.AutoEllipsis = True
        Me.btnMarca2.BackColor = System.Drawing.Color.White
        Me.btnMarca2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnMarca2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnMarca2.FlatAppearance.BorderSize = 0
        Me.btnMarca2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnMarca2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMarca2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMarca2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnMarca2.Location = New System.Drawing.Point(280, 0)
        Me.btnMarca2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnMarca2.Name = "btnMarca2"
        Me.btnMarca2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnMarca2.Size = New System.Drawing.Size(70, 28)
        Me.btnMarca2.TabIndex = 44
        Me.btnMarca2.Text = "Marcas"
        Me.btnMarca2.UseVisualStyleBackColor = False
        '
        'btnLinha2
        '
        Me.btnLinha2.AutoEllipsis = True
        Me.btnLinha2.BackColor = System.Drawing.Color.White
        Me.btnLinha2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnLinha2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnLinha2.FlatAppearance.BorderSize = 0
        Me.btnLinha2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnLinha2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnLinha2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLinha2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnLinha2.Location = New System.Drawing.Point(280, 28)
        Me.btnLinha2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnLinha2.Name = "btnLinha2"
        Me.btnLinha2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnLinha2.Size = New System.Drawing.Size(70, 28)
        Me.btnLinha2.TabIndex = 43
        Me.btnLinha2.Text = "Linhas"
        Me.btnLinha2.UseVisualStyleBackColor = False
        '
        'btnGrupo2
        '
        Me.btnGrupo2.AutoEllipsis = True
        Me.btnGrupo2.BackColor = System.Drawing.Color.White
        Me.btnGrupo2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnGrupo2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnGrupo2.FlatAppearance.BorderSize = 0
        Me.btnGrupo2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnGrupo2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnGrupo2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGrupo2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnGrupo2.Location = New System.Drawing.Point(350, 0)
        Me.btnGrupo2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnGrupo2.Name = "btnGrupo2"
        Me.btnGrupo2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnGrupo2.Size = New System.Drawing.Size(70, 28)
        Me.btnGrupo2.TabIndex = 42
        Me.btnGrupo2.Text = "Grupos"
        Me.btnGrupo2.UseVisualStyleBackColor = False
        '
        'btnProduto2
        '
        Me.btnProduto2.AutoEllipsis = True
        Me.btnProduto2.BackColor = System.Drawing.Color.White
        Me.btnProduto2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnProduto2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnProduto2.FlatAppearance.BorderSize = 0
        Me.btnProduto2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnProduto2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnProduto2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnProduto2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnProduto2.Location = New System.Drawing.Point(420, 0)
        Me.btnProduto2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnProduto2.Name = "btnProduto2"
        Me.btnProduto2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnProduto2.Size = New System.Drawing.Size(70, 28)
        Me.btnProduto2.TabIndex = 41
        Me.btnProduto2.Text = "Produtos"
        Me.btnProduto2.UseVisualStyleBackColor = False
        '
        'btnCliente2
        '
        Me.btnCliente2.AutoEllipsis = True
        Me.btnCliente2.BackColor = System.Drawing.Color.White
        Me.btnCliente2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCliente2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnCliente2.FlatAppearance.BorderSize = 0
        Me.btnCliente2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnCliente2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCliente2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCliente2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnCliente2.Location = New System.Drawing.Point(420, 28)
        Me.btnCliente2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCliente2.Name = "btnCliente2"
        Me.btnCliente2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCliente2.Size = New System.Drawing.Size(70, 28)
        Me.btnCliente2.TabIndex = 40
        Me.btnCliente2.Text = "Clientes"
        Me.btnCliente2.UseVisualStyleBackColor = False
        '
        'btnCoringa2
        '
        Me.btnCoringa2.AutoEllipsis = True
        Me.btnCoringa2.BackColor = System.Drawing.Color.White
        Me.btnCoringa2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCoringa2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnCoringa2.FlatAppearance.BorderSize = 0
        Me.btnCoringa2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnCoringa2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCoringa2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCoringa2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnCoringa2.Location = New System.Drawing.Point(490, 0)
        Me.btnCoringa2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCoringa2.Name = "btnCoringa2"
        Me.btnCoringa2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCoringa2.Size = New System.Drawing.Size(70, 28)
        Me.btnCoringa2.TabIndex = 39
        Me.btnCoringa2.Text = "Coringas"
        Me.btnCoringa2.UseVisualStyleBackColor = False
        '
        'btnUnidade2
        '
        Me.btnUnidade2.AutoEllipsis = True
        Me.btnUnidade2.BackColor = System.Drawing.Color.White
        Me.btnUnidade2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnUnidade2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnUnidade2.FlatAppearance.BorderSize = 0
        Me.btnUnidade2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnUnidade2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnUnidade2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUnidade2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnUnidade2.Location = New System.Drawing.Point(0, 0)
        Me.btnUnidade2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnUnidade2.Name = "btnUnidade2"
        Me.btnUnidade2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnUnidade2.Size = New System.Drawing.Size(70, 28)
        Me.btnUnidade2.TabIndex = 38
        Me.btnUnidade2.Text = "Filiais"
        Me.btnUnidade2.UseVisualStyleBackColor = False
        '
        'btnEstado
        '
        Me.btnEstado.BackColor = System.Drawing.Color.White
        Me.btnEstado.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnEstado.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnEstado.FlatAppearance.BorderSize = 0
        Me.btnEstado.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnEstado.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnEstado.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnEstado.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnEstado.Location = New System.Drawing.Point(1, 29)
        Me.btnEstado.Margin = New System.Windows.Forms.Padding(0)
        Me.btnEstado.Name = "btnEstado"
        Me.btnEstado.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnEstado.Size = New System.Drawing.Size(110, 28)
        Me.btnEstado.TabIndex = 37
        Me.btnEstado.Text = "Estados"
        Me.btnEstado.UseVisualStyleBackColor = False
        '
        'btnCidade
        '
        Me.btnCidade.BackColor = System.Drawing.Color.White
        Me.btnCidade.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCidade.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnCidade.FlatAppearance.BorderSize = 0
        Me.btnCidade.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnCidade.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCidade.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCidade.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnCidade.Location = New System.Drawing.Point(1, 57)
        Me.btnCidade.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCidade.Name = "btnCidade"
        Me.btnCidade.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCidade.Size = New System.Drawing.Size(110, 28)
        Me.btnCidade.TabIndex = 36
        Me.btnCidade.Text = "Cidades"
        Me.btnCidade.UseVisualStyleBackColor = False
        '
        'btnRegiao
        '
        Me.btnRegiao.BackColor = System.Drawing.Color.White
        Me.btnRegiao.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnRegiao.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnRegiao.FlatAppearance.BorderSize = 0
        Me.btnRegiao.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnRegiao.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRegiao.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRegiao.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnRegiao.Location = New System.Drawing.Point(1, 85)
        Me.btnRegiao.Margin = New System.Windows.Forms.Padding(0)
        Me.btnRegiao.Name = "btnRegiao"
        Me.btnRegiao.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnRegiao.Size = New System.Drawing.Size(110, 28)
        Me.btnRegiao.TabIndex = 35
        Me.btnRegiao.Text = "Regiões"
        Me.btnRegiao.UseVisualStyleBackColor = False
        '
        'btnGerente
        '
        Me.btnGerente.BackColor = System.Drawing.Color.White
        Me.btnGerente.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnGerente.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnGerente.FlatAppearance.BorderSize = 0
        Me.btnGerente.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnGerente.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnGerente.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGerente.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnGerente.Location = New System.Drawing.Point(1, 113)
        Me.btnGerente.Margin = New System.Windows.Forms.Padding(0)
        Me.btnGerente.Name = "btnGerente"
        Me.btnGerente.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnGerente.Size = New System.Drawing.Size(110, 28)
        Me.btnGerente.TabIndex = 34
        Me.btnGerente.Text = "Gerentes"
        Me.btnGerente.UseVisualStyleBackColor = False
        '
        'btnCanal
        '
        Me.btnCanal.BackColor = System.Drawing.Color.White
        Me.btnCanal.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCanal.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnCanal.FlatAppearance.BorderSize = 0
        Me.btnCanal.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnCanal.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCanal.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCanal.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnCanal.Location = New System.Drawing.Point(1, 169)
        Me.btnCanal.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCanal.Name = "btnCanal"
        Me.btnCanal.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCanal.Size = New System.Drawing.Size(110, 28)
        Me.btnCanal.TabIndex = 33
        Me.btnCanal.Text = "Canais"
        Me.btnCanal.UseVisualStyleBackColor = False
        '
        'btnRepresentante
        '
        Me.btnRepresentante.BackColor = System.Drawing.Color.White
        Me.btnRepresentante.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnRepresentante.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnRepresentante.FlatAppearance.BorderSize = 0
        Me.btnRepresentante.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnRepresentante.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnRepresentante.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRepresentante.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnRepresentante.Location = New System.Drawing.Point(1, 141)
        Me.btnRepresentante.Margin = New System.Windows.Forms.Padding(0)
        Me.btnRepresentante.Name = "btnRepresentante"
        Me.btnRepresentante.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnRepresentante.Size = New System.Drawing.Size(110, 28)
        Me.btnRepresentante.TabIndex = 32
        Me.btnRepresentante.Text = "Representantes"
        Me.btnRepresentante.UseVisualStyleBackColor = False
        '
        'btnSegmento
        '
        Me.btnSegmento.BackColor = System.Drawing.Color.White
        Me.btnSegmento.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSegmento.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnSegmento.FlatAppearance.BorderSize = 0
        Me.btnSegmento.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnSegmento.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSegmento.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSegmento.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnSegmento.Location = New System.Drawing.Point(1, 197)
        Me.btnSegmento.Margin = New System.Windows.Forms.Padding(0)
        Me.btnSegmento.Name = "btnSegmento"
        Me.btnSegmento.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSegmento.Size = New System.Drawing.Size(110, 28)
        Me.btnSegmento.TabIndex = 31
        Me.btnSegmento.Text = "Segmentos"
        Me.btnSegmento.UseVisualStyleBackColor = False
        '
        'btnMarca
        '
        Me.btnMarca.BackColor = System.Drawing.Color.White
        Me.btnMarca.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnMarca.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnMarca.FlatAppearance.BorderSize = 0
        Me.btnMarca.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnMarca.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnMarca.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMarca.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnMarca.Location = New System.Drawing.Point(1, 225)
        Me.btnMarca.Margin = New System.Windows.Forms.Padding(0)
        Me.btnMarca.Name = "btnMarca"
        Me.btnMarca.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnMarca.Size = New System.Drawing.Size(110, 28)
        Me.btnMarca.TabIndex = 30
        Me.btnMarca.Text = "Marcas"
        Me.btnMarca.UseVisualStyleBackColor = False
        '
        'btnLinha
        '
        Me.btnLinha.BackColor = System.Drawing.Color.White
        Me.btnLinha.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnLinha.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnLinha.FlatAppearance.BorderSize = 0
        Me.btnLinha.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnLinha.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnLinha.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLinha.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnLinha.Location = New System.Drawing.Point(1, 253)
        Me.btnLinha.Margin = New System.Windows.Forms.Padding(0)
        Me.btnLinha.Name = "btnLinha"
        Me.btnLinha.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnLinha.Size = New System.Drawing.Size(110, 28)
        Me.btnLinha.TabIndex = 29
        Me.btnLinha.Text = "Linhas"
        Me.btnLinha.UseVisualStyleBackColor = False
        '
        'btnGrupo
        '
        Me.btnGrupo.BackColor = System.Drawing.Color.White
        Me.btnGrupo.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnGrupo.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnGrupo.FlatAppearance.BorderSize = 0
        Me.btnGrupo.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnGrupo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnGrupo.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnGrupo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnGrupo.Location = New System.Drawing.Point(1, 281)
        Me.btnGrupo.Margin = New System.Windows.Forms.Padding(0)
        Me.btnGrupo.Name = "btnGrupo"
        Me.btnGrupo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnGrupo.Size = New System.Drawing.Size(110, 28)
        Me.btnGrupo.TabIndex = 28
        Me.btnGrupo.Text = "Grupo"
        Me.btnGrupo.UseVisualStyleBackColor = False
        '
        'btnProduto
        '
        Me.btnProduto.BackColor = System.Drawing.Color.White
        Me.btnProduto.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnProduto.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnProduto.FlatAppearance.BorderSize = 0
        Me.btnProduto.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnProduto.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnProduto.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnProduto.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnProduto.Location = New System.Drawing.Point(1, 337)
        Me.btnProduto.Margin = New System.Windows.Forms.Padding(0)
        Me.btnProduto.Name = "btnProduto"
        Me.btnProduto.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnProduto.Size = New System.Drawing.Size(110, 28)
        Me.btnProduto.TabIndex = 27
        Me.btnProduto.Text = "Produtos"
        Me.btnProduto.UseVisualStyleBackColor = False
        '
        'btnCliente
        '
        Me.btnCliente.BackColor = System.Drawing.Color.White
        Me.btnCliente.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCliente.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnCliente.FlatAppearance.BorderSize = 0
        Me.btnCliente.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnCliente.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCliente.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCliente.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnCliente.Location = New System.Drawing.Point(1, 365)
        Me.btnCliente.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCliente.Name = "btnCliente"
        Me.btnCliente.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCliente.Size = New System.Drawing.Size(110, 28)
        Me.btnCliente.TabIndex = 26
        Me.btnCliente.Text = "Clientes"
        Me.btnCliente.UseVisualStyleBackColor = False
        '
        'btnTodos
        '
        Me.btnTodos.BackColor = System.Drawing.Color.White
        Me.btnTodos.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnTodos.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnTodos.FlatAppearance.BorderSize = 0
        Me.btnTodos.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnTodos.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnTodos.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTodos.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnTodos.Location = New System.Drawing.Point(1, 422)
        Me.btnTodos.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.btnTodos.Name = "btnTodos"
        Me.btnTodos.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnTodos.Size = New System.Drawing.Size(110, 41)
        Me.btnTodos.TabIndex = 25
        Me.btnTodos.Text = "Entre si"
        Me.btnTodos.UseVisualStyleBackColor = False
        '
        'btnCoringa
        '
        Me.btnCoringa.BackColor = System.Drawing.Color.White
        Me.btnCoringa.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCoringa.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnCoringa.FlatAppearance.BorderSize = 0
        Me.btnCoringa.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnCoringa.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnCoringa.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCoringa.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnCoringa.Location = New System.Drawing.Point(1, 393)
        Me.btnCoringa.Margin = New System.Windows.Forms.Padding(0)
        Me.btnCoringa.Name = "btnCoringa"
        Me.btnCoringa.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCoringa.Size = New System.Drawing.Size(110, 28)
        Me.btnCoringa.TabIndex = 24
        Me.btnCoringa.Text = "Coringa"
        Me.btnCoringa.UseVisualStyleBackColor = False
        '
        'btnUnidade
        '
        Me.btnUnidade.BackColor = System.Drawing.Color.White
        Me.btnUnidade.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnUnidade.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnUnidade.FlatAppearance.BorderSize = 0
        Me.btnUnidade.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnUnidade.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnUnidade.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnUnidade.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnUnidade.Location = New System.Drawing.Point(1, 1)
        Me.btnUnidade.Margin = New System.Windows.Forms.Padding(0)
        Me.btnUnidade.Name = "btnUnidade"
        Me.btnUnidade.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnUnidade.Size = New System.Drawing.Size(110, 28)
        Me.btnUnidade.TabIndex = 23
        Me.btnUnidade.Text = "Filiais"
        Me.btnUnidade.UseVisualStyleBackColor = False
        '
        'txtPesquisa
        '
        Me.txtPesquisa.AcceptsReturn = True
        Me.txtPesquisa.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPesquisa.BackColor = System.Drawing.SystemColors.Window
        Me.txtPesquisa.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPesquisa.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPesquisa.Enabled = False
        Me.txtPesquisa.ForeColor = System.Drawing.Color.Black
        Me.txtPesquisa.Location = New System.Drawing.Point(135, 63)
        Me.txtPesquisa.MaxLength = 0
        Me.txtPesquisa.Name = "txtPesquisa"
        Me.txtPesquisa.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPesquisa.Size = New System.Drawing.Size(592, 20)
        Me.txtPesquisa.TabIndex = 4
        '
        'Barra1
        '
        Me.Barra1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Barra1.Location = New System.Drawing.Point(422, 552)
        Me.Barra1.Name = "Barra1"
        Me.Barra1.Size = New System.Drawing.Size(159, 33)
        Me.Barra1.TabIndex = 0
        '
        'NetControl1
        '
        Me.NetControl1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.NetControl1.Location = New System.Drawing.Point(733, 0)
        Me.NetControl1.Name = "NetControl1"
        Me.NetControl1.ScriptErrorsSuppressed = True
        Me.NetControl1.Size = New System.Drawing.Size(251, 597)
        Me.NetControl1.TabIndex = 22
        '
        'imgSetaDireita2
        '
        Me.imgSetaDireita2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.imgSetaDireita2.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(144, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.imgSetaDireita2.Cursor = System.Windows.Forms.Cursors.Default
        Me.imgSetaDireita2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.imgSetaDireita2.Location = New System.Drawing.Point(613, 552)
        Me.imgSetaDireita2.Name = "imgSetaDireita2"
        Me.imgSetaDireita2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.imgSetaDireita2.Size = New System.Drawing.Size(5, 33)
        Me.imgSetaDireita2.TabIndex = 17
        '
        'imgSetaAcima2
        '
        Me.imgSetaAcima2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.imgSetaAcima2.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.imgSetaAcima2.Cursor = System.Windows.Forms.Cursors.Default
        Me.imgSetaAcima2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.imgSetaAcima2.Location = New System.Drawing.Point(129, 480)
        Me.imgSetaAcima2.Name = "imgSetaAcima2"
        Me.imgSetaAcima2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.imgSetaAcima2.Size = New System.Drawing.Size(5, 58)
        Me.imgSetaAcima2.TabIndex = 16
        '
        'imgSetaAbaixo1
        '
        Me.imgSetaAbaixo1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.imgSetaAbaixo1.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.imgSetaAbaixo1.Cursor = System.Windows.Forms.Cursors.Default
        Me.imgSetaAbaixo1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.imgSetaAbaixo1.Location = New System.Drawing.Point(129, 63)
        Me.imgSetaAbaixo1.Name = "imgSetaAbaixo1"
        Me.imgSetaAbaixo1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.imgSetaAbaixo1.Size = New System.Drawing.Size(5, 415)
        Me.imgSetaAbaixo1.TabIndex = 15
        '
        'setaTodos
        '
        Me.setaTodos.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.setaTodos.Cursor = System.Windows.Forms.Cursors.Default
        Me.setaTodos.ForeColor = System.Drawing.SystemColors.ControlText
        Me.setaTodos.Location = New System.Drawing.Point(9, 423)
        Me.setaTodos.Name = "setaTodos"
        Me.setaTodos.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.setaTodos.Size = New System.Drawing.Size(5, 41)
        Me.setaTodos.TabIndex = 14
        '
        'imgSetaEsquerda1
        '
        Me.imgSetaEsquerda1.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.imgSetaEsquerda1.Cursor = System.Windows.Forms.Cursors.Default
        Me.imgSetaEsquerda1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.imgSetaEsquerda1.Location = New System.Drawing.Point(9, 63)
        Me.imgSetaEsquerda1.Name = "imgSetaEsquerda1"
        Me.imgSetaEsquerda1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.imgSetaEsquerda1.Size = New System.Drawing.Size(5, 360)
        Me.imgSetaEsquerda1.TabIndex = 13
        '
        'setaPeriodoA
        '
        Me.setaPeriodoA.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.setaPeriodoA.Cursor = System.Windows.Forms.Cursors.Default
        Me.setaPeriodoA.ForeColor = System.Drawing.SystemColors.ControlText
        Me.setaPeriodoA.Location = New System.Drawing.Point(9, 12)
        Me.setaPeriodoA.Name = "setaPeriodoA"
        Me.setaPeriodoA.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.setaPeriodoA.Size = New System.Drawing.Size(5, 44)
        Me.setaPeriodoA.TabIndex = 12
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.Label2.Location = New System.Drawing.Point(418, 33)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(13, 14)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "a"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(144, 33)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(13, 14)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "a"
        '
        'lblAntPeriodo
        '
        Me.lblAntPeriodo.AutoSize = True
        Me.lblAntPeriodo.BackColor = System.Drawing.Color.Transparent
        Me.lblAntPeriodo.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblAntPeriodo.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAntPeriodo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.lblAntPeriodo.Location = New System.Drawing.Point(320, 12)
        Me.lblAntPeriodo.Name = "lblAntPeriodo"
        Me.lblAntPeriodo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblAntPeriodo.Size = New System.Drawing.Size(56, 14)
        Me.lblAntPeriodo.TabIndex = 3
        Me.lblAntPeriodo.Text = "Período B:"
        '
        'lblAtuPeriodo
        '
        Me.lblAtuPeriodo.AutoSize = True
        Me.lblAtuPeriodo.BackColor = System.Drawing.Color.Transparent
        Me.lblAtuPeriodo.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblAtuPeriodo.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAtuPeriodo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(83, Byte), Integer), CType(CType(98, Byte), Integer))
        Me.lblAtuPeriodo.Location = New System.Drawing.Point(46, 12)
        Me.lblAtuPeriodo.Name = "lblAtuPeriodo"
        Me.lblAtuPeriodo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblAtuPeriodo.Size = New System.Drawing.Size(56, 14)
        Me.lblAtuPeriodo.TabIndex = 2
        Me.lblAtuPeriodo.Text = "Período A:"
        '
        'dtPeriodoAInicial
        '
        Me.dtPeriodoAInicial.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtPeriodoAInicial.Location = New System.Drawing.Point(49, 30)
        Me.dtPeriodoAInicial.Name = "dtPeriodoAInicial"
        Me.dtPeriodoAInicial.Size = New System.Drawing.Size(89, 20)
        Me.dtPeriodoAInicial.TabIndex = 63
        '
        'dtPeriodoAFinal
        '
        Me.dtPeriodoAFinal.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtPeriodoAFinal.Location = New System.Drawing.Point(163, 30)
        Me.dtPeriodoAFinal.Name = "dtPeriodoAFinal"
        Me.dtPeriodoAFinal.Size = New System.Drawing.Size(89, 20)
        Me.dtPeriodoAFinal.TabIndex = 64
        '
        'dtPeriodoBInicial
        '
        Me.dtPeriodoBInicial.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtPeriodoBInicial.Location = New System.Drawing.Point(323, 30)
        Me.dtPeriodoBInicial.Name = "dtPeriodoBInicial"
        Me.dtPeriodoBInicial.Size = New System.Drawing.Size(89, 20)
        Me.dtPeriodoBInicial.TabIndex = 65
        '
        'dtPeriodoBFinal
        '
        Me.dtPeriodoBFinal.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtPeriodoBFinal.Location = New System.Drawing.Point(437, 30)
        Me.dtPeriodoBFinal.Name = "dtPeriodoBFinal"
        Me.dtPeriodoBFinal.Size = New System.Drawing.Size(89, 20)
        Me.dtPeriodoBFinal.TabIndex = 66
        '
        'btnSubgrupo2
        '
        Me.btnSubgrupo2.AutoEllipsis = True
        Me.btnSubgrupo2.BackColor = System.Drawing.Color.White
        Me.btnSubgrupo2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSubgrupo2.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnSubgrupo2.FlatAppearance.BorderSize = 0
        Me.btnSubgrupo2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnSubgrupo2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSubgrupo2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSubgrupo2.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnSubgrupo2.Location = New System.Drawing.Point(350, 28)
        Me.btnSubgrupo2.Margin = New System.Windows.Forms.Padding(0)
        Me.btnSubgrupo2.Name = "btnSubgrupo2"
        Me.btnSubgrupo2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSubgrupo2.Size = New System.Drawing.Size(70, 28)
        Me.btnSubgrupo2.TabIndex = 69
        Me.btnSubgrupo2.Text = "Subgrupos"
        Me.btnSubgrupo2.UseVisualStyleBackColor = False
        '
        'btnSubgrupo
        '
        Me.btnSubgrupo.BackColor = System.Drawing.Color.White
        Me.btnSubgrupo.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnSubgrupo.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.btnSubgrupo.FlatAppearance.BorderSize = 0
        Me.btnSubgrupo.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(CType(CType(194, Byte), Integer), CType(CType(214, Byte), Integer), CType(CType(228, Byte), Integer))
        Me.btnSubgrupo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnSubgrupo.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSubgrupo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.btnSubgrupo.Location = New System.Drawing.Point(1, 309)
        Me.btnSubgrupo.Margin = New System.Windows.Forms.Padding(0)
        Me.btnSubgrupo.Name = "btnSubgrupo"
        Me.btnSubgrupo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnSubgrupo.Size = New System.Drawing.Size(110, 28)
        Me.btnSubgrupo.TabIndex = 70
        Me.btnSubgrupo.Text = "Subgrupo"
        Me.btnSubgrupo.UseVisualStyleBackColor = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = Global.Analises.My.Resources.Resources.icone_calendario_b
        Me.PictureBox2.Location = New System.Drawing.Point(294, 20)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(20, 20)
        Me.PictureBox2.TabIndex = 73
        Me.PictureBox2.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = Global.Analises.My.Resources.Resources.icone_calendario_a
        Me.PictureBox1.Location = New System.Drawing.Point(20, 20)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(20, 20)
        Me.PictureBox1.TabIndex = 72
        Me.PictureBox1.TabStop = False
        '
        'setaPeriodoB
        '
        Me.setaPeriodoB.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.setaPeriodoB.Cursor = System.Windows.Forms.Cursors.Default
        Me.setaPeriodoB.ForeColor = System.Drawing.SystemColors.ControlText
        Me.setaPeriodoB.Location = New System.Drawing.Point(283, 12)
        Me.setaPeriodoB.Name = "setaPeriodoB"
        Me.setaPeriodoB.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.setaPeriodoB.Size = New System.Drawing.Size(5, 44)
        Me.setaPeriodoB.TabIndex = 74
        '
        'imagemAguarde
        '
        Me.imagemAguarde.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.imagemAguarde.Image = Global.Analises.My.Resources.Resources.wait2
        Me.imagemAguarde.Location = New System.Drawing.Point(155, 105)
        Me.imagemAguarde.Name = "imagemAguarde"
        Me.imagemAguarde.Size = New System.Drawing.Size(552, 359)
        Me.imagemAguarde.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.imagemAguarde.TabIndex = 80
        Me.imagemAguarde.TabStop = False
        Me.imagemAguarde.Visible = False
        '
        'List1
        '
        Me.List1.AllowUserToAddRows = False
        Me.List1.AllowUserToDeleteRows = False
        Me.List1.AllowUserToResizeColumns = False
        Me.List1.AllowUserToResizeRows = False
        Me.List1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.List1.BackgroundColor = System.Drawing.Color.White
        Me.List1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.List1.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None
        Me.List1.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(110, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(110, Byte), Integer))
        DataGridViewCellStyle1.Padding = New System.Windows.Forms.Padding(0, 4, 0, 4)
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.List1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.List1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.List1.ColumnHeadersVisible = False
        Me.List1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.colunaTipo, Me.colunaId, Me.colunaQuantidade, Me.colunaValor, Me.colCnpj})
        Me.List1.EnableHeadersVisualStyles = False
        Me.List1.Location = New System.Drawing.Point(135, 85)
        Me.List1.MultiSelect = False
        Me.List1.Name = "List1"
        Me.List1.ReadOnly = True
        Me.List1.RowHeadersVisible = False
        Me.List1.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.List1.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.List1.RowTemplate.Height = 23
        Me.List1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.List1.Size = New System.Drawing.Size(592, 393)
        Me.List1.TabIndex = 81
        '
        'Column1
        '
        Me.Column1.DataPropertyName = "Check"
        Me.Column1.HeaderText = ""
        Me.Column1.Name = "Column1"
        Me.Column1.ReadOnly = True
        Me.Column1.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic
        Me.Column1.Width = 30
        '
        'colunaTipo
        '
        Me.colunaTipo.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colunaTipo.DataPropertyName = "Valor"
        Me.colunaTipo.HeaderText = "Tipo"
        Me.colunaTipo.Name = "colunaTipo"
        Me.colunaTipo.ReadOnly = True
        Me.colunaTipo.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'colunaId
        '
        Me.colunaId.DataPropertyName = "ID"
        Me.colunaId.HeaderText = "Id"
        Me.colunaId.Name = "colunaId"
        Me.colunaId.ReadOnly = True
        Me.colunaId.Visible = False
        '
        'colunaQuantidade
        '
        Me.colunaQuantidade.DataPropertyName = "Itens"
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(110, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(110, Byte), Integer))
        DataGridViewCellStyle2.Format = "N0"
        DataGridViewCellStyle2.NullValue = Nothing
        Me.colunaQuantidade.DefaultCellStyle = DataGridViewCellStyle2
        Me.colunaQuantidade.HeaderText = "Clientes"
        Me.colunaQuantidade.Name = "colunaQuantidade"
        Me.colunaQuantidade.ReadOnly = True
        Me.colunaQuantidade.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colunaQuantidade.Width = 90
        '
        'colunaValor
        '
        Me.colunaValor.DataPropertyName = "Vendas"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Green
        DataGridViewCellStyle3.Format = "C2"
        DataGridViewCellStyle3.NullValue = Nothing
        Me.colunaValor.DefaultCellStyle = DataGridViewCellStyle3
        Me.colunaValor.HeaderText = "Valor total"
        Me.colunaValor.Name = "colunaValor"
        Me.colunaValor.ReadOnly = True
        Me.colunaValor.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.colunaValor.Width = 120
        '
        'colCnpj
        '
        Me.colCnpj.DataPropertyName = "Cnpj"
        Me.colCnpj.HeaderText = "Cnpj"
        Me.colCnpj.Name = "colCnpj"
        Me.colCnpj.ReadOnly = True
        Me.colCnpj.Visible = False
        '
        'Label3
        '
        Me.Label3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.BackColor = System.Drawing.Color.FromArgb(CType(CType(236, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(241, Byte), Integer))
        Me.Label3.Location = New System.Drawing.Point(732, 0)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(1, 597)
        Me.Label3.TabIndex = 82
        '
        'botaoGerar
        '
        Me.botaoGerar.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.botaoGerar.Ativo = True
        Me.botaoGerar.Location = New System.Drawing.Point(587, 552)
        Me.botaoGerar.Name = "botaoGerar"
        Me.botaoGerar.Size = New System.Drawing.Size(140, 33)
        Me.botaoGerar.TabIndex = 83
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.AutoSize = True
        Me.FlowLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.FlowLayoutPanel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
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
        Me.FlowLayoutPanel1.Controls.Add(Me.btnTodos)
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(14, 63)
        Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
        Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
        Me.FlowLayoutPanel1.Padding = New System.Windows.Forms.Padding(1)
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(112, 464)
        Me.FlowLayoutPanel1.TabIndex = 84
        '
        'FlowLayoutPanel2
        '
        Me.FlowLayoutPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnUnidade2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnEstado2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnCidade2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnRegiao2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnGerente2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnRepresentante2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnCanal2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnSegmento2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnMarca2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnLinha2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnGrupo2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnSubgrupo2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnProduto2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnCliente2)
        Me.FlowLayoutPanel2.Controls.Add(Me.btnCoringa2)
        Me.FlowLayoutPanel2.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.FlowLayoutPanel2.Location = New System.Drawing.Point(135, 481)
        Me.FlowLayoutPanel2.Name = "FlowLayoutPanel2"
        Me.FlowLayoutPanel2.Size = New System.Drawing.Size(592, 56)
        Me.FlowLayoutPanel2.TabIndex = 85
        '
        'Label4
        '
        Me.Label4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label4.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(244, Byte), Integer))
        Me.Label4.Location = New System.Drawing.Point(134, 480)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(594, 58)
        Me.Label4.TabIndex = 86
        '
        'frmFotografeFiltro
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(252, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(984, 597)
        Me.Controls.Add(Me.FlowLayoutPanel2)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Controls.Add(Me.botaoGerar)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.imagemAguarde)
        Me.Controls.Add(Me.List1)
        Me.Controls.Add(Me.setaPeriodoB)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.dtPeriodoBFinal)
        Me.Controls.Add(Me.dtPeriodoBInicial)
        Me.Controls.Add(Me.dtPeriodoAFinal)
        Me.Controls.Add(Me.dtPeriodoAInicial)
        Me.Controls.Add(Me.txtPesquisa)
        Me.Controls.Add(Me.Barra1)
        Me.Controls.Add(Me.NetControl1)
        Me.Controls.Add(Me.imgSetaDireita2)
        Me.Controls.Add(Me.imgSetaAcima2)
        Me.Controls.Add(Me.imgSetaAbaixo1)
        Me.Controls.Add(Me.setaTodos)
        Me.Controls.Add(Me.imgSetaEsquerda1)
        Me.Controls.Add(Me.setaPeriodoA)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblAntPeriodo)
        Me.Controls.Add(Me.lblAtuPeriodo)
        Me.Controls.Add(Me.Label4)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Location = New System.Drawing.Point(170, 193)
        Me.MaximizeBox = False
        Me.Name = "frmFotografeFiltro"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Fotografe"
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imagemAguarde, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.List1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.FlowLayoutPanel2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class

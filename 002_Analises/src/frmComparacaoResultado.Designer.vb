<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmComparacaoResultado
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
        Me.imgGrafico = New Analises.Menu()
        Me.imgLista = New Analises.Menu()
        Me.cmbTipo = New System.Windows.Forms.ComboBox()
        Me.Chart1 = New ChartDirector.WinChartViewer()
        Me.netControl1 = New System.Windows.Forms.WebBrowser()
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'imgGrafico
        '
        Me.imgGrafico.Location = New System.Drawing.Point(12, 12)
        Me.imgGrafico.Name = "imgGrafico"
        Me.imgGrafico.Size = New System.Drawing.Size(139, 31)
        Me.imgGrafico.Texto = "Gráfico"
        '
        'imgLista
        '
        Me.imgLista.Location = New System.Drawing.Point(157, 12)
        Me.imgLista.Name = "imgLista"
        Me.imgLista.Size = New System.Drawing.Size(139, 31)
        Me.imgLista.Texto = "Listagem"
        '
        'cmbTipo
        '
        Me.cmbTipo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTipo.Location = New System.Drawing.Point(320, 17)
        Me.cmbTipo.Name = "cmbTipo"
        Me.cmbTipo.Size = New System.Drawing.Size(160, 21)
        '
        'Chart1
        '
        Me.Chart1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Chart1.Location = New System.Drawing.Point(0, 50)
        Me.Chart1.Name = "Chart1"
        Me.Chart1.Size = New System.Drawing.Size(885, 500)
        Me.Chart1.TabStop = False
        '
        'netControl1
        '
        Me.netControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.netControl1.Location = New System.Drawing.Point(0, 50)
        Me.netControl1.Name = "netControl1"
        Me.netControl1.Size = New System.Drawing.Size(885, 500)
        Me.netControl1.Visible = False
        '
        'frmComparacaoResultado
        '
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(885, 550)
        Me.Controls.Add(Me.imgGrafico)
        Me.Controls.Add(Me.imgLista)
        Me.Controls.Add(Me.cmbTipo)
        Me.Controls.Add(Me.Chart1)
        Me.Controls.Add(Me.netControl1)
        Me.Name = "frmComparacaoResultado"
        Me.Text = "Comparação"
        CType(Me.Chart1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents imgGrafico As Analises.Menu
    Friend WithEvents imgLista As Analises.Menu
    Friend WithEvents cmbTipo As System.Windows.Forms.ComboBox
    Friend WithEvents Chart1 As ChartDirector.WinChartViewer
    Friend WithEvents netControl1 As System.Windows.Forms.WebBrowser
End Class

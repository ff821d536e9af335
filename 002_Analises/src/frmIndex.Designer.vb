<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmIndex
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.panelMenu = New System.Windows.Forms.FlowLayoutPanel()
        Me.menuVoltar = New System.Windows.Forms.PictureBox()
        Me.menuEvolucao = New Analises.Menu()
        Me.menuRanking = New Analises.Menu()
        Me.menuParticipacao = New Analises.Menu()
        Me.menuComparacao = New Analises.Menu()
        Me.menuFotografe = New Analises.Menu()
        Me.menuMovimentos = New Analises.Menu()
        Me.menuTendencias = New Analises.Menu()
        Me.panelConteudo = New System.Windows.Forms.Panel()
        Me.panelMenu.SuspendLayout()
        CType(Me.menuVoltar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'panelMenu
        '
        Me.panelMenu.BackColor = System.Drawing.Color.FromArgb(CType(CType(251, Byte), Integer), CType(CType(251, Byte), Integer), CType(CType(251, Byte), Integer))
        Me.panelMenu.Controls.Add(Me.menuVoltar)
        Me.panelMenu.Controls.Add(Me.menuEvolucao)
        Me.panelMenu.Controls.Add(Me.menuRanking)
        Me.panelMenu.Controls.Add(Me.menuParticipacao)
        Me.panelMenu.Controls.Add(Me.menuComparacao)
        Me.panelMenu.Controls.Add(Me.menuFotografe)
        Me.panelMenu.Controls.Add(Me.menuMovimentos)
        Me.panelMenu.Controls.Add(Me.menuTendencias)
        Me.panelMenu.Dock = System.Windows.Forms.DockStyle.Top
        Me.panelMenu.Location = New System.Drawing.Point(0, 0)
        Me.panelMenu.Name = "panelMenu"
        Me.panelMenu.Size = New System.Drawing.Size(1100, 42)
        Me.panelMenu.TabIndex = 0
        Me.panelMenu.WrapContents = False
        '
        'menuVoltar
        '
        Me.menuVoltar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.menuVoltar.Image = Global.Analises.My.Resources.Resources.voltar
        Me.menuVoltar.Name = "menuVoltar"
        Me.menuVoltar.Size = New System.Drawing.Size(40, 40)
        Me.menuVoltar.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.menuVoltar.TabStop = False
        Me.menuVoltar.Visible = False
        '
        'menuEvolucao .. menuTendencias
        '
        Me.menuEvolucao.Name = "menuEvolucao"
        Me.menuEvolucao.Texto = "Evolução"
        Me.menuRanking.Name = "menuRanking"
        Me.menuRanking.Texto = "Ranking"
        Me.menuParticipacao.Name = "menuParticipacao"
        Me.menuParticipacao.Texto = "Participação"
        Me.menuComparacao.Name = "menuComparacao"
        Me.menuComparacao.Texto = "Comparação"
        Me.menuFotografe.Name = "menuFotografe"
        Me.menuFotografe.Texto = "Fotografe"
        Me.menuMovimentos.Name = "menuMovimentos"
        Me.menuMovimentos.Texto = "Movimentos"
        Me.menuTendencias.Name = "menuTendencias"
        Me.menuTendencias.Texto = "Tendências"
        '
        'panelConteudo
        '
        Me.panelConteudo.BackColor = System.Drawing.Color.White
        Me.panelConteudo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panelConteudo.Name = "panelConteudo"
        Me.panelConteudo.TabIndex = 1
        '
        'frmIndex
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(1100, 700)
        Me.Controls.Add(Me.panelConteudo)
        Me.Controls.Add(Me.panelMenu)
        Me.Name = "frmIndex"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Cyreren Análises"
        Me.panelMenu.ResumeLayout(False)
        CType(Me.menuVoltar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents panelMenu As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents menuVoltar As System.Windows.Forms.PictureBox
    Friend WithEvents menuEvolucao As Analises.Menu
    Friend WithEvents menuRanking As Analises.Menu
    Friend WithEvents menuParticipacao As Analises.Menu
    Friend WithEvents menuComparacao As Analises.Menu
    Friend WithEvents menuFotografe As Analises.Menu
    Friend WithEvents menuMovimentos As Analises.Menu
    Friend WithEvents menuTendencias As Analises.Menu
    Friend WithEvents panelConteudo As System.Windows.Forms.Panel
End Class

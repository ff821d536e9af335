<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Menu
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.labelAtivo = New System.Windows.Forms.Label()
        Me.labelTopo = New System.Windows.Forms.Label()
        Me.labelEsquerda = New System.Windows.Forms.Label()
        Me.labelDireita = New System.Windows.Forms.Label()
        Me.labelBaixo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(157, Byte), Integer), CType(CType(176, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(151, 40)
        Me.Label1.TabIndex = 0
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'labelAtivo
        '
        Me.labelAtivo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labelAtivo.BackColor = System.Drawing.Color.FromArgb(CType(CType(52, Byte), Integer), CType(CType(152, Byte), Integer), CType(CType(219, Byte), Integer))
        Me.labelAtivo.Location = New System.Drawing.Point(0, 0)
        Me.labelAtivo.Name = "labelAtivo"
        Me.labelAtivo.Size = New System.Drawing.Size(151, 3)
        Me.labelAtivo.TabIndex = 1
        Me.labelAtivo.Visible = False
        '
        'labelTopo
        '
        Me.labelTopo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labelTopo.BackColor = System.Drawing.Color.FromArgb(CType(CType(196, Byte), Integer), CType(CType(227, Byte), Integer), CType(CType(217, Byte), Integer))
        Me.labelTopo.Location = New System.Drawing.Point(0, 0)
        Me.labelTopo.Name = "labelTopo"
        Me.labelTopo.Size = New System.Drawing.Size(151, 1)
        Me.labelTopo.TabIndex = 2
        '
        'labelEsquerda
        '
        Me.labelEsquerda.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.labelEsquerda.BackColor = System.Drawing.Color.FromArgb(CType(CType(196, Byte), Integer), CType(CType(227, Byte), Integer), CType(CType(217, Byte), Integer))
        Me.labelEsquerda.Location = New System.Drawing.Point(0, 0)
        Me.labelEsquerda.Name = "labelEsquerda"
        Me.labelEsquerda.Size = New System.Drawing.Size(1, 40)
        Me.labelEsquerda.TabIndex = 3
        '
        'labelDireita
        '
        Me.labelDireita.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labelDireita.BackColor = System.Drawing.Color.FromArgb(CType(CType(196, Byte), Integer), CType(CType(227, Byte), Integer), CType(CType(217, Byte), Integer))
        Me.labelDireita.Location = New System.Drawing.Point(150, 0)
        Me.labelDireita.Name = "labelDireita"
        Me.labelDireita.Size = New System.Drawing.Size(1, 40)
        Me.labelDireita.TabIndex = 4
        '
        'labelBaixo
        '
        Me.labelBaixo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labelBaixo.BackColor = System.Drawing.Color.FromArgb(CType(CType(146, Byte), Integer), CType(CType(177, Byte), Integer), CType(CType(197, Byte), Integer))
        Me.labelBaixo.Location = New System.Drawing.Point(0, 39)
        Me.labelBaixo.Name = "labelBaixo"
        Me.labelBaixo.Size = New System.Drawing.Size(151, 1)
        Me.labelBaixo.TabIndex = 5
        '
        'Menu
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Controls.Add(Me.labelTopo)
        Me.Controls.Add(Me.labelBaixo)
        Me.Controls.Add(Me.labelDireita)
        Me.Controls.Add(Me.labelEsquerda)
        Me.Controls.Add(Me.labelAtivo)
        Me.Controls.Add(Me.Label1)
        Me.Name = "Menu"
        Me.Size = New System.Drawing.Size(151, 40)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents labelAtivo As System.Windows.Forms.Label
    Friend WithEvents labelTopo As System.Windows.Forms.Label
    Friend WithEvents labelEsquerda As System.Windows.Forms.Label
    Friend WithEvents labelDireita As System.Windows.Forms.Label
    Friend WithEvents labelBaixo As System.Windows.Forms.Label

End Class

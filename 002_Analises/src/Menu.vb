''' <summary>
''' A clickable menu-item user control that restyles its text label and the surrounding border and
''' indicator labels according to Enabled and mouse hover. Load replays the enabled-state handler,
''' so the first look matches Enabled. The hover handlers act only while enabled, and leaving
''' restores the colors that the enabled branch sets. A label click is re-raised as ClickBotao,
''' which is also the control's default designer event. The three bitmap properties only store
''' values, and no code in this class reads them.
''' </summary>
<System.ComponentModel.DefaultEvent("ClickBotao")> _
Public Class Menu

    Private _ImagemNormal As Bitmap
    Private _ImagemHover As Bitmap
    Private _ImagemClicked As Bitmap

    Public Property ImagemNormal() As Bitmap
        Get
            Return _ImagemNormal
        End Get
        Set(ByVal value As Bitmap)
            _ImagemNormal = value
        End Set
    End Property

    Public Property ImagemHover() As Bitmap
        Get
            Return _ImagemHover
        End Get
        Set(ByVal value As Bitmap)
            _ImagemHover = value
        End Set
    End Property

    Public Property ImagemClicked() As Bitmap
        Get
            Return _ImagemClicked
        End Get
        Set(ByVal value As Bitmap)
            _ImagemClicked = value
        End Set
    End Property

    Public Property Texto() As String
        Get
            Return Label1.Text
        End Get
        Set(ByVal value As String)

            ' Nothing and the empty string both end up as an empty label text.
            If value Is Nothing Or value = "" Then
                Label1.Text = ""
            Else
                Label1.Text = value
            End If

        End Set
    End Property

    Private Sub Menu_EnabledChanged(sender As Object, e As EventArgs) Handles Me.EnabledChanged

        ' The disabled look is bold text on white, with the active marker and bottom border hidden
        ' and the top border shown.
        If Enabled = False Then
            Label1.Font = New Font(Label1.Font.FontFamily, Label1.Font.Size, FontStyle.Bold)
            labelAtivo.Visible = False
            Label1.BackColor = Color.White
            labelBaixo.Visible = False
            labelTopo.Visible = True
        Else
            Label1.Font = New Font(Label1.Font.FontFamily, Label1.Font.Size, FontStyle.Regular)
            Label1.BackColor = Color.FromArgb(251, 251, 251)
            labelBaixo.Visible = True
            labelEsquerda.BackColor = Color.FromArgb(196, 227, 217)
            labelDireita.BackColor = Color.FromArgb(196, 227, 217)
            labelTopo.BackColor = Color.FromArgb(196, 227, 217)
        End If
        ' This applies in both states and matches the color that mouse-leave restores.
        Label1.ForeColor = Color.FromArgb(64, 83, 98)
    End Sub

    Private Sub Menu_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' EnabledChanged does not fire if Enabled never changes, so calling it here sets the
        ' initial style.
        Menu_EnabledChanged(sender, e)
    End Sub

    Private Sub Label1_MouseEnter(sender As Object, e As EventArgs) Handles Label1.MouseEnter
        ' Hover is ignored while disabled, so it cannot overwrite the disabled style.
        If Enabled Then
            Label1.BackColor = Color.White
            Label1.ForeColor = Color.FromArgb(52, 152, 219)
            labelAtivo.Visible = True
            labelBaixo.Visible = False
            labelTopo.Visible = False
            labelEsquerda.BackColor = Color.FromArgb(146, 177, 197)
            labelDireita.BackColor = Color.FromArgb(146, 177, 197)
            labelTopo.BackColor = Color.FromArgb(146, 177, 197)
        End If
    End Sub

    Private Sub Label1_MouseLeave(sender As Object, e As EventArgs) Handles Label1.MouseLeave
        If Enabled Then
            Label1.BackColor = Color.FromArgb(251, 251, 251)
            Label1.ForeColor = Color.FromArgb(64, 83, 98)
            labelAtivo.Visible = False
            labelBaixo.Visible = True
            labelTopo.Visible = True
            labelEsquerda.BackColor = Color.FromArgb(196, 227, 217)
            labelDireita.BackColor = Color.FromArgb(196, 227, 217)
            labelTopo.BackColor = Color.FromArgb(196, 227, 217)
        End If
    End Sub


    Public Event ClickBotao(sender As Object, e As EventArgs)
    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click
        ' The sender is the menu control rather than Label1, so subscribers receive the control
        ' itself.
        RaiseEvent ClickBotao(Me, e)
    End Sub
End Class

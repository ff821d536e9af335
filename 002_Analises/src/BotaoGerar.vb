''' <summary>
''' A label acting as a button that raises ClickBotao only while Ativo is true. Setting Ativo swaps
''' the label between orange-on-white and white-on-orange, and hover darkening applies only when
''' active.
''' </summary>
Public Class BotaoGerar

    Private _ativo As Boolean = True

    Public Property Ativo() As Boolean
        Get
            Return _ativo
        End Get
        Set(value As Boolean)
            _ativo = value
            ' Inactive state uses the same two colours, with background and text swapped.
            If _ativo Then
                Label1.BackColor = Color.FromArgb(255, 120, 61)
                Label1.ForeColor = Color.White
            Else
                Label1.BackColor = Color.White
                Label1.ForeColor = Color.FromArgb(255, 120, 61)
            End If
        End Set
    End Property

    Private Sub Label1_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label1.MouseEnter
        If _ativo Then Label1.BackColor = Color.FromArgb(188, 78, 50)
    End Sub

    Private Sub Label1_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label1.MouseLeave
        ' Restores the active background set by Ativo.
        If _ativo Then Label1.BackColor = Color.FromArgb(255, 120, 61)
    End Sub

    Private Sub Label1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label1.Click
        ' Clicks while inactive are ignored.
        If _ativo Then RaiseEvent ClickBotao(Me, e)
    End Sub

    Public Event ClickBotao(ByVal sender As Object, ByVal e As System.EventArgs)

End Class

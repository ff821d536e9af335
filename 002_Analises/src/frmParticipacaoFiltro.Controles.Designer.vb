Partial Class frmParticipacaoFiltro
    Inherits System.Windows.Forms.Form

    Public WithEvents btnRepresentante As System.Windows.Forms.Button
    Public WithEvents btnCanal As System.Windows.Forms.Button
    Public WithEvents btnSegmento As System.Windows.Forms.Button
    Public WithEvents btnMarca As System.Windows.Forms.Button
    Public WithEvents btnLinha As System.Windows.Forms.Button
    Public WithEvents btnGrupo As System.Windows.Forms.Button
    Public WithEvents btnProduto As System.Windows.Forms.Button
    Public WithEvents btnCliente As System.Windows.Forms.Button
    Public WithEvents btnCoringa As System.Windows.Forms.Button
    Public WithEvents btnTotal As System.Windows.Forms.Button
    Public WithEvents txtPesquisa As System.Windows.Forms.TextBox
    Public WithEvents Barra1 As System.Windows.Forms.ProgressBar
    Public WithEvents NetControl1 As System.Windows.Forms.WebBrowser
    Public WithEvents setaPeriodo As Label
    Public WithEvents imgSetaAcima1 As System.Windows.Forms.Label
    Public WithEvents imgSetaAbaixo1 As System.Windows.Forms.Label
    Public WithEvents imgSetaEsquerda1 As System.Windows.Forms.Label
    Public WithEvents lblinicial As Label
    Public WithEvents Label1 As Label
End Class

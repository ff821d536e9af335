Partial Class frmComparacaoFiltro
    Inherits System.Windows.Forms.Form

    Public WithEvents btnProduto As System.Windows.Forms.Button
    Public WithEvents btnCliente As System.Windows.Forms.Button
    Public WithEvents btnCoringa As System.Windows.Forms.Button
    Public WithEvents btnUnidade As System.Windows.Forms.Button
    Public WithEvents txtPesquisa As System.Windows.Forms.TextBox
    Public WithEvents Barra1 As System.Windows.Forms.ProgressBar
    Public WithEvents NetControl1 As System.Windows.Forms.WebBrowser
    Public WithEvents imgSetaEsquerda1 As System.Windows.Forms.Label
    Public WithEvents imgSetaAcima1 As System.Windows.Forms.Label
    Public WithEvents imgSetaAbaixo1 As System.Windows.Forms.Label
    Public WithEvents setaPeriodo As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents lblinicial As System.Windows.Forms.Label
End Class

Partial Class frmFotografeFiltro
    Inherits System.Windows.Forms.Form

    Public WithEvents btnCidade As System.Windows.Forms.Button
    Public WithEvents btnRegiao As System.Windows.Forms.Button
    Public WithEvents btnGerente As System.Windows.Forms.Button
    Public WithEvents btnCanal As System.Windows.Forms.Button
    Public WithEvents btnRepresentante As System.Windows.Forms.Button
    Public WithEvents btnSegmento As System.Windows.Forms.Button
    Public WithEvents btnMarca As System.Windows.Forms.Button
    Public WithEvents btnLinha As System.Windows.Forms.Button
    Public WithEvents btnGrupo As System.Windows.Forms.Button
    Public WithEvents btnProduto As System.Windows.Forms.Button
    Public WithEvents btnCliente As System.Windows.Forms.Button
    Public WithEvents btnTodos As System.Windows.Forms.Button
    Public WithEvents btnCoringa As System.Windows.Forms.Button
    Public WithEvents btnUnidade As System.Windows.Forms.Button
    Public WithEvents txtPesquisa As System.Windows.Forms.TextBox
    Public WithEvents Barra1 As System.Windows.Forms.ProgressBar
    Public WithEvents NetControl1 As System.Windows.Forms.WebBrowser
    Public WithEvents imgSetaDireita2 As System.Windows.Forms.Label
    Public WithEvents imgSetaAcima2 As System.Windows.Forms.Label
    Public WithEvents imgSetaAbaixo1 As System.Windows.Forms.Label
    Public WithEvents setaTodos As System.Windows.Forms.Label
    Public WithEvents imgSetaEsquerda1 As System.Windows.Forms.Label
    Public WithEvents setaPeriodoA As System.Windows.Forms.Label
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents lblAntPeriodo As System.Windows.Forms.Label
    Public WithEvents lblAtuPeriodo As System.Windows.Forms.Label

End Class

''' <summary>
''' One row of a screen's sales reading (Dapper fills it by column name): the keys the reading
''' groups by, those the query does not select left empty, and the sums of the sale items.
''' </summary>
Friend Class LinhaVendas
    Public Property Chave As String
    Public Property Descricao As String
    Public Property Elemento As String
    Public Property Periodo As String
    Public Property Mes As String
    Public Property Dia As String
    Public Property Valor As Double
    Public Property Rentab As Double
    Public Property Quant As Double
    Public Property Litros As Double
    Public Property Quilos As Double
    Public Property Metros As Double
End Class

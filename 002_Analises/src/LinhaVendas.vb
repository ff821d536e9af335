Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Core.Model
Imports Dapper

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

    ''' <summary>
    ''' The sales under the filters from inicio to fim (yyyy-MM-dd), summed per grupos (GROUP BY)
    ''' and read with the key columns chaves, in the order ordem.
    ''' </summary>
    Public Shared Function Le(chaves As String, filtros As List(Of Filtro), inicio As String, fim As String, grupos As String, ordem As String) As List(Of LinhaVendas)
        Dim parametros As New DynamicParameters()
        parametros.Add("inicio", inicio)
        parametros.Add("fim", fim)
        Dim sql As String = "SELECT " & chaves & ", IFNULL(SUM(VendaProduto.Valor), 0) AS Valor, IFNULL(SUM(VendaProduto.Rentabilidade), 0) AS Rentab, " &
            "IFNULL(SUM(VendaProduto.Quantidade), 0) AS Quant, IFNULL(SUM(VendaProduto.Litros), 0) AS Litros, IFNULL(SUM(VendaProduto.Quilos), 0) AS Quilos, IFNULL(SUM(VendaProduto.Metros), 0) AS Metros " &
            Pesquisa.OrigemVendas(filtros, parametros) & " AND date(Venda.Emissao) BETWEEN @inicio AND @fim GROUP BY " & grupos & " ORDER BY " & ordem
        Using conexao As New System.Data.SQLite.SQLiteConnection(StringConexao)
            Return conexao.Query(Of LinhaVendas)(sql, parametros).ToList()
        End Using
    End Function
End Class

Imports Cyreren.Analises.Model.Pesquisas
Imports Cyreren.Core.Model

' The tests start the program, whose state is shared (module globals, XDG_CONFIG_HOME): one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The lists of the filter screens on the demo database, checked against the sums read straight
''' from it: a dimension whose enum value has another name (UF = Estado), and Fotografe's two periods.
''' </summary>
Public Class ListasDosFiltrosTests

    ''' <summary>
    ''' Both queries share these joins: each VendaProduto row is one sale line, so per state
    ''' SUM(Valor) totals line values and COUNT(DISTINCT ClienteID) counts customers.
    ''' </summary>
    Private Const Juncoes As String = "FROM Venda JOIN VendaProduto ON VendaProduto.VendaID = Venda.ID JOIN Cliente ON Cliente.ID = Venda.ClienteID " &
        "JOIN Cidade ON Cidade.ID = Cliente.CidadeID JOIN Estado ON Estado.ID = Cidade.EstadoID "

    <Fact>
    Public Async Function ListaDeEstadosPeloNomeUF() As Task
        Await IniciaAsync()
        ' The column asked for is UF, yet the expected rows are grouped and named by Estado, so
        ' the list must come back keyed by state name. There are no filters and the period runs
        ' 2026-10-01 to 2026-11-30.
        Dim lista = Await Pesquisa.RetornaListaAsync(Analises.Banco, New List(Of Filtro), eTipoColuna.UF, Analises.Tipos,
            New Date(2026, 10, 1), New Date(2026, 11, 30), Nothing, Nothing)

        Dim esperado = Le("SELECT Estado.Nome, COUNT(DISTINCT Venda.ClienteID), SUM(VendaProduto.Valor) " & Juncoes &
            "WHERE date(Venda.Emissao) BETWEEN '2026-10-01' AND '2026-11-30' GROUP BY Estado.ID")
        Confere(esperado, lista)
    End Function

    ''' <summary>
    ''' Fotografe compares Nov 2026 with Oct 2025: its list totals those two months, not the
    ''' thirteen months between them.
    ''' </summary>
    <Fact>
    Public Async Function ListaDoFotografeTotalizaOsDoisPeriodos() As Task
        Await IniciaAsync()
        ' The two trailing dates give the second period, October 2025, which is compared with
        ' November 2026.
        Dim lista = Await Pesquisa.RetornaListaAsync(Analises.Banco, New List(Of Filtro), eTipoColuna.Estado, Analises.Tipos,
            New Date(2026, 11, 1), New Date(2026, 11, 30), Nothing, Nothing, New Date(2025, 10, 1), New Date(2025, 10, 31))

        Dim esperado = Le("SELECT Estado.Nome, COUNT(DISTINCT Venda.ClienteID), SUM(VendaProduto.Valor) " & Juncoes &
            "WHERE date(Venda.Emissao) BETWEEN '2026-11-01' AND '2026-11-30' OR date(Venda.Emissao) BETWEEN '2025-10-01' AND '2025-10-31' GROUP BY Estado.ID")
        ' This query covers the whole span from 2025-10-01 to 2026-11-30 and is used only for the
        ' comparison below.
        Dim vao = Le("SELECT Estado.Nome, COUNT(DISTINCT Venda.ClienteID), SUM(VendaProduto.Valor) " & Juncoes &
            "WHERE date(Venda.Emissao) BETWEEN '2025-10-01' AND '2026-11-30' GROUP BY Estado.ID")
        Confere(esperado, lista)
        ' Every state must sell strictly more over the whole span than over the two months alone.
        ' A state found in vao but missing from esperado throws instead of failing the assert.
        Assert.True(vao.All(Function(v) v.Value.Item2 > esperado(v.Key).Item2))
    End Function

    ''' <summary>
    ''' An empty expected set fails at once, so an empty result cannot pass. An item whose Valor the
    ''' query did not return throws on the dictionary lookup.
    ''' </summary>
    Private Shared Sub Confere(esperado As Dictionary(Of String, Tuple(Of Long, Decimal)), lista As List(Of Cyreren.Analises.Model.ItemLista))
        Assert.NotEmpty(esperado)
        Assert.Equal(esperado.Count, lista.Count)
        For Each item In lista
            Assert.Equal(esperado(item.Valor).Item1, CLng(item.Itens))
            Assert.Equal(esperado(item.Valor).Item2, CDec(item.Vendas))
        Next
    End Sub

    Private Shared Function Le(sql As String) As Dictionary(Of String, Tuple(Of Long, Decimal))
        Dim resultado As New Dictionary(Of String, Tuple(Of Long, Decimal))
        Using leitor = Analises.Banco.RetornarLeitor(sql)
            While leitor.Read()
                ' Convert accepts whatever numeric type the reader returns. Rows are keyed by
                ' name, so two states sharing a name would keep only the last row.
                resultado(leitor.GetString(0)) = Tuple.Create(Convert.ToInt64(leitor(1)), Convert.ToDecimal(leitor(2)))
            End While
        End Using
        Return resultado
    End Function

    Friend Shared Async Function IniciaAsync() As Task
        ' Each call gets a fresh folder. XDG_CONFIG_HOME is process-wide, which is why the tests
        ' run one at a time.
        Dim pastaUsuario As String = Path.Combine(Path.GetTempPath(), "analises-tests-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", pastaUsuario)
        ' The Cyreren folder from the output directory is copied into the new config home before
        ' initialization starts.
        InicializacaoTests.CopiaPasta(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Cyreren"), Path.Combine(pastaUsuario, "Cyreren"))
        Assert.True(Await Analises.Inicializacao.IniciaAsync())
    End Function

End Class

''' <summary>
''' The start-up as the program runs it before the main window, on a user folder laid out the way
''' the installation leaves it (the shipped files of Cyreren\ under the user's AppData).
''' </summary>
Public Class InicializacaoTests

    <Fact>
    Public Async Function IniciaEmDemonstracaoAbreBancoDemoECarregaTipos() As Task
        Dim pastaUsuario As String = Path.Combine(Path.GetTempPath(), "analises-tests-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", pastaUsuario)
        CopiaPasta(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Cyreren"), Path.Combine(pastaUsuario, "Cyreren"))

        Assert.True(Await Analises.Inicializacao.IniciaAsync())

        Assert.True(Analises.objConfiguracao.BancoDemo)
        Assert.EndsWith("Demonstracao.db", Analises.CaminhoBanco)
        Using leitor = Analises.Banco.RetornarLeitor("SELECT COUNT(*) FROM VendaProduto")
            Assert.True(leitor.Read())
            Assert.Equal(21094L, Convert.ToInt64(leitor(0)))
        End Using
        Assert.Contains(Analises.Tipos, Function(t) t.TipoColuna = Cyreren.Core.Model.eTipoColuna.Regiao AndAlso t.DescricaoPlural = "Regiões")
        Assert.Equal(New Date(2025, 1, 1), Analises.xDataInicio)
    End Function

    ''' <summary>
    ''' The list a filter screen shows: a dimension's values sold in the period under the chosen
    ''' filters, with customers and sales total (the same sums read straight from the database).
    ''' </summary>
    <Fact>
    Public Async Function ListaDeUmaDimensaoRespeitaFiltrosEPeriodo() As Task
        Dim pastaUsuario As String = Path.Combine(Path.GetTempPath(), "analises-tests-" & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", pastaUsuario)
        CopiaPasta(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Cyreren"), Path.Combine(pastaUsuario, "Cyreren"))
        Assert.True(Await Analises.Inicializacao.IniciaAsync())

        Dim internet As New Cyreren.Core.Model.Filtro(Cyreren.Core.Model.eTipoColuna.Canal, 3, "Internet")
        Dim lista = Await Cyreren.Analises.Model.Pesquisas.Pesquisa.RetornaListaAsync(Analises.Banco, New List(Of Cyreren.Core.Model.Filtro) From {internet},
            Cyreren.Core.Model.eTipoColuna.Regiao, Analises.Tipos, New Date(2025, 3, 1), New Date(2025, 3, 31), Nothing, Nothing)

        Dim esperado As New Dictionary(Of String, Decimal)
        Using leitor = Analises.Banco.RetornarLeitor("SELECT Regiao.Nome, SUM(VendaProduto.Valor) FROM Venda JOIN VendaProduto ON VendaProduto.VendaID = Venda.ID " &
                "JOIN Regiao ON Regiao.ID = Venda.RegiaoID WHERE Venda.CanalID = 3 AND Venda.Emissao BETWEEN '2025-03-01' AND '2025-03-31' GROUP BY Regiao.Nome")
            While leitor.Read()
                esperado(leitor.GetString(0)) = Convert.ToDecimal(leitor(1))
            End While
        End Using
        Assert.NotEmpty(esperado)
        Assert.Equal(esperado.Count, lista.Count)
        For Each item In lista
            Assert.Equal(esperado(item.Valor), item.Vendas)
            Assert.True(item.Itens > 0)
        Next
    End Function

    ''' <summary>
    ''' A customer's database encrypted with its licence key's password (007's AplicaSenha, as 001
    ''' writes it) goes through the start's steps behind the licence check: ValidaBanco, the connection,
    ''' Tipos, security and a filter list. Without the key it does not open.
    ''' </summary>
    <Fact>
    Public Async Function BancoCriptografadoAbreComAChaveDaLicenca() As Task
        Const chave As String = "CHAVE-ANALISES-TESTE"
        Dim caminho As String = Path.Combine(Path.GetTempPath(), "analises-tests-" & Guid.NewGuid().ToString("N") & ".db")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Cyreren", "Demonstracao.db"), caminho)
        Cyreren.Core.Helpers.DatabaseHelpers.AplicaSenha(caminho, chave)

        Assert.Equal(Cyreren.Core.Data.eStatusBanco.CompletoCorrompido, Cyreren.Core.Data.ConexaoSQLite.ValidaBanco(caminho, "", False))
        Assert.Equal(Cyreren.Core.Data.eStatusBanco.CompletoValido, Cyreren.Core.Data.ConexaoSQLite.ValidaBanco(caminho, chave, False))
        Dim banco As New Cyreren.Core.Data.ConexaoSQLite(caminho, chave)
        Dim tipos = Cyreren.Core.Model.Tipo.RetornaTipos(banco.StringConexao).ToList()
        Assert.False(New Cyreren.Core.Seguranca.Seguranca(banco.StringConexao).SegurancaHabilitada)
        Dim lista = Await Cyreren.Analises.Model.Pesquisas.Pesquisa.RetornaListaAsync(banco, New List(Of Cyreren.Core.Model.Filtro),
            Cyreren.Core.Model.eTipoColuna.Regiao, tipos, New Date(2025, 1, 1), New Date(2026, 12, 31), Nothing, Nothing)
        Assert.Equal(4, lista.Count) ' the demo's four regions
    End Function

    Friend Shared Sub CopiaPasta(origem As String, destino As String)
        Directory.CreateDirectory(destino)
        For Each arquivo In Directory.GetFiles(origem)
            File.Copy(arquivo, Path.Combine(destino, Path.GetFileName(arquivo)))
        Next
        For Each pasta In Directory.GetDirectories(origem)
            CopiaPasta(pasta, Path.Combine(destino, Path.GetFileName(pasta)))
        Next
    End Sub

End Class

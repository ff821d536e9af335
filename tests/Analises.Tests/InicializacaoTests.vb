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

    Private Shared Sub CopiaPasta(origem As String, destino As String)
        Directory.CreateDirectory(destino)
        For Each arquivo In Directory.GetFiles(origem)
            File.Copy(arquivo, Path.Combine(destino, Path.GetFileName(arquivo)))
        Next
        For Each pasta In Directory.GetDirectories(origem)
            CopiaPasta(pasta, Path.Combine(destino, Path.GetFileName(pasta)))
        Next
    End Sub

End Class

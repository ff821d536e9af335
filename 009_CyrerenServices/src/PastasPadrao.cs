namespace Cyreren.Services;

public static class PastasPadrao
{
    public static String GetAppData()
    {
        return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
    }

    /// <summary>
    /// Pasta da raiz do Programa
    /// </summary>
    /// <returns></returns>
    public static String GetPastaCyreren()
    {
        return Path.Combine(GetAppData(), "Cyreren");
    }

    public static String GetPastaAnalises()
    {
        return Path.Combine(GetPastaCyreren(), "Análises");
    }

    /// <summary>
    /// Pasta dos Histórico de Uso de Mapas
    /// </summary>
    public static String GetPastaMapas()
    {
        return Path.Combine(GetPastaCyreren(), "Mapas");
    }

    /// <summary>
    /// Pasta dos Arquivos de Log do Integrador de Dados
    /// </summary>
    public static String GetPastaIntegrador()
    {
        return Path.Combine(GetPastaCyreren(), "Integrador");
    }

    /// <summary>
    /// Pasta dos Bancos de Dados quando existir Backup na Nuvem
    /// </summary>
    public static String GetPastaCloudDatabase()
    {
        return Path.Combine(GetPastaCyreren(), "Cloud-Database");
    }

    /// <summary>
    /// Pasta das configurações do Aplicativo
    /// </summary>
    public static String GetCaminhoArquivoConfiguracoes()
    {
        return Path.Combine(GetPastaMapas(), "config.db");
    }

    /// <summary>
    /// Caminho do Banco de Demonstração
    /// </summary>
    public static String GetCaminhoBancoDemonstracao()
    {
        return Path.Combine(GetPastaCyreren(), "Demonstracao.DB");
    }


    /// <summary>
    /// Pasta de todos os dados temporários
    /// </summary>
    public static String GetPastaTemporaria()
    {
        return Path.Combine(Path.GetTempPath(), "Cyreren");
    }

    /// <summary>
    /// Cria, se necessário e retorna o caminho de uma pasta exclusiva para uso temporário
    /// </summary>
    /// <returns></returns>
    public static String GetPastaTemporariaExclusiva()
    {
        var pasta = Path.Combine(GetPastaTemporaria(), System.Guid.NewGuid().ToString());

        Directory.CreateDirectory(pasta);

        return pasta;
    }
}

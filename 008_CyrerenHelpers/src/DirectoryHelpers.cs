namespace Cyreren.Helpers;

public static class DirectoryHelpers
{
    /// <summary>
    /// Copies a folder with its files and subfolders, creating the destination as needed.
    /// sobrescrever replaces files that already exist there; otherwise they make File.Copy throw.
    /// </summary>
    public static void CopiarDiretorio(string origem, string destino, bool sobrescrever)
    {
        var diretorio = new DirectoryInfo(origem);
        if (!diretorio.Exists)
        {
            throw new DirectoryNotFoundException($"Diretório não encontrado: {origem}");
        }

        Directory.CreateDirectory(destino);

        foreach (var arquivo in diretorio.GetFiles())
        {
            arquivo.CopyTo(Path.Combine(destino, arquivo.Name), sobrescrever);
        }

        foreach (var subdiretorio in diretorio.GetDirectories())
        {
            CopiarDiretorio(subdiretorio.FullName, Path.Combine(destino, subdiretorio.Name), sobrescrever);
        }
    }
}

/*
 * Report row with a representative's name and an integer array under ClientesAbertos.
 */
using ValraRen.Model;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes;

public class RelatorioHistoricoItem(
    string representante,
    int[] clientesAbertos) : ItemRelatorio
{
    [PesquisavelNaView]
    public string Representante { get; init; } = representante;
    /// <summary>
    /// The array reference is stored as passed, so the caller's later changes to its elements show
    /// here.
    /// </summary>
    public int[] ClientesAbertos { get; init; } = clientesAbertos;
}

/*
 * Bundles the selected customer IDs, the database, and the loyalty window in months.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace Views.Modulos.AberturasEPerdas.TotalAberturas.TabelaClientes;

public class TabelaClientesParams {
	public int[] ClientesSelecionadosIDs { get; init; } = null!;
	public Database VirtualDatabase { get; init; } = null!;
	public int MesesFidelizacao { get; init; }
}

/*
 * Loads and caches typed sets of field records for the Database partial class. Each loader finds
 * the Tipos entry whose TipoColuna equals its own eTipo value, passes that entry and filtrosPadrao
 * to GetHashset, stores the awaited set in its private field and returns that same set. The
 * loaders differ only in element type, enum value and target field.
 */
using Dapper;
using ValraRen.VirtualDatabase.Query;
using Cyreren.Helpers;
using Cyreren.Services.Model;
using System.Threading.Tasks.Sources;

namespace ValraRen.VirtualDatabase.DataModel;

public partial class Database : IDisposable
{
    /// <summary>
    /// First throws InvalidOperationException if Tipos has no entry with TipoColuna
    /// Object_ClienteCampo4, so Tipos must be filled before this runs. The field is written only
    /// after GetHashset completes, so a failed load leaves the field's earlier value in place.
    /// </summary>
    private async Task<HashSet<ClienteCampo4>> GetClientesCampos4(IEnumerable<ConjuntoPermissao> filtrosPadrao) => _clientesCampos4 = await GetHashset<ClienteCampo4>(Tipos.First(t => t.TipoColuna == eTipo.Object_ClienteCampo4), filtrosPadrao);

    private async Task<HashSet<ClienteCampo5>> GetClientesCampos5(IEnumerable<ConjuntoPermissao> filtrosPadrao) => _clientesCampos5 = await GetHashset<ClienteCampo5>(Tipos.First(t => t.TipoColuna == eTipo.Object_ClienteCampo5), filtrosPadrao);

    /// <summary>
    /// The returned HashSet is the same instance now held in _produtosCampos1, so changes made
    /// through either reference are seen through both.
    /// </summary>
    private async Task<HashSet<ProdutoCampo1>> GetProdutosCampos1(IEnumerable<ConjuntoPermissao> filtrosPadrao) => _produtosCampos1 = await GetHashset<ProdutoCampo1>(Tipos.First(t => t.TipoColuna == eTipo.Object_ProdutoCampo1), filtrosPadrao);

    private async Task<HashSet<ProdutoCampo2>> GetProdutosCampos2(IEnumerable<ConjuntoPermissao> filtrosPadrao) => _produtosCampos2 = await GetHashset<ProdutoCampo2>(Tipos.First(t => t.TipoColuna == eTipo.Object_ProdutoCampo2), filtrosPadrao);

    private async Task<HashSet<ProdutoCampo3>> GetProdutosCampos3(IEnumerable<ConjuntoPermissao> filtrosPadrao) => _produtosCampos3 = await GetHashset<ProdutoCampo3>(Tipos.First(t => t.TipoColuna == eTipo.Object_ProdutoCampo3), filtrosPadrao);

    private async Task<HashSet<ProdutoCampo4>> GetProdutosCampos4(IEnumerable<ConjuntoPermissao> filtrosPadrao) => _produtosCampos4 = await GetHashset<ProdutoCampo4>(Tipos.First(t => t.TipoColuna == eTipo.Object_ProdutoCampo4), filtrosPadrao);

    private async Task<HashSet<ProdutoCampo5>> GetProdutosCampos5(IEnumerable<ConjuntoPermissao> filtrosPadrao) => _produtosCampos5 = await GetHashset<ProdutoCampo5>(Tipos.First(t => t.TipoColuna == eTipo.Object_ProdutoCampo5), filtrosPadrao);

    /// <summary>
    /// Each call loads again and replaces _vendasCampos1 with the newer set rather than reusing the
    /// cached one.
    /// </summary>
    private async Task<HashSet<VendaCampo1>> GetVendasCampos1(IEnumerable<ConjuntoPermissao> filtrosPadrao) => _vendasCampos1 = await GetHashset<VendaCampo1>(Tipos.First(t => t.TipoColuna == eTipo.Object_VendaCampo1), filtrosPadrao);

    private async Task<HashSet<VendaCampo2>> GetVendasCampos2(IEnumerable<ConjuntoPermissao> filtrosPadrao) => _vendasCampos2 = await GetHashset<VendaCampo2>(Tipos.First(t => t.TipoColuna == eTipo.Object_VendaCampo2), filtrosPadrao);

    private async Task<HashSet<VendaCampo3>> GetVendasCampos3(IEnumerable<ConjuntoPermissao> filtrosPadrao) => _vendasCampos3 = await GetHashset<VendaCampo3>(Tipos.First(t => t.TipoColuna == eTipo.Object_VendaCampo3), filtrosPadrao);

    private async Task<HashSet<VendaCampo4>> GetVendasCampos4(IEnumerable<ConjuntoPermissao> filtrosPadrao) => _vendasCampos4 = await GetHashset<VendaCampo4>(Tipos.First(t => t.TipoColuna == eTipo.Object_VendaCampo4), filtrosPadrao);

    /// <summary>
    /// If Tipos lacks an Object_VendaCampo5 entry, First throws before GetHashset is called.
    /// </summary>
    private async Task<HashSet<VendaCampo5>> GetVendasCampos5(IEnumerable<ConjuntoPermissao> filtrosPadrao) => _vendasCampos5 = await GetHashset<VendaCampo5>(Tipos.First(t => t.TipoColuna == eTipo.Object_VendaCampo5), filtrosPadrao);
}

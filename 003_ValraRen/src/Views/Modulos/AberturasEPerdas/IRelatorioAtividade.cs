/*
 * Adds to IRelatorio a customer-detail flag and an async update that takes the selected activity
 * types and their element list.
 */
using ValraRen.Model;

namespace ValraRen.Views.Modulos.AberturasEPerdas
{
    public interface IRelatorioAtividade : IRelatorio
    {
        bool PermiteVisualizarDetalheCliente { get; } 
        Task AtualizaTiposSelecionadosAsync(eTipoAtividade[] tiposSelecionados, List<IElementoTipoAtividade> tiposAtividades);
    }
}

/*
 * Evaluation-report contract, separate from IRelatorio, offering an async refresh, grid copy,
 * Excel save to a path, search and a customer-selection event.
 */
namespace ValraRen.Views.Modulos.Clientes.Avaliacao.Relatorios
{
    public interface IRelatorioAvaliacao
    {
        Task Atualiza();

        void CopiarDataGrid();
        Task SaveExcel(string caminho);
        void Busca(string valor);

        event EventHandler<ClientesSelecionadosEventArgs> ClientesSelecionados;
    }
}

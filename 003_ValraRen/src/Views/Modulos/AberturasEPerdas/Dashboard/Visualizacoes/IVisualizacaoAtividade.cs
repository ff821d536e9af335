/*
 * Internal contract that raises AdicionarAba to request a tab and refreshes its content
 * asynchronously.
 */
namespace ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes
{
    interface IVisualizacaoAtividade
    {
        event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
        Task AtualizaAsync();
    }
}

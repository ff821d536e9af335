/*
 * Report contract extended by the activity, sales and ABC-curve report interfaces. It offers an
 * async refresh, search, result and panel state, and export as CSV text, an Excel file or a
 * clipboard copy. Its events cover filters, tabs, dates and refreshed data.
 */
using ValraRen.Views.Pagina;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos
{
    public interface IRelatorio
    {
        string Nome { get; }
        event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosSelecionadosAlterados;
        event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
        event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
        event EventHandler? DadosAtualizados;

        Task AtualizaAsync();
       
        void Busca(string termo);

        bool PermiteBusca { get; }


        bool PossuiResultado { get; }
        bool PainelVisivel { get; set; }
        bool PossuiPainel { get; }

        string GetCSVContent();

        Task SaveExcelFile(string caminho);

        void CopiarConteudoParaAreaDeTransferencia();
    }
}

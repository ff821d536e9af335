/*
 * Module contract that is also IDisposable. It gives identity through eModulo, a name and an
 * optional icon, and offers an async refresh. It holds settable busy and large-screen state with a
 * minimum width, two read-only capability flags, and four events for tabs, navigation, quick
 * filters and date selection.
 */
using ValraRen.Model;
using ValraRen.Views.Pagina;
using System.Windows.Media;

namespace ValraRen.Views.Modulos
{
    public interface IModulo : IDisposable
    {
        eModulo TipoModulo { get; }
        string Nome { get; } 
        ImageSource? Icone { get; }
        Task Atualiza();
        bool EstaProcessando { get; set; }
        bool TelaGrande { get; set; }
        double LarguraMinimaTelaGrande { get; set; }
        bool PermiteFiltros { get; }
        bool PermiteData { get; }

        event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
        event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;
        event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;
        event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
    }
}

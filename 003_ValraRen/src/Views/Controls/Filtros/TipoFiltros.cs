using Cyreren.Services.Model;
using PropertyChanged;
using ValraRen.Controls.Filtros;

namespace ValraRen.Views.Controls.Filtros
{
    /// <summary>
    /// One tag of the filters bar: the filters of one column type; the last tag draws no separator.
    /// </summary>
    [AddINotifyPropertyChangedInterface]
    public class TipoFiltros
    {
        public required TagFiltroParams Options { get; init; }
        public bool EhUltimoTipo { get; set; }
    }

    /// <summary>
    /// A filter tag was clicked (or removed): the column type of its filters.
    /// </summary>
    public class FiltroClicadoEventArgs(eTipo tipo) : EventArgs
    {
        public eTipo Tipo { get; } = tipo;
    }

    /// <summary>
    /// The quick filters are to open in a new tab.
    /// </summary>
    public class FiltroAdicionadoNovaAbaEventArgs(IEnumerable<Filtro> filtros) : EventArgs
    {
        public IEnumerable<Filtro> Filtros { get; } = filtros ?? [];
    }
}

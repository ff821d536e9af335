/*
 * Shows the filters held by a Database grouped by type, and a quick-filter bar for a pending
 * selection of filters. Setting VirtualDatabase subscribes AtualizaControles to the database's
 * update-start event, and AtualizaControles rebuilds TiposFiltros and flags the last group.
 * Setting FiltrosRapidos recomputes the bar's text and visibility. Tag and button handlers either
 * raise FiltroClicado or FiltroAdicionadoNovaAba, or call the database's async add and remove
 * methods. Those handlers need VirtualDatabase to be set first. Property setters raise
 * PropertyChanged for the XAML bindings.
 */
using ValraRen.Controls.Filtros;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Filtros;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Threading;

namespace ValraRen.Views.Controls.Filtros
{
    /// <summary>
    /// Interação lógica para FiltrosControl.xam
    /// </summary>
    public partial class FiltrosControl : UserControl, INotifyPropertyChanged
    {

        private bool _filtrosRapidosVisivel;
        private string _filtrosRapidosTexto;
        private Database _virtualDatabase;
        private IEnumerable<Filtro> _filtrosRapidos;
        /// <summary>
        /// Starts as an empty list, so bindings see no groups rather than null before the first
        /// rebuild.
        /// </summary>
        private List<TipoFiltros> _tipoFiltros = new List<TipoFiltros>();

        public bool FiltrosRapidosVisivel
        {
            get
            {
                return _filtrosRapidosVisivel;
            }
            set
            {
                if (_filtrosRapidosVisivel == value) return;
                _filtrosRapidosVisivel = value;
                NotifyPropertyChanged();
            }
        }
        public string FiltrosRapidosTexto
        {
            get
            {
                return _filtrosRapidosTexto;
            }
            set
            {
                // Ordinal comparison, so a change only in letter case still counts as new text and
                // notifies.
                if (string.Equals(_filtrosRapidosTexto, value, StringComparison.Ordinal)) return;
                _filtrosRapidosTexto = value;
                NotifyPropertyChanged();
            }
        }

        public Database VirtualDatabase
        {
            get
            {
                return _virtualDatabase;
            }
            set
            {
                // Assigning a database does not build the groups itself; they stay empty until the
                // database raises ComecouAtualizacaoBanco or AtualizaControles is called directly.
                if (Equals(_virtualDatabase, value)) return;
                _virtualDatabase = value;
                NotifyPropertyChanged();

                _virtualDatabase.ComecouAtualizacaoBanco += (s, e) => AtualizaControles();
            }
        }
        public IEnumerable<Filtro> FiltrosRapidos
        {
            get
            {
                return _filtrosRapidos;
            }
            set
            {
                // For ordinary collection types this is reference equality, so reassigning the
                // same instance after changing its contents neither notifies nor recomputes the
                // text.
                if (Equals(_filtrosRapidos, value)) return;
                _filtrosRapidos = value;
                NotifyPropertyChanged();

                // Null or empty hides the bar and leaves FiltrosRapidosTexto holding its previous
                // value.
                if (_filtrosRapidos == null || !_filtrosRapidos.Any())
                {
                    FiltrosRapidosVisivel = false;
                    return;
                }

                // The text is computed before the bar becomes visible, so it never shows with
                // stale text.
                FiltrosRapidosTexto = GetTextoFiltrosRapidos();

                FiltrosRapidosVisivel = true;
            }
        }
        public List<TipoFiltros> TiposFiltros
        {
            get
            {
                return _tipoFiltros;
            }
            private set
            {
                // AtualizaControles always builds a new list, so in practice every rebuild
                // notifies.
                if (Equals(_tipoFiltros, value)) return;
                _tipoFiltros = value;
                NotifyPropertyChanged();
            }
        }

        public event EventHandler<FiltroClicadoEventArgs> FiltroClicado;
        public event EventHandler<FiltroAdicionadoNovaAbaEventArgs> FiltroAdicionadoNovaAba;
        public event PropertyChangedEventHandler PropertyChanged;

        public FiltrosControl()
        {
            InitializeComponent();
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
        }
        private void btnNovoFiltro_Click(object sender, RoutedEventArgs e)
        {
            var parent = Application.Current.MainWindow;
            // Opens the filter editor modally, owned by the main window, on the same database.
            new FiltrosView(VirtualDatabase).ShowDialog(parent);
        }

        public void LimpaFiltrosRapidos()
        {
            // Goes through the setter, which hides the bar.
            FiltrosRapidos = null;
        }

        public void AtualizaControles()
        {
            // The inner join keeps only types that have at least one filter. Groups are sorted by
            // plural description, and each group's values are sorted, with duplicates kept.
            // Example: type "Cidades" with filters "Rio" and "Belo Horizonte", and type "Estados"
            // with none, yields a single group titled "Cidades" with values [Belo Horizonte, Rio].
            List<TipoFiltros> GetTipoFiltros()
            {
                return (from c in (from tipo in _virtualDatabase.Tipos
                                   join filtro in _virtualDatabase.Filtros on tipo.TipoColuna equals filtro.Tipo
                                   select new { tipo, filtro })
                        group c.filtro by c.tipo into g
                        orderby g.Key.DescricaoPlural
                        select new TipoFiltros
                        {
                            Options = new TagFiltroParams
                            {
                                Tipo = g.Key,
                                Titulo = g.Key.DescricaoPlural,
                                Valores = (from x in g
                                           select x.Valor).OrderBy(x => x).ToList()
                            },
                            EhUltimoTipo = false
                        }).ToList();
            }

            // Without a database there is nothing to query, and TiposFiltros keeps its current
            // list.
            if (_virtualDatabase == null) return;

            TiposFiltros = GetTipoFiltros();

            if (TiposFiltros.Any())
            {
                // Every group is built with EhUltimoTipo false; only the last one after sorting is
                // switched to true.
                TiposFiltros[TiposFiltros.Count - 1].EhUltimoTipo = true;
            }


        }
        /// <summary>
        /// Picks one of three wordings. Filters of several types give "Adicionar 3 filtros
        /// selecionados". A single filter gives "Filtrar" plus the lowercase singular type name and
        /// the value. Several filters of one type give the count formatted with thousands
        /// separators, then the lowercase plural and a gendered ending, e.g. 1500 → "Filtrar 1.500
        /// cidades selecionadas" under a culture that uses dots.
        /// </summary>
        private string GetTextoFiltrosRapidos()
        {
            if (FiltrosRapidos == null || !FiltrosRapidos.Any()) return string.Empty;
            var _count = FiltrosRapidos.Count();
            if ((from f in FiltrosRapidos select f.Tipo).Distinct().Count() > 1)
            {
                return $"Adicionar {_count} filtro{(_count > 1 ? "s" : "")} selecionado{(_count > 1 ? "s" : "")}";
            }

            var filtro = FiltrosRapidos.FirstOrDefault();
            // Returns an empty string when the only element is null.
            if (filtro == null) return string.Empty;

            var tipo = _virtualDatabase.Tipos.FirstOrDefault(t => t.TipoColuna == filtro.Tipo);
            // A filter type with no matching entry in Tipos yields no text, although the bar may
            // still be made visible.
            if (tipo == null) return string.Empty;

            if (_count == 1) return $"Filtrar {tipo.DescricaoSingular.ToLower()} {filtro.Valor}";

            // Feminine types take "selecionadas" and masculine ones "selecionados".
            return $"Filtrar {_count:n0} {tipo.DescricaoPlural.ToLower()} selecionad{(tipo.Genero == eGenero.Masculino ? "o" : "a")}s";
        }

        #region _TagFiltro_

        private void TagFiltro_FiltroClicado(object sender, FiltroClicadoEventArgs e)
        {
            if (sender is not TagFiltro filtro) return;
            if (filtro.Options == null) return;
            var tipo = filtro.Options.Tipo.TipoColuna;
            // The incoming args are ignored; new args carry only the column type taken from the
            // tag's options.
            FiltroClicado?.Invoke(sender, new(tipo));
        }
        private async void TagFiltro_FiltroRemovido(object sender, FiltroClicadoEventArgs e)
        {
            if (sender is not TagFiltro filtro) return;
            if (filtro.Options == null) return;
            var tipo = filtro.Options.Tipo.TipoColuna;
            // Removes every filter of the tag's type, not just a single value.
            await _virtualDatabase.RemoveFiltrosAsync(x => x.Tipo == tipo);
        }

        #endregion

        #region _SplitButtonControl_

        private async void SplitButtonControl_Click(object sender, EventArgs e)
        {
            // The bar is hidden before the await, so it disappears at once. FiltrosRapidos keeps
            // its value, so a later reassignment of the same instance is ignored.
            FiltrosRapidosVisivel = false;
            await _virtualDatabase.AdicionaFiltrosAsync(FiltrosRapidos);
        }
        private void SplitButtonControl_ClickSecondButton(object sender, EventArgs e)
        {
            // With no subscriber the click is dropped and the selection is not applied anywhere.
            if (FiltroAdicionadoNovaAba == null) return;
            FiltroAdicionadoNovaAbaEventArgs args = new(FiltrosRapidos);
            FiltroAdicionadoNovaAba(sender, args);
        }
        private async void LimparTodos_Click(object sender, RoutedEventArgs e)
        {
            await _virtualDatabase.RemoveTodosOsFiltrosAsync(true);
        }

        #endregion

        #region PropertyChanged

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so setters call this with no
        /// arguments.
        /// </summary>
        protected void NotifyPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion

    }
}

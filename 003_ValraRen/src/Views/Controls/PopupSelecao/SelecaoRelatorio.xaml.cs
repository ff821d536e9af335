/*
 * Builds a menu of report elements from a Database and reports the chosen one through
 * ItemSelecionadoEvent. Carregar runs on the first Loaded, then again whenever a flag, exclusion
 * list, suggestion list or database property changes. The enabled flags pick categories, and each
 * element that has access, is not excluded and falls in one of those categories becomes an
 * ItemMenu. Setting TipoSelecao raises the event, except while the search filter runs, when
 * Pesquisando keeps it silent. The filter matches item names against the search text and restores
 * the type last recorded from the list's selection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.ComponentModel;
using ValraRen.Model.Elemento;
using Cyreren.Helpers.Extensions;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Controls.PopupSelecao
{
    public partial class SelecaoRelatorio : System.Windows.Controls.UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Last type recorded by Menu_SelectionChanged. The search filter writes it back into
        /// TipoSelecao after each item it tests.
        /// </summary>
        private eTipoSelecao _itemMenuSelecionadoOriginal;
        /// <summary>
        /// False until the first Loaded. Until then, property callbacks skip reloading and the
        /// search filter leaves each item's acceptance untouched.
        /// </summary>
        private bool _carregado;

        #region Propriedades

        #region Atualizáveis

        /// <summary>
        /// Unlike the other flags, this one has no change callback. Changing it after load does not
        /// rebuild the menu until another property triggers Carregar.
        /// </summary>
        public static readonly DependencyProperty ExibePeriodosProperty = DependencyProperty.Register(nameof(ExibePeriodos), typeof(bool), typeof(SelecaoRelatorio), new FrameworkPropertyMetadata(false));
        public bool ExibePeriodos
        {
            get => (bool)GetValue(ExibePeriodosProperty);
            set => SetValue(ExibePeriodosProperty, value);
        }

        public static readonly DependencyProperty ExibeCamposClienteProperty = DependencyProperty.Register(nameof(ExibeCamposCliente), typeof(bool), typeof(SelecaoRelatorio), new FrameworkPropertyMetadata(false, OnPropriedadeAlterada));
        public bool ExibeCamposCliente
        {
            get => (bool)GetValue(ExibeCamposClienteProperty);
            set => SetValue(ExibeCamposClienteProperty, value);
        }

        public static readonly DependencyProperty ExibeCamposPedidoProperty = DependencyProperty.Register(nameof(ExibeCamposPedido), typeof(bool), typeof(SelecaoRelatorio), new FrameworkPropertyMetadata(false, OnPropriedadeAlterada));
        public bool ExibeCamposPedido
        {
            get => (bool)GetValue(ExibeCamposPedidoProperty);
            set => SetValue(ExibeCamposPedidoProperty, value);
        }

        public static readonly DependencyProperty ExibeCamposProdutoProperty = DependencyProperty.Register(nameof(ExibeCamposProduto), typeof(bool), typeof(SelecaoRelatorio), new FrameworkPropertyMetadata(false, OnPropriedadeAlterada));
        public bool ExibeCamposProduto
        {
            get => (bool)GetValue(ExibeCamposProdutoProperty);
            set => SetValue(ExibeCamposProdutoProperty, value);
        }

        public static readonly DependencyProperty ExibeValoresProperty = DependencyProperty.Register(nameof(ExibeValores), typeof(bool), typeof(SelecaoRelatorio), new FrameworkPropertyMetadata(false, OnPropriedadeAlterada));
        public bool ExibeValores
        {
            get => (bool)GetValue(ExibeValoresProperty);
            set => SetValue(ExibeValoresProperty, value);
        }

        public static readonly DependencyProperty ExibeQuantidadesProperty = DependencyProperty.Register(nameof(ExibeQuantidades), typeof(bool), typeof(SelecaoRelatorio), new FrameworkPropertyMetadata(false, OnPropriedadeAlterada));
        public bool ExibeQuantidades
        {
            get => (bool)GetValue(ExibeQuantidadesProperty);
            set => SetValue(ExibeQuantidadesProperty, value);
        }

        public static readonly DependencyProperty ExibeKPIsProperty = DependencyProperty.Register(nameof(ExibeKPIs), typeof(bool), typeof(SelecaoRelatorio), new FrameworkPropertyMetadata(false, OnPropriedadeAlterada));
        public bool ExibeKPIs
        {
            get => (bool)GetValue(ExibeKPIsProperty);
            set => SetValue(ExibeKPIsProperty, value);
        }
        /// <summary>
        /// Element types left out of the menu even when their category is enabled; null excludes
        /// nothing.
        /// </summary>
        public static readonly DependencyProperty NaoExibirTiposProperty = DependencyProperty.Register(nameof(NaoExibirTipos), typeof(List<eTipoSelecao>), typeof(SelecaoRelatorio), new FrameworkPropertyMetadata(null, OnPropriedadeAlterada));
        public List<eTipoSelecao> NaoExibirTipos
        {
            get => (List<eTipoSelecao>)GetValue(NaoExibirTiposProperty);
            set => SetValue(NaoExibirTiposProperty, value);
        }

        /// <summary>
        /// Element types to highlight and list as suggestions. Their order here sets the order of
        /// ItensSugestao.
        /// </summary>
        public static readonly DependencyProperty SugestoesProperty = DependencyProperty.Register(nameof(Sugestoes), typeof(List<eTipoSelecao>), typeof(SelecaoRelatorio),
            new FrameworkPropertyMetadata(null, OnPropriedadeAlterada));
        public List<eTipoSelecao> Sugestoes
        {
            get => (List<eTipoSelecao>)GetValue(SugestoesProperty);
            set => SetValue(SugestoesProperty, value);
        }

        public static readonly DependencyProperty VirtualDatabaseProperty = DependencyProperty.Register(nameof(VirtualDatabase), typeof(Database), typeof(SelecaoRelatorio),
            new FrameworkPropertyMetadata(null, OnPropriedadeAlterada));
        public Database VirtualDatabase
        {
            get => (Database)GetValue(VirtualDatabaseProperty);
            set => SetValue(VirtualDatabaseProperty, value);
        }

        public static readonly DependencyProperty TipoSelecaoProperty = DependencyProperty.Register(nameof(TipoSelecao), typeof(eTipoSelecao?), typeof(SelecaoRelatorio),
           new FrameworkPropertyMetadata(null, propertyChangedCallback: OnTipoSelecaoChanged));
        public eTipoSelecao? TipoSelecao
        {
            get => (eTipoSelecao?)GetValue(TipoSelecaoProperty);
            set => SetValue(TipoSelecaoProperty, value);
        }
        #endregion

        /// <summary>
        /// Shared callback for the properties that shape the menu. It rebuilds only after the first
        /// load, because UserControl_Loaded does the first build itself and the constructor's
        /// assignments run before it.
        /// </summary>
        private static void OnPropriedadeAlterada(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs eventArgs)
        {
            if (dependencyObject is not SelecaoRelatorio menu) return;
            if (!menu._carregado) return;
            menu.Carregar();
        }

        private static void OnTipoSelecaoChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs eventArgs)
        {
            if (dependencyObject is not SelecaoRelatorio menu) return;
            menu.OnTipoSelecaoChanged();
        }

        /// <summary>
        /// Raises ItemSelecionadoEvent for a non-null selection. WPF calls the callback only when
        /// the value actually changes, so assigning the current type again raises nothing. An
        /// exception from a handler is caught and shown as an error box instead of propagating.
        /// </summary>
        private void OnTipoSelecaoChanged()
        {
            try
            {
                if (Pesquisando) return;
                if (TipoSelecao is null) return;
                ItemSelecionadoEvent?.Invoke(this, new ItemSelecionadoEventArgs((eTipoSelecao)TipoSelecao));
            }
            catch
            {
                MessageBox.Show("Desculpe, não foi possível carregar este relatório. Tente novamente com outros filtros ou datas.", "Erro ao abrir relatório", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Each instance starts with its own Guid string, so two controls never share the value
        /// unless an initializer sets it.
        /// </summary>
        public string NomeGrupoRadio { get => field; init { if (string.Equals(field, value, StringComparison.Ordinal)) return; field = value; OnPropertyChanged(nameof(NomeGrupoRadio)); } } = Guid.NewGuid().ToString();

        public event EventHandler<ItemSelecionadoEventArgs> ItemSelecionadoEvent = default!;

        #region Sugestões
        /// <summary>
        /// Carregar replaces this with a new array every time, so the reference check always
        /// notifies after a rebuild.
        /// </summary>
        public ItemMenu[]? ItensMenu { get => field; set { if (Equals(field, value)) return; field = value; OnPropertyChanged(nameof(ItensMenu)); } }
        public bool PossuiSugestoes { get => field; private set { if (field == value) return; field = value; OnPropertyChanged(nameof(PossuiSugestoes)); } }
        public bool SugestoesVisiveis { get => field; private set { if (field == value) return; field = value; OnPropertyChanged(nameof(SugestoesVisiveis)); } }
        public ItemMenu[]? ItensSugestao { get => field; private set { if (Equals(field, value)) return; field = value; OnPropertyChanged(nameof(ItensSugestao)); } }
        #endregion

        #region Pesquisa
        /// <summary>
        /// True only while CollectionViewSource_Filter runs. OnTipoSelecaoChanged checks it so that
        /// the selection the filter restores raises no event.
        /// </summary>
        public bool Pesquisando { get => field; set { if (field == value) return; field = value; OnPropertyChanged(nameof(Pesquisando)); } }
        public bool ExibeBusca { get => field; set { if (field == value) return; field = value; OnPropertyChanged(nameof(ExibeBusca)); } }
        public bool PossuiPesquisa { get => field; private set { if (field == value) return; field = value; OnPropertyChanged(nameof(PossuiPesquisa)); } }
        #endregion

        #endregion

        public SelecaoRelatorio()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Neither assignment reloads, because _carregado is still false. No handler can be
        /// subscribed yet, so the event raised by setting TipoSelecao reaches nobody.
        /// </summary>
        public SelecaoRelatorio(Database virtualDatabase, eTipoSelecao tipoRelatorio)
        {
            InitializeComponent();
            VirtualDatabase = virtualDatabase;
            TipoSelecao = tipoRelatorio;
        }
        #region Eventos

        /// <summary>
        /// Loaded can fire more than once. The flag limits the build to the first time, while focus
        /// moves to the search box every time. _carregado is set after Carregar, so callbacks fired
        /// during that first build do not rebuild again.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (!_carregado)
            {
                Carregar();
                _carregado = true;
            }
            Busca.Focus();
        }

        /// <summary>
        /// Picks the first menu item only when nothing is selected yet. With an empty menu,
        /// TipoSelecao stays null and no event is raised.
        /// </summary>
        private void SelecionaRadioInicial()
        {
            if (ItensMenu is null) return;
            if (TipoSelecao is not null) return;
            TipoSelecao = ItensMenu.FirstOrDefault()?.TipoSelecao;
        }

        #region Carregamento
        private void Carregar()
        {
            // Without a database there is nothing to list, and the previous ItensMenu stays as it
            // was.
            if (VirtualDatabase is null) return;
            var categorias = GetCategorias();

            // An element survives only if it has access, is not in NaoExibirTipos and its category
            // is enabled. With every flag false, categorias is empty and so is the menu.
            ItensMenu = ElementoFactory.GetElementos(VirtualDatabase).Where(tipo =>
            {
                if (!tipo.PossuiAcesso) return false;
                if (NaoExibirTipos is not null && NaoExibirTipos.Contains(tipo.TipoElemento)) return false;

                return categorias.Contains(tipo.CategoriaElemento);
            }).Select(tipo => new ItemMenu
            {
                Nome = tipo.NomePlural,
                Icone = tipo.Icone,
                TipoSelecao = tipo.TipoElemento,
                Categoria = tipo.CategoriaElemento.GetDescription(),
                Descricao = tipo.Descricao,
                Destacado = Sugestoes?.Contains(tipo.TipoElemento) ?? false
            }).ToArray();

            // Search is offered only when the items span more than one category; three items all
            // in one category give a count of 1 and hide it.
            ExibeBusca = ItensMenu.Select(x => x.Categoria).Distinct().Count() > 1;

            var sugestoesOrdem = Sugestoes?.Select((x, i) => new { Tipo = x, Peso = i })?.ToArray();
            // Keeps the suggested menu items, sorted by their index in Sugestoes. For example,
            // Sugestoes [B, A] gives weights B=0 and A=1, so menu [A, B, C] yields [B, A].
            // Suggested types missing from the menu drop out, and a type listed twice takes its
            // first index.
            ItensSugestao = Sugestoes is null ? [] : ItensMenu.Where(x => Sugestoes!.Contains(x.TipoSelecao)).OrderBy(x => sugestoesOrdem?.First(y => y.Tipo == x.TipoSelecao).Peso).ToArray();
            // Follows the raw list, so it can be true even when none of the suggested types
            // reached ItensSugestao.
            PossuiSugestoes = Sugestoes is not null && Sugestoes.Count > 0;
            // Suggestions are hidden while a search is active.
            SugestoesVisiveis = PossuiSugestoes && !PossuiPesquisa;

            SelecionaRadioInicial();
        }

        /// <summary>
        /// Maps each enabled flag to its categories. Some flags add several; the pedido flag adds
        /// three.
        /// </summary>
        private List<eCategoriaElemento> GetCategorias()
        {
            List<eCategoriaElemento> categorias = [];

            if (ExibePeriodos)
            {
                categorias.Add(eCategoriaElemento.Data);
            }
            if (ExibeCamposCliente)
            {
                categorias.Add(eCategoriaElemento.Cliente);
                categorias.Add(eCategoriaElemento.CaracteristicaDeCliente);
            }
            if (ExibeCamposPedido)
            {
                categorias.Add(eCategoriaElemento.Pedido);
                categorias.Add(eCategoriaElemento.ItemDePedido);
                categorias.Add(eCategoriaElemento.CaracteristicaDePedido);
            }
            if (ExibeCamposProduto)
            {
                categorias.Add(eCategoriaElemento.Produto);
                categorias.Add(eCategoriaElemento.CaracteristicaDeProduto);
            }
            if (ExibeValores)
            {
                categorias.Add(eCategoriaElemento.Valor);
            }
            if (ExibeQuantidades)
            {
                categorias.Add(eCategoriaElemento.Quantidade);
            }
            if(ExibeKPIs)
            {
                categorias.Add(eCategoriaElemento.KPIVendas);
                categorias.Add(eCategoriaElemento.KPIClientes);
                categorias.Add(eCategoriaElemento.KPIPeriodo);
            }
            return categorias;
        }
        #endregion

        /// <summary>
        /// Raises the event directly, without the Pesquisando and null checks used by
        /// OnTipoSelecaoChanged.
        /// </summary>
        private void CarregaRelatorio(eTipoSelecao tipoRelatorio)
        {
            ItemSelecionadoEvent?.Invoke(this, new ItemSelecionadoEventArgs(tipoRelatorio));
        }

        /// <summary>
        /// Goes through the dependency property, so the event fires only if the type differs from
        /// the current one.
        /// </summary>
        public void AlteraItemSelecionado(eTipoSelecao tipoRelatorio)
        {
            TipoSelecao = tipoRelatorio;
        }
        #endregion
        #region Pesquisa
        /// <summary>
        /// Runs once per item on each refresh. Matching is a lower-cased substring test, so empty
        /// text accepts every item and "cli" matches "Clientes".
        /// </summary>
        private void CollectionViewSource_Filter(object sender, FilterEventArgs e)
        {
            if (!_carregado) return;
            Pesquisando = true;
            try
            {
                if (e.Item is not ItemMenu item) return;
                e.Accepted = item.Nome.ToLower().Contains(Busca.Texto.Text.ToLower());
                // Pesquisando is true at this point, so writing back the recorded type raises no
                // ItemSelecionadoEvent.
                TipoSelecao = _itemMenuSelecionadoOriginal;
            }
            catch { return; }
            finally { Pesquisando = false; }
        }

        /// <summary>
        /// Refresh runs CollectionViewSource_Filter again over every item. PossuiPesquisa is then
        /// updated from the search box and decides whether suggestions show.
        /// </summary>
        private void BuscaBox_BuscaAtualizada(object sender, EventArgs e)
        {
            if (Menu.ItemsSource is not ListCollectionView listCollectionView) return;
            listCollectionView.Refresh();
            PossuiPesquisa = Busca.PossuiTexto;
            SugestoesVisiveis = PossuiSugestoes && !PossuiPesquisa;
        }
        #endregion

        /// <summary>
        /// Records the type of the selected item. A cleared or non-ItemMenu selection leaves the
        /// last recorded type in place.
        /// </summary>
        private void Menu_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (sender is not ListBox menu) return;
            if (menu.SelectedItem is not ItemMenu itemMenu) return;
            _itemMenuSelecionadoOriginal = itemMenu.TipoSelecao;
        }

        public event PropertyChangedEventHandler? PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}

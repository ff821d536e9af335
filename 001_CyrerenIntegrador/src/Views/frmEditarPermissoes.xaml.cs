/*
 * Lets the user choose which items of one column type a user may view: either all of them or only
 * a hand-picked subset. On load it builds a list of items from the column type's elements and
 * pre-marks those already in the Permissoes passed in. Clicking a row toggles its mark and
 * refreshes the count and value summaries, and a search box filters the list through a collection
 * view. Saving checks the chosen mode and writes the result back into the public Permissoes field,
 * which the caller reads after the window closes. An empty result list stands for "all".
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using PropertyChanged;
using Cyreren.Core.Model;
using Cyreren.Integrador.Controls;
using Cyreren.Integrador.Views.Usuarios;
using Serilog;

namespace Cyreren.Integrador.Views
{
    /// <summary>
    /// Interaction logic for frmEditarPermissoes.xaml
    /// </summary>
    [AddINotifyPropertyChangedInterface]
    public partial class frmEditarPermissoes : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Backing field for Valores; it holds the null reference until CarregaListaAsync replaces
        /// it.
        /// </summary>
        private ObservableCollection<PermissaoItemLista> _valores;

        private Tipo _tipo;
        private string _stringConexao;



        public ObservableCollection<PermissaoItemLista> Valores
        {
            get => this._valores;
            // Replacing the collection also rebuilds ValoresFiltrados, so a search filter set on
            // the old view does not carry over to the new one.
            set
            {
                if (Equals(this._valores, value)) return;
                this._valores = value;
                this.OnValoresChanged();
            }
        }

        /// <summary>
        /// Serves as both input and output: it holds the existing permissions when the window opens
        /// and is replaced only when Save passes its checks. If the window is closed any other way,
        /// the caller gets the original list back.
        /// </summary>
        public List<UsuarioClientePermissaoResponse> Permissoes;

        public frmEditarPermissoes(
            List<UsuarioClientePermissaoResponse> Permissoes,
            Tipo tipo,
            string stringConexao,
            string nomeUsuario)
        {
            InitializeComponent();

            DataContext = this;

            this.Permissoes = Permissoes;
            this._stringConexao = stringConexao;
            this._tipo = tipo;
            this.NomeUsuario = nomeUsuario;
        }

        public void OnValoresChanged()
        {
            this.ValoresFiltrados = CollectionViewSource.GetDefaultView(this.Valores);
        }

        public string LegendaTitulo
        {
            get
            {
                // Returns an empty string until Window_Loaded has filled DescricaoTipo.
                if (DescricaoTipo != null && NomeUsuario != null) return
                    $"Selecione quais {DescricaoTipo.ToLower()} o usuário {NomeUsuario} poderá visualizar.";

                return "";
            }
        }

        public string DescricaoTipo { get; set; }

        public string NomeUsuario { get; set; }

        public string DescricaoTodos { get; private set; }

        public string DescricaoSelecionados { get; private set; }

        public string DescricaoQuantidadeSelecionados { get; set; }

        public string DescricaoValoresSelecionados { get; set; }

        public string AvisoTodas { get; private set; }

        public bool PermissaoTodas { get; set; }

        public bool PermissaoAlgumas { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;

        public ICollectionView ValoresFiltrados { get; set; }

        #region Eventos

        /// <summary>
        /// The method is async void, so every exception is caught here, shown to the user and
        /// followed by closing the window instead of escaping the handler.
        /// </summary>
        private async void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Log.Information("[Editar permissões]: Iniciando...");

            try
            {
                DescricaoTipo = this._tipo.DescricaoPlural;
                DescricaoTodos = this._tipo.Genero == eGenero.Masculino ? $"Todos os {this._tipo.DescricaoPlural.ToLower()}" : $"Todas as {this._tipo.DescricaoPlural.ToLower()}";
                DescricaoSelecionados = this._tipo.Genero == eGenero.Masculino ? "Apenas os selecionados" : "Apenas as selecionadas";
                AvisoTodas = this._tipo.Genero == eGenero.Masculino ? $"O usuário poderá visualizar todos os {this._tipo.DescricaoPlural.ToLower()}." : $"O usuário poderá visualizar todas as {this._tipo.DescricaoPlural.ToLower()}."; 
                await CarregaListaAsync();
                // These two calls read Valores, so they must run after the list has loaded.
                AtualizaStatusSelecoes();
                this.AtualizaCheckSelecaoTodos();

                Log.Information("[Editar permissões]: Iniciado com sucesso");
            }
            catch (System.Exception ex)
            {
                Log.Error(ex, "[Editar permissões]: Erro");
                MessageBox.Show(
                    "Ocorreu um problema ao carregar esta tela.\n\nDetalhes: " + ex.Message,
                    "Erro",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error
                );
                Close();
            }
            finally
            {
                Log.Information("[Editar permissões]: Finalizado");
            }
        }

        private void AtualizaCheckSelecaoTodos()
        {
            // No marked item means the user may see everything; one or more marked items switches
            // to restricted mode. The two flags are always opposites.
            PermissaoTodas = !Valores.Any(v => v.Selecionado);

            PermissaoAlgumas = !PermissaoTodas;
        }

        private async System.Threading.Tasks.Task CarregaListaAsync()
        {
            // Permissions store the column type as an int, so the enum is cast to compare like
            // with like.
            int tipoColunaEsperado = (int)this._tipo.TipoColuna;

            string[] itensSelecionados = this.Permissoes
                .Where(tipo => tipo.Tipo == tipoColunaEsperado)
                .Select(tipo => tipo.Valor)
                .ToArray();

            // Items whose value appears in itensSelecionados start out marked.
            var itens = PermissaoItemLista.GetItems(
                lista: await Tipo.GetElementosAsync(
                    stringConexao: this._stringConexao,
                    tipo: this._tipo
                ),
                itensSelecionados: itensSelecionados
            );

            this.Valores = new ObservableCollection<PermissaoItemLista>(itens);
        }

        private void GridDetalhes_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            DataGrid dataGrid = sender as DataGrid;
            if (dataGrid == null || dataGrid.SelectedValue == null)
                return;

            PermissaoItemLista itemLista = dataGrid.SelectedValue as PermissaoItemLista;
            if (itemLista == null) return;

            // A click toggles the row's mark rather than selecting the row.
            itemLista.Selecionado = !itemLista.Selecionado;

            // Clearing the selection lets the same row be clicked again to toggle it back; the
            // SelectionChanged raised by this call has a null SelectedValue and returns early.
            dataGrid.UnselectAll();
            // Redraws the rows so the toggled mark shows.
            dataGrid.Items.Refresh();

            AtualizaStatusSelecoes();
        }

        private void AtualizaStatusSelecoes()
        {
            int quantidadeSelecionados = Valores.Count(v => v.Selecionado);

            if (quantidadeSelecionados == 0)
            {
                DescricaoQuantidadeSelecionados = "";
                DescricaoValoresSelecionados = "";
                return;
            }

            // With 1 marked item the singular description is used; with 2 or more, the plural.
            string descricaoSelecionados = quantidadeSelecionados == 1 ? _tipo.DescricaoSingular.ToLower() : _tipo.DescricaoPlural.ToLower();

            DescricaoQuantidadeSelecionados = $"{quantidadeSelecionados} {descricaoSelecionados}";
            // Values are sorted before joining, e.g. marked "B" and "A" give "A, B".
            DescricaoValoresSelecionados = string.Join(", ", Valores
                .Where(x => x.Selecionado)
                .OrderBy(x => x.Valor)
                .Select(x => x.Valor));
        }

        private void BotaoSalvar_Click(object sender, RoutedEventArgs e)
        {
            // In restricted mode at least one item must be marked.
            if (PermissaoAlgumas)
            {
                if (Valores.Any(x => x.Selecionado) == false)
                {
                    MessageBox.Show(
                        "Você optou por restringir as informações do usuário, porém não selecionou nenhum item na lista.",
                        "Aviso",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning
                    );

                    return;
                }
            }

            if (PermissaoAlgumas)
            {
                // Restricted mode with every item marked is rejected, because it grants the same
                // as "all".
                if (Valores.Any(x => x.Selecionado == false) == false)
                {
                    MessageBox.Show(
                        "Você optou por restringir as informações do usuário, porém selecionou todos os itens da lista.",
                        "Aviso",
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning
                    );

                    return;
                }
            }

            // In "all" mode the result is an empty list and any marks are dropped; otherwise each
            // marked item becomes a permission of this column type.
            this.Permissoes = PermissaoTodas
                ? new List<UsuarioClientePermissaoResponse>()
                : Valores
                    .Where(v => v.Selecionado)
                    .Select(v => new UsuarioClientePermissaoResponse
                    {
                        Tipo = (int) _tipo.TipoColuna,
                        Valor = v.Valor,
                    })
                    .ToList();

            Close();
        }

        private void BuscaBox_BuscaAtualizada(object sender, BuscaAtualizadaEventArgs e)
        {
            if (this.ValoresFiltrados == null) return;
            
            // A new predicate replaces the previous one on each search update.
            this.ValoresFiltrados.Filter = x =>
            {
                PermissaoItemLista item = x as PermissaoItemLista;

                if (item == null) return false;

                // Substring match that ignores case and accents, e.g. "sao" matches "São Paulo";
                // an empty search text matches every item.
                return CultureInfo.CurrentCulture.CompareInfo.IndexOf(item.Valor, e.Texto, CompareOptions.IgnoreCase | CompareOptions.IgnoreNonSpace) >= 0;
            };
        }
        #endregion
    }
}

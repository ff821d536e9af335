/*
 * Builds a funnel view where each column is one drill-down step over the sales data, and each new
 * column is filtered by the item picked in the column before it. The column list starts as a
 * single column whose selection and value types come from the user preferences and the logged-in
 * user's permissions. When an item is picked in any column, every later column is dropped and a
 * new column is appended with the picked filters. The view then scrolls to the right end and
 * raises FiltrosRapidosAlterados with the active filters. Clipboard copying of the grids follows
 * the export permission given at construction.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Analise.Funil
{
    public partial class FunilView : UserControl, IModulo, IDisposable, INotifyPropertyChanged
    {

        #region Plugin

        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;

        private Database? _virtualDatabase;
        public Database? VirtualDatabase
        {
            get { return _virtualDatabase; }
            private set
            {
                // Equals skips the notifications when the same instance is assigned again.
                if (Equals(_virtualDatabase, value)) return;
                _virtualDatabase = value;
                // PossuiResultado is derived from VirtualDatabase, so it must be re-announced
                // whenever the database changes.
                OnPropertyChanged(nameof(PossuiResultado));
                OnPropertyChanged(nameof(VirtualDatabase));
            }
        }

        #endregion

        #region Propriedades

        private double _larguraMinimaTelaGrande = 800;
        public double LarguraMinimaTelaGrande
        {
            get { return _larguraMinimaTelaGrande; }
            set
            {
                if (_larguraMinimaTelaGrande == value) return;
                _larguraMinimaTelaGrande = value;
                OnPropertyChanged(nameof(LarguraMinimaTelaGrande));
            }
        }

        /// <summary>
        /// Ordered funnel stages from left to right; index 0 is the initial column and each later
        /// column carries the filters chosen in the one before it.
        /// </summary>
        private ObservableCollection<ColunaFunil>? _colunas;
        public ObservableCollection<ColunaFunil>? Colunas
        {
            get { return _colunas; }
            private set
            {
                if (Equals(_colunas, value)) return;
                _colunas = value;
                OnPropertyChanged(nameof(Colunas));
            }
        }

        private DataGridClipboardCopyMode _tipoCopiaDatagrid;
        public DataGridClipboardCopyMode TipoCopiaDatagrid
        {
            get { return _tipoCopiaDatagrid; }
            set
            {
                if (_tipoCopiaDatagrid == value) return;
                _tipoCopiaDatagrid = value;
                OnPropertyChanged(nameof(TipoCopiaDatagrid));
            }
        }

        public event PropertyChangedEventHandler? PropertyChanged;

        #endregion

        #region IModule
        public eModulo TipoModulo => eModulo.Funil;

        public string? Nome => "Funil";

        public ImageSource? Icone => (ImageSource)FindResource("IconeMenuFunil");

        public bool PermiteFiltros => true;

        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosSelecionadosAlterados;
        public event EventHandler? DadosAtualizados;
        public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;


        private bool _telaCheia;
        public bool TelaCheia
        {
            get { return _telaCheia; }
            set
            {
                if (_telaCheia == value) return;
                _telaCheia = value;
                OnPropertyChanged(nameof(TelaCheia));
            }
        }


        private bool _estaProcessando;
        public bool EstaProcessando
        {
            get { return _estaProcessando; }
            set
            {
                if (_estaProcessando == value) return;
                _estaProcessando = value;
                OnPropertyChanged(nameof(EstaProcessando));
            }
        }

        private bool _telaGrande = false;
        public bool TelaGrande
        {
            get { return _telaGrande; }
            set
            {
                if (_telaGrande == value) return;
                _telaGrande = value;
                OnPropertyChanged(nameof(TelaGrande));
            }
        }

        /// <summary>
        /// False only when a database is set and its Vendas is empty; a null database counts as
        /// having results.
        /// </summary>
        public bool PossuiResultado => VirtualDatabase == null || VirtualDatabase.Vendas.Any();

        public bool PermiteBusca => false;
        public bool PermiteData => true;
        #endregion

        /// <summary>
        /// The database is assigned before the try, so it is kept even if building the columns
        /// fails; in that case the error is logged, a message is shown, and Colunas stays null.
        /// </summary>
        public FunilView(Database database, bool permiteExportar)
        {
            InitializeComponent();
            VirtualDatabase = database;
            try
            {
                PermissoesCompartilhamento(permiteExportar);
                Colunas = GetColunaInicial();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Funil]: Erro ao carregar");
                MessageBox.Show("Desculpe, não foi possível carregar as informações desse módulo.\n\nCaso o problema persista, tenta reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        private void PermissoesCompartilhamento(bool permiteExportar)
        {
            // With export allowed, copies include the column headers; otherwise clipboard copy is
            // disabled.
            TipoCopiaDatagrid = permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Log.Information($"[Funil]: Iniciando...");
            try
            {
                // A telemetry failure is caught here and reported to the user as a module load
                // error.
                TelemetriaStorage.RegistrarEvento("Funil");
                Log.Information("[Funil]: Carregado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Funil]: Erro");
                MessageBox.Show("Desculpe, houve um problema ao carregar esse módulo.\n\nSe o problema persistir, tente reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                Log.Information($"[Funil]: Finalizado");
            }
        }

        public void Dispose()
        {
            // Nothing is held that needs releasing.
            return;
        }

        public Task Atualiza()
        {
            // Discards any drill-down and rebuilds the single initial column, so the preferences
            // are re-read on every refresh.
            Colunas = GetColunaInicial();
            ControleScroll.ScrollToRightEnd();
            return Task.CompletedTask;
        }

        private void TabelaControl_ItemSelecionado(object sender, ItemSelecionadoEventArgs e)
        {
            // Only events from a control whose Tag is the column it renders are handled; any other
            // sender is ignored.
            if (sender is not UserControl uc) return;
            if (uc.Tag is not ColunaFunil coluna) return;
            try
            {
                void RemoverColunasOrdenadamente(ColunaFunil coluna)
                {
                    // Picking in the last column removes nothing; the new column is simply
                    // appended.
                    if (EhUltimaColuna()) return;
                    bool removeNext = false;
                    var ToDelete = new List<ColunaFunil>();
                    // The flag is set after the check, so the clicked column itself is kept and
                    // only columns after it are collected; with A, B, C, D and a click in B, C and
                    // D are removed.
                    foreach(var col in Colunas!)
                    {
                        if (removeNext) ToDelete.Add(col);
                        if (col.Key.Equals(coluna.Key)) removeNext = true;
                    }
                    // Removal happens after the loop because changing the collection while
                    // enumerating it would throw.
                    ToDelete.ForEach(c => Colunas!.Remove(c));
                }

                bool EhUltimaColuna()
                {
                    // Compares against the clicked column captured from the handler, matched by
                    // Key.
                    return Colunas!.Last().Key.Equals(coluna.Key);
                }

                void AdicionarProximaColuna(eTipoSelecao selecaoAtual, eTipoSelecao valorAtual)
                {
                    //Precisa ter algum filtro antes de adicionar mais outra coluna
                    if (e.Filtros == null || e.Filtros.Count == 0) return;

                    // The new column's selection type follows the preference map for the current
                    // selection, its value type is carried over, and it keeps the current
                    // selection and its filters.
                    Colunas!.Add(new(GetProximaSelecao(selecaoAtual), valorAtual, false, selecaoAtual, e.Filtros ?? []));
                }

                void AtualizarScroll()
                {
                    ControleScroll.ScrollToRightEnd();
                }

                // Runs after the removal and addition, so the count reflects the final column
                // list.
                void AlterarFiltrosEventArgs()
                {
                    //Caso reste apenas uma coluna, precisa limpar os filtros
                    List<Filtro> filtros = (Colunas!.Count == 1) ? [] : e.Filtros!;
                    FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtros));
                }

                // Order matters: truncating first puts the new column directly after the clicked
                // one, scrolling after the add brings it into view, and the event is raised last
                // so the count is final.
                RemoverColunasOrdenadamente(coluna);
                AdicionarProximaColuna(e.Selecao, e.Valor);
                AtualizarScroll();
                AlterarFiltrosEventArgs();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Funil]: Erro ao selecionar item");
                MessageBox.Show("Desculpe, não foi possível carregar algumas informações desse relatório.\n\nCaso o problema persista, por favor entre em contato com nosso suporte em cyreren.com.br.",
                    "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// The user's preference map gives the next drill-down type for each selection type; a type
        /// missing from the map falls back to Cliente.
        /// </summary>
        private static ValraRen.Views.Controls.PopupSelecao.eTipoSelecao GetProximaSelecao(ValraRen.Views.Controls.PopupSelecao.eTipoSelecao tipoSelecao)
        {
            var dict = Preferencias.GetPreferencias().Funil_ProximoTipoSelecao;
            if (dict.ContainsKey(tipoSelecao)) return dict[tipoSelecao];
            return ValraRen.Views.Controls.PopupSelecao.eTipoSelecao.Cliente;
        }

        private static ObservableCollection<ColunaFunil> GetColunaInicial()
        {
            // Always a single column built from the initial selection type and the initial value
            // type.
            return new() { new(GetSelecaoInicial(), GetValorInicial()) };

            ValraRen.Views.Controls.PopupSelecao.eTipoSelecao GetSelecaoInicial()
            {
                return Preferencias.GetPreferencias().Funil_TipoSelecaoInicial;
            }

            ValraRen.Views.Controls.PopupSelecao.eTipoSelecao GetValorInicial()
            {
                // With no logged-in user there are no permissions to check, so Valor is returned
                // directly.
                if (SessionSettings.Usuario is null)
                    return ValraRen.Views.Controls.PopupSelecao.eTipoSelecao.Valor; // Valor padrão para viewers sem login

                var valor = Preferencias.GetPreferencias().Funil_ValorSelecao;
                // A preferred Valor is downgraded to Quantidade when the user may not view values;
                // any other preference is returned unchanged.
                if (valor == ValraRen.Views.Controls.PopupSelecao.eTipoSelecao.Valor && SessionSettings.Usuario.PermiteVisualizarValor == false) return ValraRen.Views.Controls.PopupSelecao.eTipoSelecao.Quantidade; // Força a quantidade se o usuário não tem acesso a valor
                return valor;
            }
        }
    }
}

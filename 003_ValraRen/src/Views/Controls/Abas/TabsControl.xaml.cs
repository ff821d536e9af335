using ValraRen.Storages;
using ValraRen.Views.Pagina;
using Cyreren.Helpers;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Controls.Abas
{
    /// <summary>
    /// Lógica interna para TabsControl.xaml
    /// </summary>
    public partial class TabsControl : UserControl, IDisposable, INotifyPropertyChanged
    {
        private bool _estaMaximizado;
        /// <summary>
        /// Holds tabs in opening order. SelecionaAba, SelecionaProximaAba and the pnAbas insert
        /// position all work from indexes into this list.
        /// </summary>
        private readonly List<Tab> _abas;
        private PaginaView _paginaAtual;
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Gets or sets valor que informa se o aplicativo está em tela cheia
        /// </summary>
        public bool EstaMaximizado
        {
            get => _estaMaximizado;
            set
            {
                if (_estaMaximizado == value)
                {
                    return;
                }

                _estaMaximizado = value;
                // Raised only on an actual change, since the early return skips equal values.
                this.NotificarMudanca(nameof(this.EstaMaximizado));
            }
        }

        /// <summary>
        /// Gets o valor da altura da área das abas
        /// </summary>
        public double AlturaAreaTitulo => pnAbas.ActualHeight;

        /// <summary>
        /// Gets coleção de abas
        /// </summary>
        public IEnumerable<Tab> Abas => _abas.AsEnumerable();

        /// <summary>
        /// Raised only when the tab strip's height changes, such as when the WrapPanel wraps onto
        /// another row. Width-only resizes do not raise it.
        /// </summary>
        public event EventHandler<TabsAreaHeightChangedEventArgs> TabsAreaHeightChanged;

        public TabsControl()
        {
            InitializeComponent();
            _abas = new List<Tab>();
        }

        /// <summary>
        /// Retorna a aba selecionada
        /// </summary>
        /// <returns>Aba selecionada</returns>
        public Tab GetAbaAtual() => Abas.FirstOrDefault(a => a.Selecionada);

        /// <summary>
        /// Recupera o índice da aba selecionada atualmente
        /// </summary>
        /// <returns>Índice da aba selecionada</returns>
        private int GetIndexAbaAtual() => _abas.IndexOf(GetAbaAtual());

        /// <summary>
        /// Fecha aba atual
        /// </summary>
        public void FecharAbaAtual() => FecharAba(GetAbaAtual());

        /// <summary>
        /// Seleciona a próxima disponível. Se a atual for a última, volta para a primeira.
        /// </summary>
        public void SelecionaProximaAba()
        {
            // With no selected tab the index is -1, so the next line after the check selects index
            // 0.
            var indexAtual = GetIndexAbaAtual();

            if (indexAtual == _abas.Count - 1)
            {
                SelecionaAba(0);
                return;
            }

            SelecionaAba(indexAtual + 1);
        }

        /// <summary>
        /// Fecha uma determinada aba
        /// </summary>
        /// <param name="aba">Aba a fechar</param>
        private void FecharAba(Tab aba)
        {
            // The handler is attached before FechaAba. The tab leaves pnAbas only once it becomes
            // Collapsed, not at this point.
            aba.IsVisibleChanged += (s, e) =>
            {
                if (s is not Tab tabAtual)
                {
                    return;
                }

                if (tabAtual.Visibility == Visibility.Collapsed)
                {
                    this.pnAbas.Children.Remove(tabAtual);
                }
            };

            aba.FechaAba();

            // Throws InvalidCastException if the content is not a PaginaView.
            var controleAtual = (PaginaView)aba.ControleAssociado;
            controleAtual?.Dispose();

            gridConteudo.Children.Remove(controleAtual);
            _abas.Remove(aba);

            // Selecionada still holds its value after removal from _abas. Closing the selected tab
            // moves selection to the first tab, not to a neighbour.
            if (aba.Selecionada is true && _abas.Count > 0)
            {
                SelecionaAba(0);
            }

            // Closing the last tab ends the application, so the strip is never left empty while
            // running.
            if (_abas.Count == 0)
            {
                Application.Current.Shutdown();
            }
        }

        /// <summary>
        /// Cria um nova aba e a adiciona no TabsControl
        /// </summary>
        public void AdicionarAba()
        {
            var novoControle = new PaginaView();
            this.AdicionarAba(novoControle);
        }

        /// <summary>
        /// Cria um nova aba e a adiciona no TabsControl
        /// </summary>
        public void AdicionarAba(PaginaView pagina)
        {
            this.AdicionarAba(pagina as IConteudoAba);
        }

        /// <summary>
        /// Cria um nova aba e a adiciona no TabsControl
        /// </summary>
        public void AdicionarAba(IConteudoAba controle)
        {
            // Every tab starts as "Nova análise" until the page raises TituloAlterado.
            var novaAba = new Tab("Nova análise");
            novaAba.AbaClicada += (s, e) => SelecionaAba(_abas.IndexOf(s as Tab));
            novaAba.AbaFechada += (s, e) => FecharAba(s as Tab);
            controle.TituloAlterado += (se, ev) => novaAba.Titulo = ev.NovoTitulo;
            controle.IconeAlterado += (se, ev) => novaAba.Icone = ev.Icone;
            controle.TooltipAlterado += (se, ev) => novaAba.ToolTip = ev.Tooltip;
            controle.NovaAbaAdicionada += (se, ev) => this.AdicionarAba(ev.Controle);

            // Must be set before SelecionaAba, which looks up this content in gridConteudo. The
            // content must also be a Control for the casts there.
            novaAba.ControleAssociado = controle;
            _abas.Add(novaAba);

            // Insert at Count - 1, not Add, so each new tab lands before the NovaAba element that
            // starts the panel.
            pnAbas.Children.Insert(_abas.Count - 1, novaAba);
            gridConteudo.Children.Add((Control)novaAba.ControleAssociado);

            SelecionaAba(_abas.Count - 1);

            if (_abas.Count > 1)
            {
                // Count > 1 skips the first tab, so only tabs opened beyond the first are
                // recorded.
                TelemetriaStorage.RegistrarEvento("Nova aba");
            }
        }

        /// <summary>
        /// Seleciona uma aba
        /// </summary>
        /// <param name="posicaoAba">Posição da aba a ser selecionada</param>
        private void SelecionaAba(int posicaoAba)
        {
            var novaAba = _abas[posicaoAba];
            // Exactly one tab ends up selected, matched by hash code.
            _abas.ForEach(a => a.Selecionada = a.GetHashCode() == novaAba.GetHashCode());
            gridConteudo.Children[gridConteudo.Children.IndexOf((Control)novaAba.ControleAssociado)].Visibility = Visibility.Visible;

            foreach (Control controle in gridConteudo.Children)
            {
                if (controle == novaAba.ControleAssociado)
                {
                    continue;
                }

                // Hidden rather than removed, so other pages stay in gridConteudo with their state
                // and only the chosen one renders.
                controle.Visibility = Visibility.Hidden;
            }

            _paginaAtual = (PaginaView)novaAba.ControleAssociado;
        }

        private void NovaAba_MouseLeftButtonUp(object sender, System.Windows.Input.MouseButtonEventArgs e)
        {
            AdicionarAba();
        }

        /// <summary>
        /// Recurso necessário para garantir a saída do Cyreren sem deixar resíduos na memória.
        /// </summary>
        public void Dispose()
        {
            foreach (var aba in _abas)
            {
                aba.ControleAssociado?.Dispose();
            }
        }

        private void pnAbas_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (e.PreviousSize.Height != e.NewSize.Height)
            {
                this.TabsAreaHeightChanged?.Invoke(sender, new TabsAreaHeightChangedEventArgs(e.NewSize.Height));
            }
        }

        private void ButtonMinimize_Click(object sender, RoutedEventArgs e)
        {
            if (Application.Current.MainWindow is null)
            {
                return;
            }

            Application.Current.MainWindow.WindowState = WindowState.Minimized;
        }

        private void ButtonMaximize_Click(object sender, RoutedEventArgs e)
        {
            if (Application.Current.MainWindow is null)
            {
                return;
            }

            // Toggles: Maximized goes to Normal, and any other state, including Minimized, goes to
            // Maximized.
            Application.Current.MainWindow.WindowState = Application.Current.MainWindow.WindowState == WindowState.Maximized
                                                            ? WindowState.Normal
                                                            : WindowState.Maximized;
        }

        private void ButtonClose_Click(object sender, RoutedEventArgs e)
        {
            if (Application.Current.MainWindow is null)
            {
                return;
            }

            Application.Current.MainWindow.Close();
        }

        protected void NotificarMudanca(string nomePropriedade)
        {
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nomePropriedade));
        }
    }
}

using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
namespace Views.Modulos.Acompanhamento.Controls.RankingProdutos
{
    public class RankingProdutosControl : UserControl, INotifyPropertyChanged, System.Windows.Markup.IComponentConnector
    {
        private List<RankingProdutoLinhaTabela>? _linhas;
        private decimal _valorMaximo;
        private bool _contentLoaded;
        public RankingProdutosParams? Parametros
        {
            get
            {
                return (RankingProdutosParams?)GetValue(ParametrosProperty);
            }
            set
            {
                SetValue(ParametrosProperty, value);
            }
        }
        public List<RankingProdutoLinhaTabela>? Linhas
        {
            get
            {
                return _linhas;
            }
            private set
            {
                object? atual = Linhas;
                object? novo = value;
                if (atual == novo || ((atual != null) ? atual.Equals(novo) : (novo?.GetHashCode() == null)))
                {
                    return;
                }
                _linhas = value;
                OnPropertyChanged(new PropertyChangedEventArgs("Linhas"));
            }
        }
        public decimal ValorMaximo
        {
            get
            {
                return _valorMaximo;
            }
            private set
            {
                decimal atual = ValorMaximo;
                if (atual.Equals(value))
                {
                    return;
                }
                _valorMaximo = value;
                OnPropertyChanged(new PropertyChangedEventArgs("ValorMaximo"));
            }
        }
        public event PropertyChangedEventHandler? PropertyChanged;
        public RankingProdutosControl()
        {
            InitializeComponent();
        }
        public static void ParametroAlterado(DependencyObject? dependencyObject, DependencyPropertyChangedEventArgs eventArgs)
        {
            if (!(dependencyObject is RankingProdutosControl))
            {
                return;
            }
            ((RankingProdutosControl)dependencyObject).Atualiza();
        }
        private void Atualiza()
        {
            if (Parametros == null)
            {
                return;
            }
            Linhas = (from linha in (from a in (from vendaProduto in Parametros.VendasProdutos
                                                join produto in Parametros.VirtualDatabase.ProdutosForaPeriodo
                                                on vendaProduto.ProdutoID equals produto.ID
                                                select new
                                                {
                                                    vendaProduto = vendaProduto,
                                                    produto = produto
                                                })
                                     group a.vendaProduto.Valor by a.produto.Nome into g
                                     select new RankingProdutoLinhaTabela
                                     {
                                         Produto = g.Key,
                                         Valor = g.Sum((decimal x) => x)
                                     }).OrderByDescending((RankingProdutoLinhaTabela x) => x.Valor).Take(10)
                      orderby linha.Valor descending
                      select linha).ToList();

            ValorMaximo = Linhas?.FirstOrDefault()?.Valor ?? decimal.Zero;

        }
        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "8.0.1.0")]
        public void InitializeComponent()
        {
            if (_contentLoaded)
            {
                return;
            }
            _contentLoaded = true;
            Application.LoadComponent(this, new Uri("/Cyreren BI;V88.0.0.3;component/views/modulos/acompanhamento/controls/rankingprodutos/rankingprodutoscontrol.xaml", UriKind.Relative));
        }
        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "8.0.1.0")]
        internal Delegate _CreateDelegate(Type delegateType, string handler)
        {
            return Delegate.CreateDelegate(delegateType, this, handler);
        }
        [DebuggerNonUserCode]
        [GeneratedCode("PresentationBuildTasks", "8.0.1.0")]
        [EditorBrowsable(EditorBrowsableState.Never)]
        void System.Windows.Markup.IComponentConnector.Connect(int connectionId, object target)
        {
            _contentLoaded = true;
        }
        [GeneratedCode("PropertyChanged.Fody", "4.1.0.0")]
        [DebuggerNonUserCode]
        protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            this.PropertyChanged?.Invoke(this, eventArgs);
        }

        public static readonly DependencyProperty ParametrosProperty = DependencyProperty.Register("Parametros", typeof(RankingProdutosParams), typeof(RankingProdutosControl), new FrameworkPropertyMetadata(null, ParametroAlterado));
    }
}

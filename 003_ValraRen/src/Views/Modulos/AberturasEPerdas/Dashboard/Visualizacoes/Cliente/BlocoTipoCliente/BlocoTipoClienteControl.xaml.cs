/*
 * A button showing a count for one client activity type. TipoAtividade selects the activity
 * through AtividadeFactory. Quantidade is a dependency property whose change callback updates the
 * cursor and announces Descricao. Descricao joins the count and the activity into a lowercase
 * singular or plural label.
 */
using PropertyChanged;
using ValraRen.Model;
using ValraRen.Model.Atividade;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente.BlocoTipoCliente
{
    /// <summary>
    /// Interaction logic for BlocoTipoClienteControl.xaml
    /// </summary>
    public partial class BlocoTipoClienteControl : Button, INotifyPropertyChanged
    {
        public static readonly DependencyProperty QuantidadeProperty = DependencyProperty.Register("Quantidade", typeof(int), typeof(BlocoTipoClienteControl),
            new FrameworkPropertyMetadata(default(int), FrameworkPropertyMetadataOptions.None,
                OnQuantidadeChanged));

        private eTipoAtividade _tipoAtividade;

        public event PropertyChangedEventHandler? PropertyChanged;

        /// <summary>
        /// Atividade and Descricao are computed from this value, so the attribute asks the
        /// PropertyChanged weaver to notify them as well.
        /// </summary>
        [AlsoNotifyFor(nameof(Atividade), nameof(Descricao), nameof(TipoAtividade))]
        public eTipoAtividade TipoAtividade
        {
            get => _tipoAtividade;
            set
            {
                if (_tipoAtividade == value)
                    return;

                _tipoAtividade = value;
            }//set
        }//TipoAtividade

        public int Quantidade
        {
            get => (int)GetValue(QuantidadeProperty);
            set => SetValue(QuantidadeProperty, value);
        }//Quantidade

        public IAtividade? Atividade => AtividadeFactory.GetAtividade(TipoAtividade);

        /// <summary>
        /// Only a count of exactly 1 picks the singular: 0 or 3 both give DescricaoPlural, and a
        /// null activity gives an empty string.
        /// </summary>
        public string Descricao => (Atividade is null ? "" : Quantidade == 1 ? Atividade.DescricaoSingular : Atividade.DescricaoPlural).ToLower();

        public BlocoTipoClienteControl()
        {
            InitializeComponent();
        }//BlocoTipoClienteControl

        private static void OnQuantidadeChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e) => (dependencyObject as BlocoTipoClienteControl)?.QuantidadeAtualizada();

        private void QuantidadeAtualizada()
        {
            // A null cursor makes the element use its inherited cursor, so only a nonzero count
            // shows the hand.
            Cursor = Quantidade == 0 ? null : Cursors.Hand;
            // Descricao depends on Quantidade but is not itself notified by the dependency
            // property, so it is announced here by hand.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Descricao)));
        }
    }
}

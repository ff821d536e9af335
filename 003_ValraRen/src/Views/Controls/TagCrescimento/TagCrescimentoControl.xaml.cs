/*
 * A growth tag that picks a text brush from the sign of a numeric value. Positive values, negative
 * values, and zero or null map to three brushes that are read once from application resources, and
 * an explicit CorTexto overrides that choice. The change callbacks of Valor and CorTexto both lead
 * into AtualizaCorTexto, which writes CorFonte, a notifying property for bindings. ValorFormatado
 * and FundoTransparente do not affect the color.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Cyreren.Helpers;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Controls.TagCrescimento
{
    /// <summary>
    /// Lógica interna para TagCrescimentoControl.xaml
    /// </summary>
    public partial class TagCrescimentoControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Shared by all instances and set in the static constructor, so they stay fixed for as
        /// long as the type is loaded.
        /// </summary>
        private static readonly SolidColorBrush CorEvolucaoNeutra;
        private static readonly SolidColorBrush CorEvolucaoNegativa;
        private static readonly SolidColorBrush CorEvolucaoPositiva;

        /// <summary>
        /// The dependency property system needs a static callback, so this one casts to the control
        /// and hands off to the instance method.
        /// </summary>
        private static void OnValorChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            if (dependencyObject is TagCrescimentoControl controle)
                controle.OnValorChanged();
        }

        public static readonly DependencyProperty ValorProperty =
            DependencyProperty.Register("Valor", typeof(object), typeof(TagCrescimentoControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnValorChanged));

        public object Valor
        {
            get => GetValue(ValorProperty);
            set => SetValue(ValorProperty, value);
        }


        public static readonly DependencyProperty ValorFormatadoProperty =
            DependencyProperty.Register("ValorFormatado", typeof(string), typeof(TagCrescimentoControl), new FrameworkPropertyMetadata(null));

        public string ValorFormatado
        {
            get => (string) GetValue(ValorFormatadoProperty);
            set => SetValue(ValorFormatadoProperty, value);
        }

        private bool fundoTransparente;
        public bool FundoTransparente
        {
            get => fundoTransparente;

            set
            {
                if (fundoTransparente == value)
                    return;

                fundoTransparente = value;

                OnPropertyChanged();
            }
        }

        private static void OnCorTextoChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            if (dependencyObject is TagCrescimentoControl controle)
                controle.OnCorTextoChanged();
        }

        public static readonly DependencyProperty CorTextoProperty =
            DependencyProperty.Register("CorTexto", typeof(Brush), typeof(TagCrescimentoControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnCorTextoChanged));

        public Brush CorTexto
        {
            get => (Brush) GetValue(CorTextoProperty);
            set => SetValue(CorTextoProperty, value);
        }

        /// <summary>
        /// Written only by AtualizaCorTexto. It stays null until Valor or CorTexto first changes,
        /// because neither callback runs for the default values.
        /// </summary>
        private Brush corFonte;
        public Brush CorFonte
        {
            get => corFonte;
            private set
            {
                if (Equals(corFonte, value))
                    return;

                corFonte = value;

                OnPropertyChanged();
            }
        }

        #region Construtor

        public TagCrescimentoControl()
        {
            InitializeComponent();
        }

        #endregion

        private void OnValorChanged()
        {
            AtualizaCorTexto();
        }
        private void OnCorTextoChanged()
        {
            AtualizaCorTexto();
        }

        /// <summary>
        /// Valor must be something Convert.ToDecimal accepts, such as a number or a numeric string.
        /// Example: 2.5 gives the positive brush, -0.1 the negative one, and 0 or null the neutral
        /// one.
        /// </summary>
        private static Brush GetCorFonte(object valor)
        {
            if (valor == null)
                return CorEvolucaoNeutra;

            var valorDecimal = Convert.ToDecimal(valor);

            if (valorDecimal > decimal.Zero)
                return CorEvolucaoPositiva;
            if (valorDecimal < decimal.Zero)
                return CorEvolucaoNegativa;

            return CorEvolucaoNeutra;
        }

        private void AtualizaCorTexto()
        {
            // A non-null CorTexto always wins; setting it back to null falls back to the
            // sign-based brush for the current Valor.
            CorFonte = CorTexto ?? GetCorFonte(Valor);
        }

        static TagCrescimentoControl()
        {
            // FindResource throws when a key is missing, and this runs before the first instance
            // is created, so all three keys must already be in application resources by then.
            CorEvolucaoNeutra = (SolidColorBrush) Application.Current.FindResource("CorEvolucaoNeutraSolid");
            CorEvolucaoNegativa = (SolidColorBrush) Application.Current.FindResource("CorEvolucaoNegativaSolid");
            CorEvolucaoPositiva = (SolidColorBrush) Application.Current.FindResource("CorEvolucaoPositivaSolid");
        }

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
    }
}

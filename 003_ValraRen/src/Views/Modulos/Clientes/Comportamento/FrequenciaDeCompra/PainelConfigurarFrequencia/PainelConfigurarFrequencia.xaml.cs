/*
 * Lets the user edit two buy-frequency thresholds in a side panel. Setting Options copies its
 * starting values into the two text boxes. Clicking apply parses them back with the current
 * culture, warns on invalid or negative input, stores both in the saved preferences and then
 * raises ParametrosAtualizados with the same values. Closing only raises BotaoFecharClicado.
 */
using System;
using System.Globalization;
using System.Windows;
using ValraRen.Model;
using ValraRen.Services;

namespace ValraRen.Views.Modulos.Clientes.Comportamento.FrequenciaDeCompra.PainelConfigurarFrequencia
{
    /// <summary>
    /// Side panel of the buy-frequency screen: minimum days with purchases and minimum value per
    /// day. Applying saves both to the preferences and raises ParametrosAtualizados.
    /// </summary>
    public partial class PainelConfigurarFrequencia : Painel
    {
        public static readonly DependencyProperty OptionsProperty = DependencyProperty.Register(nameof(Options),
            typeof(PainelConfiguracoesFrequenciaOptions), typeof(PainelConfigurarFrequencia), new PropertyMetadata(null, OnOptionsChanged));

        public PainelConfiguracoesFrequenciaOptions? Options
        {
            get => (PainelConfiguracoesFrequenciaOptions?)GetValue(OptionsProperty);
            set => SetValue(OptionsProperty, value);
        }

        public override event EventHandler? BotaoFecharClicado;
        public event EventHandler<ConfiguracoesFrequenciaAlteradasEventArgs>? ParametrosAtualizados;

        public PainelConfigurarFrequencia()
        {
            InitializeComponent();
        }

        private static void OnOptionsChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Setting Options to null leaves the boxes' current text unchanged.
            if (d is PainelConfigurarFrequencia painel && e.NewValue is PainelConfiguracoesFrequenciaOptions options)
            {
                // Uses the same culture that Aplicar_Click parses with, so the text round-trips;
                // e.g. 12.5 shows as "12,5" under a comma-decimal culture and parses back to 12.5.
                painel.MinimoDias.Text = options.NumeroMinimoDeDiasComComprasInicial.ToString(CultureInfo.CurrentCulture);
                painel.ValorMinimo.Text = options.ValorMinimoDiaInicial.ToString(CultureInfo.CurrentCulture);
            }
        }

        private void Aplicar_Click(object sender, RoutedEventArgs e)
        {
            // Zero is accepted and negatives are rejected. Integer style refuses decimals in the
            // day count. If the day count fails, the value is never parsed.
            if (!int.TryParse(MinimoDias.Text, NumberStyles.Integer, CultureInfo.CurrentCulture, out var minimoDias) || minimoDias < 0
                || !decimal.TryParse(ValorMinimo.Text, NumberStyles.Number, CultureInfo.CurrentCulture, out var valorMinimo) || valorMinimo < 0)
            {
                MessageBox.Show("Informe números válidos.", "Frequência de compras", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // Saved before raising the event, so the preferences already hold the new values when
            // handlers run.
            var preferencias = Preferencias.GetPreferencias();
            preferencias.FrequenciaDeCompras_MinimoPedidos = minimoDias;
            preferencias.FrequenciaDeCompras_ValorMinimoDia = valorMinimo;
            preferencias.Salvar();

            ParametrosAtualizados?.Invoke(this, new ConfiguracoesFrequenciaAlteradasEventArgs(minimoDias, valorMinimo));
        }

        /// <summary>
        /// The panel does not hide itself; closing is left to the subscriber.
        /// </summary>
        private void Fechar_Click(object sender, RoutedEventArgs e) => BotaoFecharClicado?.Invoke(this, EventArgs.Empty);
    }
}

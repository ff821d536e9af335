/*
 * Runs the value step of a goal-creation wizard: the user types an amount as text with a comma as
 * the decimal separator, and the view shows it as currency and decides whether "advance" is
 * allowed. The amount is written back to the shared MetaCreateRequest before the step raises
 * ProximaEtapaInvocada or EtapaAnteriorInvocada. On load, it shifts the goal's period back one
 * year and shows that period's total as a reference. It reads the total through Valor over the
 * virtual database.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Model.Elemento;
using ValraRen.Services.MetaServices;
using Cyreren.Helpers.Extensions;
using System.ComponentModel;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using Valor = ValraRen.Model.Elemento.Valor;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta
{
    public partial class ValorView : UserControl, IEtapaNovaMeta, INotifyPropertyChanged
    {
        /// <summary>
        /// Request being built across the wizard steps; this step reads Valor, DataInicio and
        /// DataFim and writes Valor back.
        /// </summary>
        MetaCreateRequest _meta;
        VirtualDatabase.DataModel.Database _virtualDatabase;

        /// <summary>
        /// Raw text as typed, for example "12,50"; it is parsed only when needed.
        /// </summary>
        string valor;
        decimal valorAnoPassado;
        string descricaoPeriodoAnoPassado;

        public eEtapa Etapa => eEtapa.Valor;
        public string Valor
        {
            get { return valor; }
            set
            {
                // ValorFormatado and BotaoAvancarHabilitado are computed from this text, so both
                // are notified on every real change.
                if (string.Equals(valor, value, StringComparison.Ordinal)) return;
                valor = value;
                NotifyPropertyChanged(nameof(ValorFormatado));
                NotifyPropertyChanged(nameof(BotaoAvancarHabilitado));
                NotifyPropertyChanged(nameof(Valor));
            }
        }
        public string ValorFormatado { get { return GetValorFormatado(Valor); } }
        public decimal ValorAnoPassado
        {
            get { return valorAnoPassado; }
            set { if (Equals(valorAnoPassado, value)) return; valorAnoPassado = value; NotifyPropertyChanged(nameof(ValorAnoPassado)); }
        }
        public bool BotaoAvancarHabilitado
        {
            get
            {
                decimal valorDecimal;
                // Commas become dots and the text is parsed as en-US, so "12,50" becomes "12.50",
                // which is 12.50 > 0 and enables the button; blank text, unparseable text and "0"
                // keep it disabled.
                return !string.IsNullOrWhiteSpace(Valor)
                && decimal.TryParse(Valor.Replace(",", "."), NumberStyles.Number, new CultureInfo("en-US"), out valorDecimal)
                && valorDecimal > 0;
            }
        }
        public string DescricaoPeriodoAnoPassado
        {
            get { return descricaoPeriodoAnoPassado; }
            set { if (string.Equals(descricaoPeriodoAnoPassado, value, StringComparison.Ordinal)) return; descricaoPeriodoAnoPassado = value; NotifyPropertyChanged(nameof(DescricaoPeriodoAnoPassado)); }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler ProximaEtapaInvocada;
        public event EventHandler EtapaAnteriorInvocada;

        public ValorView(MetaCreateRequest meta, VirtualDatabase.DataModel.Database virtualDatabase)
        {
            ArgumentNullExceptionExtensions.ThrowIfNull(meta, virtualDatabase);

            _meta = meta;
            _virtualDatabase = virtualDatabase;

            // Turns the stored decimal into the comma form the parser expects, and does it before
            // InitializeComponent so bindings see the value from the start.
            Valor = _meta.Valor.ToString().Replace(".", ",");

            InitializeComponent();
        }

        /// <summary>
        /// Returns a zero-currency string for blank or unparseable text instead of failing, so the
        /// display stays valid while the user types.
        /// </summary>
        string GetValorFormatado(string valor)
        {
            if (string.IsNullOrWhiteSpace(valor))
            {
                return "R$ 0,00";
            }

            if (!decimal.TryParse(valor.Replace(",", "."), NumberStyles.Number, new CultureInfo("en-US"), out decimal valorDouble))
            {
                return "R$ 0,00";
            }

            // "C" formats with the current culture's currency settings.
            return valorDouble.ToString("C");
        }
        void BotaoAvancar_Click(object sender, RoutedEventArgs e)
        {
            AtualizarMeta();
            ProximaEtapaInvocada?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Throws on unparseable text; the advance path calls it directly, while the back path
        /// checks the text before calling.
        /// </summary>
        void AtualizarMeta()
        {
            if (!decimal.TryParse(Valor.Replace(",", "."), NumberStyles.Number, new CultureInfo("en-US"), out decimal metaValor))
            {
                throw new Exception("Erro ao atualizar meta, valor inválido.");
            }

            _meta.Valor = metaValor;
        }

        void BotaoVoltar_Click(object sender, RoutedEventArgs e)
        {
            // Going back saves the text only when it parses, so invalid input leaves the request's
            // previous Valor in place instead of throwing.
            if (!string.IsNullOrWhiteSpace(Valor)
                && decimal.TryParse(Valor.Replace(",", "."), NumberStyles.Number, new CultureInfo("en-US"), out _))
            {
                AtualizarMeta();
            }
            EtapaAnteriorInvocada?.Invoke(this, EventArgs.Empty);
        }

        void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            ValorTextBox.Focus();
            CarregaValorAnoPassado();


            void CarregaValorAnoPassado()
            {
                // The reference period is the goal's own start and end dates moved back one year.
                var inicio = _meta.DataInicio.AddYears(-1);
                var fim = _meta.DataFim.AddYears(-1);

                // Periods longer than 365 days get no reference: the description is cleared and
                // the value is set to 0.
                if (inicio.DiasAte(fim) > 365)
                {
                    DescricaoPeriodoAnoPassado = "";
                    ValorAnoPassado = 0;
                    return;
                }

                DescricaoPeriodoAnoPassado = inicio.ToShortDateString() + " à " + fim.ToShortDateString();

                // Total taken from the virtual database for the shifted range, converted to
                // decimal for display.
                ValorAnoPassado = Convert.ToDecimal(new Valor(_virtualDatabase).GetTotal(inicio, fim));
            }
        }

        protected void NotifyPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}

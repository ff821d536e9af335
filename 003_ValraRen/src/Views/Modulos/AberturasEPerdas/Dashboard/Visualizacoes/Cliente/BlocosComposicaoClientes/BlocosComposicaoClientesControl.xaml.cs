/*
 * Turns a dictionary of client counts per activity type into counts, shares of the total and
 * period labels that the control exposes as read-only properties. Setting Valores fires
 * OnValoresChanged, which recomputes every derived value through ValoresAtualizados. The period
 * labels come from activity settings read from preferences on each recompute. A command raises
 * ExibirClientes with the chosen activity type so the host can react.
 */
using PropertyChanged;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ValraRen.Model;
using ValraRen.Helpers;

namespace Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente.BlocosComposicaoClientes
{
    public partial class BlocosComposicaoClientesControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Defaults to null, so nothing is computed until a dictionary is assigned; each new value
        /// runs OnValoresChanged.
        /// </summary>
        public static readonly DependencyProperty ValoresProperty =
            DependencyProperty.Register("Valores", typeof(Dictionary<eTipoAtividade, int>), typeof(BlocosComposicaoClientesControl),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnValoresChanged));
        public Dictionary<eTipoAtividade, int> Valores
        {
            get => (Dictionary<eTipoAtividade, int>)GetValue(ValoresProperty);
            set => SetValue(ValoresProperty, value);
        }
        /// <summary>
        /// Static because dependency-property callbacks are static; the safe cast skips any object
        /// that is not this control.
        /// </summary>
        private static void OnValoresChanged(DependencyObject dependencyObject,
                   DependencyPropertyChangedEventArgs e)
        {
            (dependencyObject as BlocosComposicaoClientesControl)?.ValoresAtualizados();
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public int QuantidadeAtivos { get; private set; }
        public int QuantidadeNovos { get; private set; }
        public int QuantidadeRecuperados { get; private set; }
        public int QuantidadeQuaseInativos { get; private set; }
        public int QuantidadeInativos { get; private set; }
        public float PercentualAtivados { get; private set; }
        public float PercentualEmAlerta { get; private set; }
        public float PercentualPerdidos { get; private set; }
        public float PercentualAtivos { get; private set; }
        public float PercentualNovos { get; private set; }
        public float PercentualRecuperados { get; private set; }
        public float PercentualQuaseInativos { get; private set; }
        public float PercentualInativos { get; private set; }
        public string DescricaoPeriodoAtivo { get; private set; }
        public string DescricaoPeriodoNovo { get; private set; }
        public string DescricaoPeriodoQuaseInativo { get; private set; }
        public string DescricaoPeriodoInativo { get; private set; }

        /// <summary>
        /// A null Valores returns early and keeps the earlier values. Each of the five keys must be
        /// present or the indexer throws KeyNotFoundException. total sums every entry in the
        /// dictionary, not only these five.
        /// </summary>
        private void ValoresAtualizados()
        {
            if (Valores == null)
                return;
            var total = Valores.Sum(x => x.Value);

            QuantidadeAtivos = Valores[eTipoAtividade.Ativo];
            QuantidadeNovos = Valores[eTipoAtividade.Novo];
            QuantidadeRecuperados = Valores[eTipoAtividade.Recuperado];
            QuantidadeQuaseInativos = Valores[eTipoAtividade.QuaseInativo];
            QuantidadeInativos = Valores[eTipoAtividade.Inativo];
            
            // Results are fractions from 0 to 1, not times 100. Example: Ativo 5, Novo 2,
            // Recuperado 3, QuaseInativo 4, Inativo 6 gives total 20, so Ativados is 10/20 = 0.5,
            // EmAlerta 0.2 and Perdidos 0.3. The division is in float, so a total of 0 yields NaN
            // or infinity instead of throwing.
            PercentualAtivados = Convert.ToSingle(QuantidadeAtivos + QuantidadeNovos + QuantidadeRecuperados) / total;
            PercentualEmAlerta = Convert.ToSingle(QuantidadeQuaseInativos) / total;
            PercentualPerdidos = Convert.ToSingle(QuantidadeInativos) / total;
            PercentualAtivos = Convert.ToSingle(QuantidadeAtivos) / total;
            PercentualNovos = Convert.ToSingle(QuantidadeNovos) / total;
            PercentualRecuperados = Convert.ToSingle(QuantidadeRecuperados) / total;
            PercentualQuaseInativos = PercentualEmAlerta;
            PercentualInativos = PercentualPerdidos;

            // Read on every update, so later preference changes show up on the next assignment of
            // Valores.
            var configuracoesAtividade = ConfiguracoesAtividade.GetFromPreferences();

            // Exactly 1 gives the singular "1 mês"; any other number, 0 included, gives "N meses".
            // The active label uses the same months-to-almost-inactive setting as the
            // almost-inactive label.
            DescricaoPeriodoAtivo = configuracoesAtividade.MesesParaSeTornarQuaseInativo == 1 ? $"1 mês" : $"{configuracoesAtividade.MesesParaSeTornarQuaseInativo} meses";
            DescricaoPeriodoNovo = configuracoesAtividade.MesesConsideradoNovo == 1 ? $"1 mês" : $"{configuracoesAtividade.MesesConsideradoNovo} meses";
            DescricaoPeriodoQuaseInativo = configuracoesAtividade.MesesParaSeTornarQuaseInativo == 1 ? $"1 mês" : $"{configuracoesAtividade.MesesParaSeTornarQuaseInativo} meses";
            DescricaoPeriodoInativo = configuracoesAtividade.MesesParaSeTornarInativo == 1 ? $"1 mês" : $"{configuracoesAtividade.MesesParaSeTornarInativo} meses";
        }

        public BlocosComposicaoClientesControl()
        {
            this.InitializeComponent();
        }
        public event EventHandler<ExibirClientesEventArgs> ExibirClientes;
        /// <summary>
        /// A new Command is built each time the property is read. Running it does nothing if no
        /// handler is attached to ExibirClientes.
        /// </summary>
        public ICommand ExibirClientesCommand => new Command<eTipoAtividade>(
            (eTipoAtividade tipoAtividade) => { this.ExibirClientes?.Invoke(this, new ExibirClientesEventArgs(tipoAtividade)); return; });
    }
}

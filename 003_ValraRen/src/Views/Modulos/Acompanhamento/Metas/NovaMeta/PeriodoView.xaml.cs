/*
 * Edits the goal's start and end dates as DateTime properties and converts them to and from the
 * request's DateOnly fields. Back and next both copy the dates into the request first, so they are
 * kept whichever way the user moves.
 */
using ValraRen.Services.MetaServices;
using Cyreren.Helpers.Extensions;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta
{
    public partial class PeriodoView : UserControl, IEtapaNovaMeta, INotifyPropertyChanged
    {
        private MetaCreateRequest _meta;
        public eEtapa Etapa => eEtapa.Periodo;

        public DateTime DataInicio { get; set; }

        public DateTime DataConclusao { get; set; }

        /// <summary>
        /// Needs both dates set and the start strictly before the end; equal dates keep the button
        /// disabled.
        /// </summary>
        public bool BotaoAvancarHabilitado => DataInicio != DateTime.MinValue && DataConclusao != DateTime.MinValue && DataInicio < DataConclusao;

        public string DescricaoPeriodoSelecionado => GetDescricaoPeriodoSelecionado(DataInicio, DataConclusao);

        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler ProximaEtapaInvocada;
        public event EventHandler EtapaAnteriorInvocada;

        public PeriodoView(MetaCreateRequest meta)
        {
            _meta = meta;

            // DateOnly values become midnight DateTime values for editing.
            DataInicio = meta.DataInicio.ToDateTime(TimeOnly.MinValue);
            DataConclusao = meta.DataFim.ToDateTime(TimeOnly.MinValue);

            InitializeComponent();
        }

        private void BotaoAvancar_Click(object sender, RoutedEventArgs e)
        {
            AtualizaMeta();
            ProximaEtapaInvocada?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Returns null when the start is after the end. Otherwise it uses the DiasAte count: 1
        /// becomes "1 dia", and a count of 30 becomes "30 dias".
        /// </summary>
        private string GetDescricaoPeriodoSelecionado(DateTime dataInicio, DateTime dataConclusao)
        {
            if (dataInicio > dataConclusao)
                return null;

            var dias = dataInicio.ToDateOnly().DiasAte(dataConclusao.ToDateOnly());
            if (dias == 1)
                return "1 dia";

            return $"{dias} dias";
        }

        private void BotaoVoltar_Click(object sender, RoutedEventArgs e)
        {
            AtualizaMeta();
            EtapaAnteriorInvocada?.Invoke(this, EventArgs.Empty);
        }

        private void AtualizaMeta()
        {
            // Writing back drops the time part.
            _meta.DataInicio = DataInicio.ToDateOnly();
            _meta.DataFim = DataConclusao.ToDateOnly();
        }
    }
}

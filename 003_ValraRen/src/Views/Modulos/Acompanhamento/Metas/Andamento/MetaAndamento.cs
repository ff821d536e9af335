/*
 * Holds one goal's progress snapshot for display: its identity, status, target, achieved and
 * pending amounts, dates, segmentation by filter or user, and chart data, mostly fixed at
 * construction through init accessors. Subclasses supply the goal type's names, icon, factory and
 * value formatting. The base turns those into formatted and descriptive strings, recomputed on
 * each read from the stored values and today's date. Edit and delete rights compare the session
 * user with the creator's ID, and CompareTo sets the list order: in-progress goals first, then
 * goals not yet started, then the rest.
 */
using LiveChartsCore;
using LiveChartsCore.SkiaSharpView;
using PropertyChanged;
using ValraRen.Services;
using ValraRen.Services.MetaServices;
using ValraRen.Storages;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Factories;
using Cyreren.Helpers.Extensions;
using Cyreren.Services;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento
{
    public abstract class MetaAndamento : INotifyPropertyChanged, IComparable<MetaAndamento>
    {
        /// <summary>
        /// Each concrete goal type fills in these members; the formatting pair is what every
        /// formatted-value property and status sentence below relies on.
        /// </summary>
        public abstract string NomeTipoResumido { get; }
        public abstract string NomeTipo { get; }
        public abstract string DescricaoTipo { get; }
        public abstract string GetValorFormatado(decimal valor);
        public abstract string GetValorFormatadoResumido(decimal valor);
        public abstract decimal GetMeta(MetaResponse metaResponse);
        public abstract MetaAndamentoFactory Factory { get; }
        public abstract ImageSource Icone { get; }
        public abstract eTipoMeta Tipo { get; }
        public abstract eSegmentacaoMeta Segmentacao { get; }


        public int ID { get; init; }
        public string Nome { get; init; }
        public eStatusMeta Status { get; init; }
        public int UsuarioClienteID { get; init; }
        public string UsuarioClienteNome { get; init; }
        /// <summary>
        /// False when no user is in session; otherwise true only if the session user's ID matches
        /// the creator's ID.
        /// </summary>
        public bool CriadaPeloUsuario => SessionSettings.Usuario != null && SessionSettings.Usuario.Id == UsuarioClienteID;
        public string Observacoes { get; init; }
        public float PercentualValorAtingido { get; init; }
        public decimal ValorMeta { get; init; }
        public decimal ValorRealizado { get; init; }
        public decimal ValorPendente { get; init; }


        public string ValorMetaFormatada => GetValorFormatado(ValorMeta);
        public string ValorMetaFormatadaResumida => GetValorFormatadoResumido(ValorMeta);
        /// <summary>
        /// Unlike the target and pending amounts, the achieved amount uses the short format.
        /// </summary>
        public string ValorRealizadoFormatado => GetValorFormatadoResumido(ValorRealizado);
        public string ValorPendenteFormatado => GetValorFormatado(ValorPendente);

        /// <summary>
        /// Compares the share of the value achieved with the share of time elapsed; for example,
        /// 50% achieved at 40% of the period gives true, and 30% achieved at 40% gives false.
        /// </summary>
        public bool RealizadoAcimaDoEsperado => PercentualValorAtingido >= PercentualPrazoAtingido;
        public bool MetaAtingida => Status == eStatusMeta.Atingida;
        public bool MetaNaoAtingida => Status == eStatusMeta.NaoAlcancada;

        public bool MetaSimples => Segmentacao == eSegmentacaoMeta.Nenhuma;
        public bool PossuiFiltros => Segmentacao == eSegmentacaoMeta.PorFiltro;
        public bool PossuiUsuarios => Segmentacao == eSegmentacaoMeta.PorUsuario;

        /// <summary>
        /// A null list counts as zero, so goals without segmentation report 0 here and in the user
        /// count.
        /// </summary>
        public int FiltrosMetaAtingida => Filtros?.Count(x => x.MetaAtingida) ?? 0;

        public int UsuariosMetaAtingida => Usuarios?.Count(x => x.MetaAtingida) ?? 0;

        public DateOnly DataInicio { get; init; }
        public DateOnly Prazo { get; init; }
        public float PercentualPrazoAtingido { get; init; }
        public int DiasParaPrazoFinal { get; init; }
        public eStatusPrazo StatusPrazo { get; init; }

        public string DescricaoStatus => GetDescricaoStatus(Status);
        public string DescricaoPrazoFinal => GetDescricaoPrazoFinal(DataInicio, Prazo);
        public string DescricaoValor => GetDescricaoValor(DataInicio, Prazo, ValorMeta, ValorRealizado);

        public bool AcessoRestrito
        {
            get => _AcessoRestrito;
            set
            {
                if (_AcessoRestrito == value)
                    return;
                _AcessoRestrito = value;
            }
        }
        private bool _AcessoRestrito = false;
        public string DescricaoVisibilidade => AcessoRestrito ? "Apenas eu" : "Público";

        /// <summary>
        /// Uses the same session-user check as CriadaPeloUsuario, and editing is allowed exactly
        /// when deletion is.
        /// </summary>
        public bool PermiteExcluir => SessionSettings.Usuario != null && SessionSettings.Usuario.Id == UsuarioClienteID;
        public bool PermiteEditar => PermiteExcluir;

        public List<ISeries>? GraficoSeries { get; init; }
        public List<Axis>? GraficoXAxes { get; init; }
        public List<Axis>? GraficoYAxes { get; init; }
        /// <summary>
        /// Needs chart series and a start date strictly before today, so a goal starting today
        /// shows no chart.
        /// </summary>
        public bool GraficoVisivel => GraficoSeries != null && DataInicio < DateOnly.FromDateTime(DateTime.Today);

        public List<string> NomesPeriodos
        {
            get => _NomesPeriodos;
            set
            {
                if (_NomesPeriodos == value)
                    return;
                _NomesPeriodos = value;
            }
        }
        private List<string> _NomesPeriodos;

        public Tipo TipoColunaFiltro { get; init; }
        public List<MetaFiltroRealizado> Filtros { get; init; }
        public List<MetaUsuarioRealizado> Usuarios { get; init; }
        /// <summary>
        /// Null when no filter column type is set; otherwise the icon comes from the column type.
        /// </summary>
        public ImageSource TipoColunaIcone => TipoColunaFiltro != null ? TipoServices.GetIconeFromTipo(TipoColunaFiltro.TipoColuna) : null;

        public event PropertyChangedEventHandler? PropertyChanged;


        /// <summary>
        /// Picks one of three cases against today: not yet started, deadline passed, or still
        /// running. The day counts come from DiasAte, and a count of 1 switches to the wording for
        /// tomorrow or yesterday.
        /// </summary>
        private string GetDescricaoPrazoFinal(DateOnly DataInicio, DateOnly Prazo)
        {
            DateOnly Hoje = DateOnly.FromDateTime(DateTime.Today);

            if (DataInicio > Hoje)
            {
                var DiasParaComecar = DateTime.Today.ToDateOnly().DiasAte(DataInicio);

                if (DiasParaComecar == 1)
                    return "Esta meta começa amanhã";
                else
                    return $"Esta meta começa em {DiasParaComecar} dias";
            }
            else if (Prazo < Hoje)
            {
                var DiasPassados = Prazo.DiasAte(DateTime.Today.ToDateOnly());

                if (DiasPassados == 1)
                    return $"Prazo encerrado ontem";
                else
                    return $"Prazo encerrado há {DiasPassados} dias";
            }
            else
            {
                // In the running case, a count of 0 means the deadline is today.
                var DiasRestante = DateTime.Today.ToDateOnly().DiasAte(Prazo);

                if (DiasRestante == 0)
                    return "O prazo final é hoje";
                else if (DiasRestante == 1)
                    return "O prazo final é amanhã";
                else
                    return $"Faltam {DiasRestante} dias";
            }
        }

        /// <summary>
        /// Statuses outside the four handled here produce an empty string.
        /// </summary>
        private static string GetDescricaoStatus(eStatusMeta status)
        {
            return status switch
            {
                eStatusMeta.NaoIniciada => "Não iniciada",
                eStatusMeta.EmAndamento => "Em andamento",
                eStatusMeta.NaoAlcancada => "Não alcançada",
                eStatusMeta.Atingida => "Atingida",
                _ => "",
            };
        }

        /// <summary>
        /// Gives an empty string before the start date. Otherwise it describes the gap between
        /// target and achieved amounts, for example a target of 100 with 60 achieved gives the
        /// shortfall of 40, with "Faltou" once the deadline has passed and "Faltam" while it is
        /// still open.
        /// </summary>
        private string GetDescricaoValor(DateOnly dataInicio, DateOnly prazo, decimal valorMeta, decimal valorRealizado)
        {
            var Hoje = DateOnly.FromDateTime(DateTime.Today);

            if (Hoje < dataInicio)
                return "";

            else if (valorRealizado < valorMeta)
            {
                return (Hoje > prazo ? "Faltou" : "Faltam") + " " + GetValorFormatado(valorMeta - valorRealizado) + " para atingir a meta";
            }
            else if (valorRealizado == valorMeta)
                return "Meta atingida!";
            else
                return "Meta ultrapassada em " + GetValorFormatado(valorRealizado - valorMeta) + "!";
        }

        /// <summary>
        /// A negative result puts this goal earlier in a sorted list.
        /// </summary>
        public int CompareTo(MetaAndamento other)
        {
            if (this == null || other == null)
                return -1;

            // Verifica o status primeiro.
            if (
                this.Status != other.Status &&
                (
                    this.Status == eStatusMeta.EmAndamento || this.Status == eStatusMeta.NaoIniciada ||
                    other.Status == eStatusMeta.EmAndamento || other.Status == eStatusMeta.NaoIniciada
                )
            )
            {
                // Runs only when the statuses differ and at least one is EmAndamento or
                // NaoIniciada. EmAndamento always comes first and NaoIniciada comes second, so any
                // other status lands after both.
                if (this.Status == eStatusMeta.EmAndamento)
                    return -1;
                else if (other.Status == eStatusMeta.EmAndamento)
                    return 1;
                else if (this.Status == eStatusMeta.NaoIniciada)
                    return -1;
                else
                    return 1;
            }

            // Com os mesmos status, verifica as datas
            if (this.Status == eStatusMeta.EmAndamento)
            {
                // Goals in progress are ordered by deadline, earliest first, and goals sharing a
                // deadline are ordered by ID, lowest first.
                if (this.Prazo != other.Prazo)
                    return this.Prazo.CompareTo(other.Prazo);
                else
                    return this.ID.CompareTo(other.ID);
            }
            else if (this.Status == eStatusMeta.NaoIniciada)
            {
                // Goals not yet started are ordered by start date, latest first, because the
                // operands are swapped; a start on the 20th sorts before one on the 10th. Equal
                // start dates fall back to ascending ID.
                if (this.DataInicio != other.DataInicio)
                    return other.DataInicio.CompareTo(this.DataInicio);
                else
                    return this.ID.CompareTo(other.ID);
            }
            else
            {
                // Reached here both for equal statuses and for two different statuses other than
                // EmAndamento and NaoIniciada, such as Atingida against NaoAlcancada, so those
                // goals are mixed and ordered by deadline, earliest first.
                if (this.Prazo != other.Prazo)
                {
                    if (this.Prazo >= other.Prazo)
                        return 1;
                    else
                        return -1;
                }

                else
                {
                    // Equal deadlines fall back to ascending ID, which keeps the order fixed
                    // between goals with the same dates.
                    return this.ID.CompareTo(other.ID);
                }
            }
        }
    }
}

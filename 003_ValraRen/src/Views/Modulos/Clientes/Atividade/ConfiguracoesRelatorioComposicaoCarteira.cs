/*
 * Holds the settings of a report module: the report type, which client activity types to include
 * and an optional period. The four constructors differ only in which of these the caller supplies.
 * When the activity types are omitted, all five states Ativo, Inativo, Novo, QuaseInativo and
 * Recuperado are filled in.
 */
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Clientes.Atividade
{
    public class ConfiguracoesRelatorioComposicaoCarteira : IConfiguracoesModulo
    {
        public eTipoRelatorio TipoRelatorio { get; set; }
        public eTipoAtividade[] TiposAtividades { get; set; }

        public Periodo Periodo { get; set; }

        /// <summary>
        /// Periodo is not set here and keeps its default value.
        /// </summary>
        public ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio tipoRelatorio)
        {
            this.TipoRelatorio = tipoRelatorio;
            this.TiposAtividades = new eTipoAtividade[]
            {
                eTipoAtividade.Ativo,
                eTipoAtividade.Inativo,
                eTipoAtividade.Novo,
                eTipoAtividade.QuaseInativo,
                eTipoAtividade.Recuperado
            };
        }

        /// <summary>
        /// The caller's array is stored as passed, so an empty array selects no activity types.
        /// </summary>
        public ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio tipoRelatorio, eTipoAtividade[] tiposAtividades)
        {
            this.TipoRelatorio = tipoRelatorio;
            this.TiposAtividades = tiposAtividades;
        }

        public ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio tipoRelatorio, Periodo periodo)
        {
            this.TipoRelatorio = tipoRelatorio;
            this.TiposAtividades = new eTipoAtividade[]
            {
                eTipoAtividade.Ativo,
                eTipoAtividade.Inativo,
                eTipoAtividade.Novo,
                eTipoAtividade.QuaseInativo,
                eTipoAtividade.Recuperado
            };
            this.Periodo = periodo;
        }

        /// <summary>
        /// Sets all three settings from the caller with no defaults applied.
        /// </summary>
        public ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio tipoRelatorio, Periodo periodo, eTipoAtividade[] tiposAtividades)
        {
            this.TipoRelatorio = tipoRelatorio;
            this.TiposAtividades = tiposAtividades;
            this.Periodo = periodo;
        }
    }
}

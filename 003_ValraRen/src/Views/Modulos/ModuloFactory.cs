/*
 * Turns an eModulo value into its view instance. Every view gets the virtual database. Depending
 * on its constructor, a view also gets the export permission worked out from the session user and
 * the module configuration passed in by the caller. One module picks its constructor by whether a
 * configuration was supplied, and any eModulo value without an arm ends in an exception.
 */
using ValraRen.Model;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos.Acompanhamento.Dia;
using ValraRen.Views.Modulos.Acompanhamento.Mes;
using ValraRen.Views.Modulos.Acompanhamento.Metas;
using ValraRen.Views.Modulos.Acompanhamento.Semana;
using ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes;
using ValraRen.Views.Modulos.AberturasEPerdas.Dashboard;
using ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade;
using ValraRen.Views.Modulos.AberturasEPerdas.Movimentacao;
using ValraRen.Views.Modulos.AberturasEPerdas.RiscoDePerda;
using ValraRen.Views.Modulos.Analise.Funil;
using ValraRen.Views.Modulos.Analise.TabelaDinamica;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Modulos.Clientes.Atividade;
using ValraRen.Views.Modulos.Clientes.Avaliacao;
using ValraRen.Views.Modulos.Clientes.Comportamento.FrequenciaDeCompra;
using ValraRen.Views.Modulos.Clientes.CurvaABC;
using ValraRen.Views.Modulos.Desempenho.Ranking;
using ValraRen.Views.Modulos.Historico.ComparacaoDePeriodos;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;
using ValraRen.Views.Modulos.Historico.LinhaDoTempo;
using ValraRen.Views.Modulos.Mapas.Atividade;
using ValraRen.Views.Modulos.Mapas.Calor;
using ValraRen.Views.Modulos.Mapas.CurvaABC;
using ValraRen.Views.Modulos.Mapas.Representantes;
using ValraRen.Views.Modulos.Representantes.Atendimentos;
using ValraRen.Views.Modulos.Representantes.ComparativoPerformance;
using ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs;
using ValraRen.Views.Modulos.Vendas.Pedidos;
using ValraRen.Views.Modulos.Representantes.Representantes;
using Views.Modulos.AberturasEPerdas.TotalAberturas;
using Views.Modulos.Clientes.Clientes;

namespace ValraRen.Views.Modulos
{
    public static class ModuloFactory
    {

        /// <summary>
        /// configuracoes is handed on unchanged, null included, to each view that takes it; only
        /// the Aquisicao arm reacts to null by using the constructor without configuration. Each
        /// call builds a new view and nothing is cached.
        /// </summary>
        public static IModulo GetView(eModulo tipoModulo, Database virtualDatabase, IConfiguracoesModulo configuracoes)
        {
            // With no user in SessionSettings, the null-conditional yields null and the fallback
            // allows exporting, so views that take the flag get true. Otherwise the user's
            // PermiteExportar decides, and a null result also falls back to true.
            bool exportar = SessionSettings.Usuario?.PermiteExportar ?? true;
            
            // The flag is computed once before the switch, even for modules that ignore it, such
            // as the daily, weekly and monthly summaries, MapaRepresentantes, Metas and
            // ComparacaoDePeriodos. The default arm throws System.Exception, so a new eModulo
            // value fails at runtime until an arm is added here. For example, eModulo.Aquisicao
            // with a null configuration builds TotalAberturasView(virtualDatabase); with a
            // configuration it builds the two-argument form.
            return tipoModulo switch {
                eModulo.ResumoVendasDia => new ResumoDiaView(virtualDatabase),
                eModulo.ResumoVendasSemana => new ResumoSemanaView(virtualDatabase),
                eModulo.ResumoVendasMes => new ResumoMesView(virtualDatabase),
                eModulo.DashboardAtividade => new DashboardAtividade(virtualDatabase),
                eModulo.DashboardVendas => new DashboardVendas(virtualDatabase, configuracoes),
                eModulo.MapaCurvaABC => new MapaCurvaABC(virtualDatabase, exportar),
                eModulo.MapaAtividade => new MapaAtividade(virtualDatabase, exportar),
                eModulo.MapaRepresentantes => new MapaRepresentantes(virtualDatabase),
                eModulo.RelatorioCurvaABC => new RelatorioCurvaABC(virtualDatabase, exportar),
                eModulo.RelatorioAtividadeComposicaoCarteira => new RelatorioComposicaoCarteira(virtualDatabase, exportar, configuracoes),
                eModulo.RelatorioVendas => new RelatorioVendas(virtualDatabase, exportar, configuracoes),
                eModulo.MapaCalor => new Mapas.Calor.MapaCalor(virtualDatabase, exportar),
                eModulo.RelatorioAtividadeHistorico => new RelatorioHistoricoAtividade(virtualDatabase, exportar, configuracoes),
                eModulo.AberturaClientesView => new AberturaClientesView(virtualDatabase, exportar, configuracoes),
                eModulo.RelatorioEvolucaoLinhaDoTempo => new EvolucaoDetalhadaView(virtualDatabase, exportar),
                eModulo.Ranking => new RankingView(virtualDatabase, exportar, configuracoes),
                eModulo.ComparacaoDePeriodos => new ComparacaoDePeriodosView(virtualDatabase),
                eModulo.EvolucaoDeVendas => new EvolucaoVendasView(virtualDatabase, configuracoes),
                eModulo.TabelaDinamica => new TabelaDinamicaView(virtualDatabase, exportar),
                eModulo.Avaliacao => new AvaliacaoView(virtualDatabase, exportar),
                eModulo.Movimentacao => new MovimentacaoView(virtualDatabase, exportar),
                eModulo.Metas => new MetasView(virtualDatabase),
                eModulo.Funil => new FunilView(virtualDatabase, exportar),
                eModulo.Clientes => new ClientesView(virtualDatabase, configuracoes),
                eModulo.Aquisicao => configuracoes == null ? new TotalAberturasView(virtualDatabase) : new TotalAberturasView(virtualDatabase, configuracoes),
                eModulo.RiscoDePerda => new RiscoDePerdaView(virtualDatabase, exportar),
                eModulo.ComparativoDePerformance => new ComparativoPerformanceView(virtualDatabase),
                eModulo.Pedidos => new PedidosView(virtualDatabase, configuracoes),
                eModulo.Representantes => new RepresentantesView(virtualDatabase, configuracoes),
                eModulo.FrequenciaDeCompra => new FrequenciaDeCompraView(virtualDatabase, exportar),
                eModulo.Atendimentos => new AtendimentosView(virtualDatabase, exportar),
                _ => throw new System.Exception("View para tipo não encontrada"),
            };
        }
    }
}

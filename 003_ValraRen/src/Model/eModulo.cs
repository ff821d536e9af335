/*
 * Names the program's 31 modules by explicit numbers that cover every value from 1 to 31. The
 * members are grouped under menu-section comments rather than in numeric order. No member is 0, so
 * default(eModulo) names no module. Because each number is explicit, reordering members leaves
 * values unchanged, and a new member needs an unused number.
 */
namespace ValraRen.Model;

public enum eModulo
{
    //Acompanhamento
    ResumoVendasDia = 20,
    ResumoVendasSemana = 21,
    ResumoVendasMes = 22,
    Metas = 23,

    //Relatórios
    Clientes = 25,
    Avaliacao = 18,
    RelatorioCurvaABC = 11,
    FrequenciaDeCompra = 12,
    Pedidos = 29,
    Ranking = 14,
    DashboardVendas = 1,
    Funil = 24,
    RelatorioVendas = 7,
    TabelaDinamica = 17,

    //Evolucao
    EvolucaoDeVendas = 16,
    RelatorioEvolucaoLinhaDoTempo = 13,
    ComparacaoDePeriodos = 15,

    //Atividade
    DashboardAtividade = 2,
    RelatorioAtividadeComposicaoCarteira = 8,
    Movimentacao = 19,
    RelatorioAtividadeHistorico = 9,
    AberturaClientesView = 10,
    Aquisicao = 26,
    RiscoDePerda = 27,
    ComparativoDePerformance = 28,

    //Representantes
    Representantes = 30,
    Atendimentos = 31,

    //Mapas
    MapaCalor = 4,
    MapaAtividade = 5,
    MapaRepresentantes = 3,
    MapaCurvaABC = 6
}

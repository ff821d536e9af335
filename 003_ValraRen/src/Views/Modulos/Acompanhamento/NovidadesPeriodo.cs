/*
 * Classifies clients by their activity state at the period's end, joined to the client records.
 * New clients have their first sale inside the period and recovered ones their last sale inside
 * it. Inactive clients have their last sale inside the period shifted back by the inactivity
 * months. Cities, states and reps are new when they appear in the period's sales but not in any
 * sale dated before the period starts. Earlier sales reach cities through their clients and states
 * through those cities.
 */
using Cyreren.Helpers.Datas;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Acompanhamento;

/// <summary>
/// The "news" of a week or a month, by the day summary's rules stretched to the period: clients
/// that became new (first sale) or were recovered (came back) in it, clients whose last sale lies
/// exactly the inactivity months before a day of it, and the cities, states and reps whose first
/// sales fall inside it.
/// </summary>
public record NovidadesPeriodo(List<Cliente> ClientesNovos, List<Cliente> ClientesRecuperados, List<Cliente> ClientesInativos,
    List<Cidade> CidadesNovas, List<Estado> EstadosNovos, List<Representante> RepresentantesNovos)
{
    public static NovidadesPeriodo Calcula(Database database, Periodo periodo, List<Venda> vendasPeriodo)
    {
        var preferencias = Preferencias.GetPreferencias();
        var configuracoes = ConfiguracoesAtividade.GetFromPreferences();
        // The join keeps only activities whose ElementoID matches a client record, so unmatched
        // activities are dropped.
        var atividadesNoFim = AtividadeService.GetAtividadeNaData(new Model.Elemento.Cliente(database), periodo.Final,
                database.PeriodoSelecionado, database.PeriodoPermitido, configuracoes, preferencias.DesconsiderarDevolucoes)
            .Join(database.ClientesForaPeriodo, atividade => atividade.ElementoID, cliente => cliente.ID, (atividade, cliente) => (atividade, cliente))
            .ToList();

        var novos = atividadesNoFim
            .Where(a => a.atividade.TipoAtividade == eTipoAtividade.Novo && periodo.PossuiData(a.atividade.PrimeiraVenda))
            .Select(a => a.cliente).ToList();
        var recuperados = atividadesNoFim
            .Where(a => a.atividade.TipoAtividade == eTipoAtividade.Recuperado && periodo.PossuiData(a.atividade.UltimaVenda))
            .Select(a => a.cliente).ToList();
        var meses = preferencias.Atividade_MesesInativo;
        // With 3 inactivity months and a one-week period, the window is that same week three
        // months earlier. A client whose last sale lies in it turned inactive during the period.
        var inativacao = new Periodo(periodo.Inicial.AddMonths(-meses), periodo.Final.AddMonths(-meses));
        var inativos = atividadesNoFim
            .Where(a => a.atividade.TipoAtividade == eTipoAtividade.Inativo && inativacao.PossuiData(a.atividade.UltimaVenda))
            .Select(a => a.cliente).ToList();

        // Sales before the period: an entity that has any is not new.
        var vendasFora = database.VendasForaPeriodo.Where(venda => venda.Emissao < periodo.Inicial).ToList();
        var clientesFora = vendasFora.Select(venda => venda.ClienteID).ToHashSet();
        // A city counts as already known only when one of its clients bought before the period. A
        // city whose clients had no earlier sales stays eligible to be new.
        var cidadesFora = database.ClientesForaPeriodo.Where(cliente => clientesFora.Contains(cliente.ID)).Select(cliente => cliente.CidadeID).ToHashSet();
        var estadosFora = database.CidadesForaPeriodo.Where(cidade => cidadesFora.Contains(cidade.ID)).Select(cidade => cidade.EstadoID).ToHashSet();
        var representantesFora = vendasFora.Select(venda => venda.RepresentanteID).ToHashSet();

        var clientesPeriodo = vendasPeriodo.Select(venda => venda.ClienteID).ToHashSet();
        // This list still holds known cities. They are removed only in the return, so states are
        // derived from every city with a sale in the period and then checked against estadosFora.
        var cidadesNovas = database.ClientesForaPeriodo.Where(cliente => clientesPeriodo.Contains(cliente.ID))
            .Join(database.CidadesForaPeriodo, cliente => cliente.CidadeID, cidade => cidade.ID, (cliente, cidade) => cidade)
            .Distinct().ToList();
        var estadosNovos = cidadesNovas
            .Join(database.EstadosForaPeriodo, cidade => cidade.EstadoID, estado => estado.ID, (cidade, estado) => estado)
            .Distinct().Where(estado => !estadosFora.Contains(estado.ID)).ToList();
        // Distinct works on the rep objects returned by the join, so a rep with many sales
        // collapses to one entry only if the same instance comes back for each match.
        var representantesNovos = vendasPeriodo
            .Join(database.RepresentantesForaPeriodo, venda => venda.RepresentanteID, representante => representante.ID, (venda, representante) => representante)
            .Distinct().Where(representante => !representantesFora.Contains(representante.ID)).ToList();

        return new NovidadesPeriodo(novos, recuperados, inativos,
            cidadesNovas.Where(cidade => !cidadesFora.Contains(cidade.ID)).ToList(), estadosNovos, representantesNovos);
    }
}

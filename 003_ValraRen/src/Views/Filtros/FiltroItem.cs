using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Services;
using Cyreren.Services.Model;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Views.Filtros
{
    public partial class FiltroItem
    {
        public bool Selecionado { get; set; }
        public required Entidade Entidade { get; init; }
        public decimal ValorTotal { get; init; }
        public int QuantidadeClientes { get; init; }

        /// <summary>
        /// Exactly one reads singular; zero and every other count use the plural form.
        /// </summary>
        public string ClientesDescricao => QuantidadeClientes == 1 ? "1 cliente" : $"{QuantidadeClientes} clientes";
        /// <summary>
        /// The values of one column type for the filter window: every entity of the type (its own
        /// filters do not narrow the list, so they can be unticked), ticked when it is among the
        /// database's filters, with its sales total and customer count in the current data, largest
        /// total first.
        /// </summary>
        public static IEnumerable<FiltroItem> GetEntidadeLista(Database database, eTipo tipo)
        {
            var filtros = database.Filtros.ToList();
            var todos = new HashSet<Entidade>(EntidadeFactory.GetTabelas(tipo, database).TabelaTodosElementos);
            var entidades = GetListaEntidades(todos, tipo, tipo, filtros);

            var vendas = database.Vendas.ToList();
            var clientePorVenda = vendas.ToDictionary(v => v.ID, v => v.ClienteID);
            var totais = EntidadeFactory.GetNovaInstanciaDeEntidade(tipo)
                .GetVendasProdutos(database, vendas, database.VendasProduto.ToList(), false)
                .Where(x => x.Entidade != null && x.VendaProduto != null)
                .GroupBy(x => x.Entidade!.ID)
                .ToDictionary(g => g.Key, g => (Valor: g.Sum(x => x.VendaProduto!.Valor),
                                               Clientes: g.Select(x => clientePorVenda[x.VendaProduto!.VendaID]).Distinct().Count()));

            return entidades
                .Select(entidade => new FiltroItem
                {
                    Entidade = entidade,
                    Selecionado = filtros.Any(f => f.Tipo == tipo && f.Id == entidade.ID),
                    ValorTotal = totais.TryGetValue(entidade.ID, out var total) ? total.Valor : 0,
                    QuantidadeClientes = totais.TryGetValue(entidade.ID, out var totalClientes) ? totalClientes.Clientes : 0,
                    Observacoes = GetObservacoes(database, entidade)
                })
                .OrderByDescending(item => item.ValorTotal)
                .ThenBy(item => item.Entidade.Nome)
                .ToList();
        }

        /// <summary>
        /// Returns the whole table when the requested type matches the table's type or no filter of
        /// that type exists; otherwise only entities whose ID matches a filter Id. The join is lazy
        /// and yields an entity once per matching filter, so duplicate filters repeat it.
        /// </summary>
        private static IEnumerable<T> GetListaEntidades<T>(HashSet<T> tabela, eTipo tipo, eTipo tipoRetorno, List<Filtro> filtros) where T : Entidade
        {
            // Verificar se o tipoRetorno é do mesmo tipo da tabela
            if (tipoRetorno == tipo)
                return tabela;

            // Verificar se o tipo existe nos filtros
            if (!filtros.Any(f => f.Tipo == tipo))
                return tabela;

            // Fazer JOIN entre a tabela e os filtros
            var lista = from t in tabela
                        join filtro in filtros.Where(x => x.Tipo == tipo)
                        on t.ID equals filtro.Id
                        select t;

            return lista;
        }
    }
}

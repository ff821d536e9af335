using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Classe que representa um estado.
    /// </summary>
    public partial class Estado : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Retorna um dicionário de entidade para vendas.
        /// </summary>
        /// <param name="vendas">Vendas.</param>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // A sale is kept only if its ClienteID matches a client whose city belongs to some
            // state; unmatched sales are dropped. Example: state A has cities 1 and 2, and two
            // clients in city 1 hold three sales, so A maps to those three sales. Grouping by
            // estado makes each key unique, so ToDictionary does not meet duplicates.
            return (from q in from q in from q in from estado in _virtualDatabase.TodosEstados
                              join cidade in _virtualDatabase.TodasCidades
                              on estado.ID equals cidade.EstadoID
                              select new { estado, cidade }
                        join cliente in _virtualDatabase.TodosClientes
                        on q.cidade.ID equals cliente.CidadeID
                        select new { q.estado, cidade = q.cidade, cliente }
                        join venda in vendas
                        on q.cliente.ID equals venda.ClienteID
                        select new { q.estado, q.cidade, cliente = q.cliente, venda }
                      group q.venda by q.estado into g
                      select new { Estado = g.Key, Vendas = from x in g select x }).ToDictionary(x => x.Estado as VirtualDatabase.DataModel.Entidade, x => x.Vendas);
        }

        /// <summary>
        /// Retorna um dicionário de entidade para cliente.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            return GetClientesPorEntidade(false);
        }

        /// <summary>
        /// Retorna um dicionário de entidade para cliente.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            // The flag switches all three sources together, so states, cities and clients always
            // come from the same set. A state with no clients is left out of the result.
            return (from q in from q in from estado in todasAsVendas ? _virtualDatabase.TodosEstados : _virtualDatabase.Estados
                              join cidade in todasAsVendas ? _virtualDatabase.TodasCidades : _virtualDatabase.Cidades
                              on estado.ID equals cidade.EstadoID
                              select new { estado, cidade }
                        join cliente in todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes
                        on q.cidade.ID equals cliente.CidadeID
                        select new { q.estado, cidade = q.cidade, cliente }
                      group q.cliente by q.estado into g
                      select new { Estado = g.Key, Clientes = from x in g select x }).ToDictionary(x => x.Estado as VirtualDatabase.DataModel.Entidade, x => x.Clientes);
        }

        /// <summary>
        /// Retorna um dicionário de entidade para cliente.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Forwards the range with false as the third argument, matching the default of the
            // parameterless overload.
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }
    }
}

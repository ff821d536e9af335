using ValraRen.VirtualDatabase.DataModel;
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

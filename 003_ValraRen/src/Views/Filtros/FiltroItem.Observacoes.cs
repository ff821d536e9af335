/*
 * Builds the secondary text shown under a filter value: customers get city, state and CNPJ,
 * products get their classification names, and any other entity gets an empty string.
 * GetObservacoes turns the entity's foreign IDs into names using the database lookup lists, then
 * hands those names to a per-type formatter. GetEntidade creates a bare entity of a given type
 * carrying only an ID and a name.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Services;
using Cyreren.Services.Model;
using System.Text;

namespace ValraRen.Views.Filtros {

    public partial class FiltroItem {

        public string Observacoes { get; init; } = string.Empty;

        #region [ GET FILTRO CLIENTE ]
        /// <summary>
        /// The line under a value in the filter window: a customer's city, state and CNPJ; a product's
        /// brand, line, group, subgroup and free fields; nothing for the other types.
        /// </summary>
        private static string GetObservacoes(Database database, Entidade entidade)
        {
            // Returns an empty name when no row has that ID, so missing lookups become blank
            // pieces that the formatters skip.
            static string Nome(IEnumerable<Entidade> tabela, int id) => tabela.FirstOrDefault(e => e.ID == id)?.Nome ?? "";

            switch (entidade)
            {
                case Cliente cliente:
                    var cidade = database.TodasCidades.FirstOrDefault(c => c.ID == cliente.CidadeID);
                    // The state is resolved through the city's EstadoID, so it stays empty when
                    // the city is not found.
                    return GetObservacoesCliente(cidade?.Nome ?? "", cidade == null ? "" : Nome(database.TodosEstados, cidade.EstadoID), cliente.CnpjTotal ?? "");
                case Produto produto:
                    return GetObservacoesProduto(Nome(database.TodasMarcas, produto.MarcaID), Nome(database.TodasLinhas, produto.LinhaID),
                        Nome(database.TodosGrupos, produto.GrupoID), Nome(database.TodosSubgrupos, produto.SubgrupoID),
                        Nome(database.TodosProdutosCampos1, produto.Campo1ID), Nome(database.TodosProdutosCampos2, produto.Campo2ID),
                        Nome(database.TodosProdutosCampos3, produto.Campo3ID), Nome(database.TodosProdutosCampos4, produto.Campo4ID),
                        Nome(database.TodosProdutosCampos5, produto.Campo5ID));
                default:
                    return string.Empty;
            }
        }
        #endregion
        private static string GetObservacoesCliente(string cidade, string estado, string cnpj) {
            var sb = new StringBuilder();

            // tratamento de cidade e estado
            if (!string.IsNullOrWhiteSpace(cidade)) {
                // Example: "Recife", "PE", "123" gives "Recife - PE. CNPJ: 123". With only a state
                // it gives "PE. ". Without a CNPJ the trailing space remains.
                if (!string.IsNullOrWhiteSpace(estado))
                    sb.Append($"{cidade} - {estado}. ");
                else
                    sb.Append($"{cidade}. ");
            } else if (!string.IsNullOrWhiteSpace(estado))
                sb.Append($"{estado}. ");

            // tratamento de cnpj
            if (!string.IsNullOrWhiteSpace(cnpj))
                sb.Append($"CNPJ: {cnpj}");

            return sb.ToString();
        }

        #region [ GET FILTRO PRODUTO ]
        #endregion
        private static string GetObservacoesProduto(string marca, string linha, string grupo, string subgrupo, string campo1, string campo2, string campo3, string campo4, string campo5) {
            var parameters = new List<string>() { marca, linha, grupo, subgrupo, campo1, campo2, campo3, campo4, campo5 };

            // Trimming before the emptiness check also discards names that are only whitespace.
            // The "ND" comparison is exact and case-sensitive after trimming.
            var aparados = parameters.Select(x => x.Trim());
            var preenchidos = aparados.Where(x => !string.IsNullOrEmpty(x));
            var semND = preenchidos.Where(x => x != "ND");

            // Example: brand "Azul", line "ND", group " Tintas " and blank others give "Azul •
            // Tintas". If every piece is filtered out, the result is an empty string.
            return string.Join(" • ", semND);
        }

        #region [ GET ENTITY ]
        #endregion
        private static Entidade GetEntidade(eTipo tipo, int id, string nome) {
            // The factory chooses the concrete subclass from tipo. Only ID and Nome are set here.
            var entidade = EntidadeFactory.GetNovaInstanciaDeEntidade(tipo);

            entidade.ID = id;
            entidade.Nome = nome;

            return entidade;
        }
    }
}

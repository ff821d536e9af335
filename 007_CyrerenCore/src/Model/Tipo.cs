/*
 * Describe lookup dimensions, each as a table with an id column and a value column, and query
 * SQLite with those descriptors. RetornaTipos lazily yields two fixed descriptors and then one per
 * row of X_TIPOS. RetornaIdDeValor, GetDictionaryAsync and ListaAsync take such a list and pick
 * the entry whose TipoColuna matches, while one GetElementosAsync overload fetches the list
 * itself. Table and column names are spliced into the SQL text, and only the searched value goes
 * in as a parameter. Salvar writes edited descriptions back to X_TIPOS. Each call opens and
 * disposes its own connection from the given string, so no state is shared between calls.
 */
using Dapper;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.Linq;
using System.Text;
using System.Threading.Tasks;

namespace Cyreren.Core.Model
{
    /// <summary>
    /// Each instance maps an eTipoColuna to the table (Tabela) and to the columns (NomeColunaId,
    /// NomeColunaValor) from which the query methods below read ids and display values.
    /// </summary>
    public class Tipo
    {
        //Campos da tabela
        public string NomeColunaId { get; set; }
        /// <summary>
        /// Column read as the display value. For rows from X_TIPOS it is "Nota" for NF and "Nome"
        /// otherwise. It is also the column ListaAsync groups and orders by.
        /// </summary>
        public string NomeColunaValor { get; set; }
        public string Tabela { get; set; }
        /// <summary>
        /// Key that Salvar uses to find its row in X_TIPOS, matched against the Nome column, so it
        /// must keep the value read from that column.
        /// </summary>
        public string DescricaoOriginal { get; set; }
        public string DescricaoSingular { get; set; }
        public string DescricaoPlural { get; set; }
        /// <summary>
        /// Selector every lookup uses to choose a descriptor from a list; for X_TIPOS rows it is
        /// the numeric ID column cast to the enum.
        /// </summary>
        public eTipoColuna TipoColuna { get; set; }
        public eGenero Genero { get; set; }
        public bool Ativo { get; set; }
        /// <summary>
        /// False for the thirteen column types listed in GetPermiteFiltro, which include both fixed
        /// entries; true for every other type.
        /// </summary>
        public bool PermiteFiltro { get; set; }
        public eCategoriaTipo Categoria { get; set; }

        public Tipo()
        {
        }

        /// <summary>
        /// Persists the edited singular and plural descriptions, gender and table for the existing
        /// X_TIPOS row named DescricaoOriginal. It never inserts, and when no row matches, the
        /// update changes nothing and no error is raised.
        /// </summary>
        public void Salvar(string stringConexao)
        {
            // Rejects null, empty or whitespace-only values before any database work, throwing on
            // the first missing field in the order checked; Tabela, Genero and the remaining
            // fields are not checked.
            void ValidaCampos()
            {
                if (string.IsNullOrWhiteSpace(this.NomeColunaId))
                    throw new Exception("Nome da ColunaID obrigatório");

                if (string.IsNullOrWhiteSpace(this.NomeColunaValor))
                    throw new Exception("Nome da ColunaValor obrigatório");

                if (string.IsNullOrWhiteSpace(this.DescricaoOriginal))
                    throw new Exception("Descrição original obrigatória");

                if (string.IsNullOrWhiteSpace(this.DescricaoSingular))
                    throw new Exception("Descrição no singular obrigatória");

                if (string.IsNullOrWhiteSpace(this.DescricaoPlural))
                    throw new Exception("Descrição no plural obrigatória");
            }

            ValidaCampos();

            // Dapper binds each @ name to this object's property of the same name, and Genero goes
            // in as its underlying integer.
            var sql = $@"
                Update X_TIPOS
                SET Descricao_Singular = @DescricaoSingular,
                Descricao_Plural = @DescricaoPlural,
                Genero = @Genero,
                Tabela = @Tabela
                Where Nome = @DescricaoOriginal;";

            // Dapper opens the closed connection for the call, and the using block disposes it
            // afterwards.
            using (var conexao = new SQLiteConnection(stringConexao))
            {
                conexao.Execute(sql, this);
            }
        }

        /// <summary>
        /// Looks up the id of the row whose value column equals valor, in the table described by
        /// the first entry of tipos with the given column type.
        /// </summary>
        public static int RetornaIdDeValor(List<Tipo> tipos, string valor, eTipoColuna tipo, string stringConexao)
        {
            // First throws InvalidOperationException when tipos has no entry for that column type,
            // before any connection is made.
            var tipoFiltroVenda = tipos.First(t => t.TipoColuna == tipo);

            // Example: for the fixed ClienteFilial entry this becomes SELECT ID FROM RedeCliente
            // WHERE Nome = @valor LIMIT 1.
            var sql = $"SELECT {tipoFiltroVenda.NomeColunaId} FROM {tipoFiltroVenda.Tabela} WHERE {tipoFiltroVenda.NomeColunaValor} = @valor LIMIT 1";
            using (var conexao = new SQLiteConnection(stringConexao))
            {
                // When no row matches, QueryFirstOrDefault<int> yields 0, so a missing value and
                // an id of 0 give the same result.
                return conexao.QueryFirstOrDefault<int>(sql, new { valor });
            }
        }

        /// <summary>
        /// Same as the two-argument overload, with inactive rows included.
        /// </summary>
        public static IEnumerable<Tipo> RetornaTipos(string stringConexao)
        {
            return RetornaTipos(stringConexao, false);
        }

        /// <summary>
        /// Iterator: nothing runs until the sequence is enumerated, and each new enumeration
        /// queries X_TIPOS again. Stopping early, as FirstOrDefault does, disposes the reader and
        /// the connection.
        /// </summary>
        public static IEnumerable<Tipo> RetornaTipos(string stringConexao, bool apenasAtivos)
        {
            // The two fixed descriptors come first on every enumeration and are not filtered by
            // apenasAtivos.
            yield return new Tipo
            {
                Ativo = true,
                NomeColunaId = "ID",
                NomeColunaValor = "Nome",
                DescricaoSingular = "Rede de clientes",
                DescricaoPlural = "Redes de clientes",
                DescricaoOriginal = "Redes de clientes",
                Tabela = "RedeCliente",
                Genero = eGenero.Feminino,
                TipoColuna = eTipoColuna.ClienteFilial,
                PermiteFiltro = GetPermiteFiltro(eTipoColuna.ClienteFilial),
                Categoria = eCategoriaTipo.Cliente
            };
            // Its value column is the id itself, so lookups against this entry compare and return
            // ID.
            yield return new Tipo
            {
                Ativo = true,
                NomeColunaId = "ID",
                NomeColunaValor = "ID",
                DescricaoSingular = "Item do pedido",
                DescricaoPlural = "Itens dos pedidos",
                DescricaoOriginal = "Item do pedido",
                Tabela = "VendaProduto",
                Genero = eGenero.Feminino,
                TipoColuna = eTipoColuna.VendaProduto,
                PermiteFiltro = GetPermiteFiltro(eTipoColuna.VendaProduto),
                Categoria = eCategoriaTipo.ItemDoPedido
            };

            // Retorna os tipos de Apoio
            var sql = $"SELECT * FROM X_TIPOS {(apenasAtivos ? "WHERE HABILITADO = 1;" : ";")}";
            // The connection is created only once enumeration gets past the two fixed entries;
            // apenasAtivos adds WHERE HABILITADO = 1 to the query.
            using (var conexao = new SQLiteConnection(stringConexao))
            {
                // Opened explicitly because ExecuteReader on a raw SQLiteCommand needs an open
                // connection.
                conexao.Open();

                using (var dr = new SQLiteCommand(sql, conexao).ExecuteReader())
                {
                    while (dr.Read())
                    {
                        var nome = dr["Nome"].ToString();
                        var tabela = dr["Tabela"].ToString();
                        // The X_TIPOS key doubles as the eTipoColuna value, so a row's ID fixes
                        // which column type it describes.
                        var tipoColuna = (eTipoColuna)Convert.ToInt32(dr["ID"].ToString());

                        // Every X_TIPOS row uses ID as its id column; only the value column varies
                        // by type.
                        yield return new Tipo
                        {
                            Ativo = (bool)dr["Habilitado"],
                            NomeColunaId = "ID",
                            NomeColunaValor = GetNomeColunaValor(tipoColuna),
                            DescricaoSingular = dr["Descricao_Singular"].ToString(),
                            DescricaoPlural = dr["Descricao_Plural"].ToString(),
                            DescricaoOriginal = nome,
                            Tabela = tabela,
                            Genero = (eGenero)Convert.ToInt16(dr["Genero"].ToString()),
                            TipoColuna = tipoColuna,
                            PermiteFiltro = GetPermiteFiltro(tipoColuna),
                            Categoria = (eCategoriaTipo)Convert.ToInt16(dr["Categoria"].ToString())
                        };
                    }
                }
            }
        }

        /// <summary>
        /// Returns "Nota" for NF and "Nome" for every other column type.
        /// </summary>
        private static string GetNomeColunaValor(eTipoColuna tipoColuna)
        {
            if (tipoColuna == eTipoColuna.NF)
                return "Nota";

            return "Nome";
        }

        private static bool GetPermiteFiltro(eTipoColuna tipoColuna)
        {
            // Example: Quilos or CnpjInicio give false and Cliente gives true, since only the
            // thirteen listed types are excluded.
            return !(new[] {eTipoColuna.ClienteFilial, eTipoColuna.VendaProduto, eTipoColuna.Quilos, eTipoColuna.Litros, eTipoColuna.Metros, eTipoColuna.Quantidade, eTipoColuna.Valor1, eTipoColuna.Valor2, eTipoColuna.Valor3, eTipoColuna.Valor4, eTipoColuna.Valor5, eTipoColuna.CnpjInicio, eTipoColuna.CnpjFim }.Contains(tipoColuna));
        }

        /// <summary>
        /// Reads the descriptors itself, inactive ones included, and uses the first match. The
        /// requested type must exist among them, because a null descriptor is passed on unchecked.
        /// </summary>
        public static async Task<Dictionary<int, string>> GetElementosAsync(string stringConexao, eTipoColuna tipoRetorno)
        {
            // FirstOrDefault stops the iterator at the match, so X_TIPOS is not read past that
            // row.
            var tipoFiltroVenda = RetornaTipos(stringConexao).FirstOrDefault(t => t.TipoColuna == tipoRetorno);

            return await GetElementosAsync(stringConexao, tipoFiltroVenda);
        }

        /// <summary>
        /// Returns a map from id to display value for every row of the descriptor's table, ordered
        /// by value.
        /// </summary>
        public static async Task<Dictionary<int, string>> GetElementosAsync(string stringConexao, Tipo tipo)
        {
            var sql = $"SELECT {tipo.NomeColunaId} AS ID, {tipo.NomeColunaValor} AS NOME FROM {tipo.Tabela} ORDER BY {tipo.NomeColunaValor}";
            using (var conexao = new SQLiteConnection(stringConexao))
            {
                // ToDictionary throws ArgumentException if two rows share an ID.
                return (await conexao.QueryAsync(sql)).ToDictionary(row => (int)row.ID, row => (string)row.NOME);
            }
        }

        /// <summary>
        /// Inverse of the map above, from display value to id. It takes the descriptor from the
        /// supplied list instead of the database, and that list must contain the requested type.
        /// </summary>
        public static async Task<Dictionary<string, int>> GetDictionaryAsync(string stringConexao, eTipoColuna tipoRetorno, IEnumerable<Tipo> tipos)
        {
            var tipoFiltroVenda = tipos.FirstOrDefault(t => t.TipoColuna == tipoRetorno);

            var sql = $"SELECT {tipoFiltroVenda.NomeColunaId} AS ID, {tipoFiltroVenda.NomeColunaValor} AS NOME FROM {tipoFiltroVenda.Tabela} ORDER BY {tipoFiltroVenda.NomeColunaValor}";
            using (var conexao = new SQLiteConnection(stringConexao))
            {
                // Keys are the display values, so two rows with the same name make ToDictionary
                // throw ArgumentException, and a null name also throws.
                return (await conexao.QueryAsync(sql)).ToDictionary(row => (string)row.NOME, row => (int)row.ID);
            }
        }

        /// <summary>
        /// Lists the distinct values of one dimension that occur in at least one sale, as a
        /// DataTable with columns Id_Valor and Nm_Valor, by joining from Venda out to the
        /// dimension's table.
        /// </summary>
        public static async Task<DataTable> ListaAsync(string stringConexao, eTipoColuna tipoRetorno, List<Tipo> tipos)
        {
            try
            {
                var tipoFiltroVenda = tipos.FirstOrDefault(t => t.TipoColuna == tipoRetorno);

                // Names are qualified with the table so they stay unambiguous once Venda and the
                // joined tables share column names such as ID.
                var tabelaNome = $"{tipoFiltroVenda.Tabela}.{tipoFiltroVenda.NomeColunaValor}";
                var tabelaId = $"{tipoFiltroVenda.Tabela}.{tipoFiltroVenda.NomeColunaId}";

                var sqlBuilder = new StringBuilder();
                sqlBuilder.Append("Select ");
                sqlBuilder.Append(tabelaId);
                sqlBuilder.Append(" AS Id_Valor, ");
                sqlBuilder.Append(tabelaNome);
                sqlBuilder.Append(" AS Nm_Valor ");
                // Venda is always the base table, so only values linked to a sale through the
                // inner joins are listed; a type with no join case below has only Venda in the
                // FROM clause.
                sqlBuilder.Append("From Venda ");

                // Customer-level types need the Cliente join first, since the Cidade and
                // ClienteCampoN joins below reference Cliente columns.
                if (tipoRetorno == eTipoColuna.Cliente
                     || tipoRetorno == eTipoColuna.Cidade
                     || tipoRetorno == eTipoColuna.Estado
                     || tipoRetorno == eTipoColuna.ClienteCampo1
                     || tipoRetorno == eTipoColuna.ClienteCampo2
                     || tipoRetorno == eTipoColuna.ClienteCampo3
                     || tipoRetorno == eTipoColuna.ClienteCampo4
                     || tipoRetorno == eTipoColuna.ClienteCampo5)
                {
                    sqlBuilder.Append("   Inner Join Cliente ON Venda.ClienteID = Cliente.ID ");
                }

                // Example for Estado: Venda joins Cliente, then Cidade, then Estado, and Estado's
                // id and name are selected. The append order keeps each join after the table it
                // refers to.
                if (tipoRetorno == eTipoColuna.Cidade || tipoRetorno == eTipoColuna.Estado)
                {
                    sqlBuilder.Append("   Inner Join Cidade ON Cliente.CidadeID = Cidade.ID ");
                }

                if (tipoRetorno == eTipoColuna.Estado)
                {
                    sqlBuilder.Append("   Inner Join Estado ON Cidade.EstadoID = Estado.ID ");
                }

                // Product-level types reach Produto through VendaProduto, so every item of a sale
                // contributes its product's values.
                if (tipoRetorno == eTipoColuna.Produto
                    || tipoRetorno == eTipoColuna.Grupo
                    || tipoRetorno == eTipoColuna.Subgrupo
                    || tipoRetorno == eTipoColuna.Linha
                    || tipoRetorno == eTipoColuna.Marca
                    || tipoRetorno == eTipoColuna.ProdutoCampo1
                    || tipoRetorno == eTipoColuna.ProdutoCampo2
                    || tipoRetorno == eTipoColuna.ProdutoCampo3
                    || tipoRetorno == eTipoColuna.ProdutoCampo4
                    || tipoRetorno == eTipoColuna.ProdutoCampo5)
                {
                    sqlBuilder.Append("   Inner Join VendaProduto ON Venda.ID = VendaProduto.VendaID ");
                    sqlBuilder.Append("   Inner Join Produto ON VendaProduto.ProdutoID = Produto.ID ");
                }

                if (tipoRetorno == eTipoColuna.Gerente)
                {
                    sqlBuilder.Append("   Inner Join Gerente ON Venda.GerenteID = Gerente.ID ");
                }
                if (tipoRetorno == eTipoColuna.Canal)
                {
                    sqlBuilder.Append("   Inner Join Canal ON Venda.CanalID = Canal.ID ");
                }
                if (tipoRetorno == eTipoColuna.Coringa)
                {
                    sqlBuilder.Append("   Inner Join Coringa ON Venda.CoringaID = Coringa.ID ");
                }
                // Relies on the Produto join added above for the same type.
                if (tipoRetorno == eTipoColuna.Grupo)
                {
                    sqlBuilder.Append("   Inner Join Grupo ON Produto.GrupoID = Grupo.ID ");
                }
                if (tipoRetorno == eTipoColuna.Subgrupo)
                {
                    sqlBuilder.Append("   Inner Join Subgrupo ON Produto.SubgrupoID = Subgrupo.ID ");
                }
                if (tipoRetorno == eTipoColuna.Linha)
                {
                    sqlBuilder.Append("   Inner Join Linha ON Produto.LinhaID = Linha.ID ");
                }
                if (tipoRetorno == eTipoColuna.Marca)
                {
                    sqlBuilder.Append("   Inner Join Marca ON Produto.MarcaID = Marca.ID ");
                }
                if (tipoRetorno == eTipoColuna.Regiao)
                {
                    sqlBuilder.Append("   Inner Join Regiao ON Venda.RegiaoID = Regiao.ID ");
                }
                if (tipoRetorno == eTipoColuna.Representante)
                {
                    sqlBuilder.Append("   Inner Join Representante ON Venda.RepresentanteID = Representante.ID ");
                }
                if (tipoRetorno == eTipoColuna.Segmento)
                {
                    sqlBuilder.Append("   Inner Join Segmento ON Venda.SegmentoID = Segmento.ID ");
                }
                if (tipoRetorno == eTipoColuna.Filial)
                {
                    sqlBuilder.Append("   Inner Join Filial ON Venda.FilialID = Filial.ID ");
                }
                // Relies on the Cliente join added above for the same type.
                if (tipoRetorno == eTipoColuna.ClienteCampo1)
                {
                    sqlBuilder.Append("   Inner Join ClienteCampo1 ON Cliente.Campo1 = ClienteCampo1.ID ");
                }
                if (tipoRetorno == eTipoColuna.ClienteCampo2)
                {
                    sqlBuilder.Append("   Inner Join ClienteCampo2 ON Cliente.Campo2 = ClienteCampo2.ID ");
                }
                if (tipoRetorno == eTipoColuna.ClienteCampo3)
                {
                    sqlBuilder.Append("   Inner Join ClienteCampo3 ON Cliente.Campo3 = ClienteCampo3.ID ");
                }
                if (tipoRetorno == eTipoColuna.ClienteCampo4)
                {
                    sqlBuilder.Append("   Inner Join ClienteCampo4 ON Cliente.Campo4 = ClienteCampo4.ID ");
                }
                if (tipoRetorno == eTipoColuna.ClienteCampo5)
                {
                    sqlBuilder.Append("   Inner Join ClienteCampo5 ON Cliente.Campo5 = ClienteCampo5.ID ");
                }
                if (tipoRetorno == eTipoColuna.ProdutoCampo1)
                {
                    sqlBuilder.Append("   Inner Join ProdutoCampo1 ON Produto.Campo1 = ProdutoCampo1.ID ");
                }
                if (tipoRetorno == eTipoColuna.ProdutoCampo2)
                {
                    sqlBuilder.Append("   Inner Join ProdutoCampo2 ON Produto.Campo2 = ProdutoCampo2.ID ");
                }
                if (tipoRetorno == eTipoColuna.ProdutoCampo3)
                {
                    sqlBuilder.Append("   Inner Join ProdutoCampo3 ON Produto.Campo3 = ProdutoCampo3.ID ");
                }
                if (tipoRetorno == eTipoColuna.ProdutoCampo4)
                {
                    sqlBuilder.Append("   Inner Join ProdutoCampo4 ON Produto.Campo4 = ProdutoCampo4.ID ");
                }
                if (tipoRetorno == eTipoColuna.ProdutoCampo5)
                {
                    sqlBuilder.Append("   Inner Join ProdutoCampo5 ON Produto.Campo5 = ProdutoCampo5.ID ");
                }
                if (tipoRetorno == eTipoColuna.VendaCampo1)
                {
                    sqlBuilder.Append("   Inner Join VendaCampo1 ON Venda.Campo1 = VendaCampo1.ID ");
                }
                if (tipoRetorno == eTipoColuna.VendaCampo2)
                {
                    sqlBuilder.Append("   Inner Join VendaCampo2 ON Venda.Campo2 = VendaCampo2.ID ");
                }
                if (tipoRetorno == eTipoColuna.VendaCampo3)
                {
                    sqlBuilder.Append("   Inner Join VendaCampo3 ON Venda.Campo3 = VendaCampo3.ID ");
                }
                if (tipoRetorno == eTipoColuna.VendaCampo4)
                {
                    sqlBuilder.Append("   Inner Join VendaCampo4 ON Venda.Campo4 = VendaCampo4.ID ");
                }
                if (tipoRetorno == eTipoColuna.VendaCampo5)
                {
                    sqlBuilder.Append("   Inner Join VendaCampo5 ON Venda.Campo5 = VendaCampo5.ID ");
                }
                // Grouping by the name collapses repeats from many sales into one row per value;
                // SQLite takes Id_Valor from one of the rows in each group.
                sqlBuilder.Append("Group By ");
                sqlBuilder.Append(tabelaNome);
                sqlBuilder.Append(" ");
                sqlBuilder.Append("Order by ");
                sqlBuilder.Append(tabelaNome);

                using (var conexao = new SQLiteConnection(stringConexao))
                {
                    conexao.Open();

                    // Executa o comando
                    using (var da = new SQLiteDataAdapter(sqlBuilder.ToString(), conexao))
                    {
                        var dt = new DataTable();

                        // Fill runs on a thread-pool thread; the connection was already opened
                        // synchronously above.
                        await Task.Run(() => da.Fill(dt));

                        return dt;
                    }
                }
            }
            catch (Exception ex)
            {
                // Callers get a plain Exception whose message prefixes the original message; the
                // original exception type is not kept.
                throw new Exception($"Erro ao retornar itens.\n{ex.Message}");
            }
        }
    }
}

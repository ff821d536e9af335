/*
 * Tipo describes a lookup table: which table to read, which column holds the integer key and which
 * holds the text value, plus display labels and flags. Instances come from two sources.
 * GetHardcodedTipos builds three fixed entries, and RetornaTipos yields those first and then one
 * entry per row of X_TIPOS. The query methods turn a Tipo into SQL over the table it names.
 * Identifiers are wrapped by QuoteIdentificador, and the one searched value is passed as a
 * parameter. Every database call opens its own connection through DatabaseHelpers with the
 * connection string and licence key, and disposes it before returning.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

using Dapper;
using Cyreren.Services.Helpers;

namespace Cyreren.Services.Model
{
    public class Tipo
    {
        /// <summary>
        /// Key column of the described table; element queries alias it as ID and cast each value to
        /// int.
        /// </summary>
        public string NomeColunaId { get; set; }
        /// <summary>
        /// Text column of the described table; it is the WHERE target in RetornaIdDeValor and the
        /// ORDER BY column in the element queries.
        /// </summary>
        public string NomeColunaValor { get; set; }
        public string Tabela { get; set; }
        /// <summary>
        /// Value of X_TIPOS.Nome for rows read from that table; Salvar uses it as the UPDATE key,
        /// so changing it points Salvar at a different row or at none.
        /// </summary>
        public string DescricaoOriginal { get; set; }
        public string DescricaoSingular { get; set; }
        public string DescricaoPlural { get; set; }
        /// <summary>
        /// Key for every lookup by eTipo; for X_TIPOS rows it is the ID column cast to eTipo.
        /// </summary>
        public eTipo TipoColuna { get; set; }
        public eGenero Genero { get; set; }
        public bool Ativo { get; set; }
        public bool PermiteFiltro { get; set; }
        public eCategoriaTipo Categoria { get; set; }

        /// <summary>
        /// Validates, then writes only the labels, Genero and Tabela back to X_TIPOS. NomeColunaId
        /// and NomeColunaValor are checked but never stored, and Ativo and Categoria are not
        /// written.
        /// </summary>
        public void Salvar(string stringConexao, string chaveLicenca)
        {
            // Checks fields in order and throws on the first missing one only; a whitespace-only
            // string counts as missing.
            void ValidaCampos()
            {
                if(string.IsNullOrWhiteSpace(this.NomeColunaId))
                {
                    throw new Exception("Nome da ColunaID obrigatório");
                }
                else if(string.IsNullOrWhiteSpace(this.NomeColunaValor))
                {
                    throw new Exception("Nome da ColunaValor obrigatório");
                }
                else if(string.IsNullOrWhiteSpace(this.DescricaoOriginal))
                {
                    throw new Exception("Descrição original obrigatória");
                }
                else if(string.IsNullOrWhiteSpace(this.DescricaoSingular))
                {
                    throw new Exception("Descrição no singular obrigatória");
                }
                else if(string.IsNullOrWhiteSpace(this.DescricaoPlural))
                {
                    throw new Exception("Descrição no plural obrigatória");
                }
            }

            ValidaCampos();

            // Dapper fills each @name from the property of the same name on this instance, and
            // Genero goes in as its enum value.
            var sql = @"
                Update X_TIPOS
                SET Descricao_Singular = @DescricaoSingular,
                Descricao_Plural = @DescricaoPlural,
                Genero = @Genero,
                Tabela = @Tabela
                Where Nome = @DescricaoOriginal;";

            using (IDbConnection conexao = Helpers.DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                // The affected-row count is ignored, so a DescricaoOriginal with no matching Nome
                // finishes without error and changes nothing.
                conexao.Execute(sql, this);
            }
        }

        public static int RetornaIdDeValor(List<Tipo> tipos, string valor, eTipo tipo, string stringConexao, string chaveLicenca)
        {
            // First throws InvalidOperationException when the list holds no Tipo of the requested
            // kind.
            Tipo tipoSelecionado = tipos.First(t => t.TipoColuna == tipo);

            string sql = $"SELECT {QuoteIdentificador(tipoSelecionado.NomeColunaId)} FROM {QuoteIdentificador(tipoSelecionado.Tabela)} WHERE {QuoteIdentificador(tipoSelecionado.NomeColunaValor)} = @valor LIMIT 1";
            using (IDbConnection conexao = Helpers.DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                // QueryFirstOrDefault<int> gives 0 when no row matches, so the caller sees 0 for a
                // value that is not found.
                return conexao.QueryFirstOrDefault<int>(sql, new { valor });
            }
        }
        /// <summary>
        /// Includes disabled rows.
        /// </summary>
        public static IEnumerable<Tipo> RetornaTipos(string stringConexao, string chaveLicenca)
        {
            return RetornaTipos(stringConexao, apenasAtivos: false, chaveLicenca);
        }
        /// <summary>
        /// This is a lazy iterator, so nothing runs until the result is enumerated. The three fixed
        /// entries come out before any connection is opened, so a caller that stops at one of them
        /// never touches the database. The connection and reader then stay open while the caller
        /// consumes rows, and close when enumeration ends or the enumerator is disposed.
        /// </summary>
        public static IEnumerable<Tipo> RetornaTipos(string stringConexao, bool apenasAtivos, string chaveLicenca)
        {
            foreach (Tipo tipo in GetHardcodedTipos())
                yield return tipo;

            // With apenasAtivos true the query is "SELECT * FROM X_TIPOS WHERE HABILITADO = 1;";
            // with false it has no filter.
            string sql = $@"SELECT * FROM X_TIPOS {(apenasAtivos ? "WHERE HABILITADO = 1;" : ";")}";

            using (IDbConnection conexao = DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                // A raw IDbCommand needs an open connection; the Dapper calls elsewhere open a
                // closed connection themselves.
                if (conexao.State != ConnectionState.Open)
                    conexao.Open();

                using (IDbCommand comandoSql = conexao.CreateCommand())
                {
                    comandoSql.CommandText = sql;
                    using (IDataReader reader = comandoSql.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            string nome = reader["Nome"].ToString();
                            string tabela = reader["Tabela"].ToString();
                            // ID goes through its string form, so 7 becomes (eTipo)7. A NULL gives
                            // an empty string, and Convert.ToInt32 throws FormatException on it.
                            eTipo tipoColuna = (eTipo)Convert.ToInt32(reader["ID"].ToString());

                            // Every X_TIPOS row gets ID and Nome as its key and value columns;
                            // only Tabela varies per row. The (bool) cast needs the provider to
                            // return Habilitado as a boolean.
                            yield return new Tipo()
                            {
                                Ativo = (bool)reader["Habilitado"],
                                NomeColunaId = "ID",
                                NomeColunaValor = "Nome",
                                DescricaoSingular = reader["Descricao_Singular"].ToString(),
                                DescricaoPlural = reader["Descricao_Plural"].ToString(),
                                DescricaoOriginal = nome,
                                Tabela = tabela,
                                Genero =  (eGenero)Convert.ToInt16(reader["Genero"].ToString()),
                                TipoColuna = tipoColuna,
                                PermiteFiltro = getPermiteFiltro(tipoColuna), 
                                Categoria = (eCategoriaTipo)Convert.ToInt16(reader["Categoria"].ToString())
                            };
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Wraps a name in double quotes and doubles any quote inside it: Cliente becomes "Cliente"
        /// and a"b becomes "a""b". A null name throws NullReferenceException.
        /// </summary>
        private static string QuoteIdentificador(string nome) => "\"" + nome.Replace("\"", "\"\"") + "\"";

        /// <summary>
        /// False for the eleven listed kinds and true for every other eTipo; the array is rebuilt
        /// on each call.
        /// </summary>
        private static bool getPermiteFiltro(eTipo tipoColuna) => !new eTipo[]
        {
            eTipo.ClienteFilial,
            eTipo.VendaProduto,
            eTipo.Quilos,
            eTipo.Litros,
            eTipo.Metros,
            eTipo.Quantidade,
            eTipo.Valor1,
            eTipo.Valor2,
            eTipo.Valor3,
            eTipo.Valor4,
            eTipo.Valor5
        }.Contains(tipoColuna);

        /// <summary>
        /// Searches RetornaTipos, disabled rows included, and stops at the first match, so a fixed
        /// kind needs no X_TIPOS query. When nothing matches, tipo is null and the next overload
        /// throws NullReferenceException.
        /// </summary>
        public static async Task<Dictionary<int, string>> GetElementosAsync(string stringConexao, eTipo tipoRetorno, string chaveLicenca)
        {
            Tipo tipo = RetornaTipos(stringConexao, chaveLicenca).FirstOrDefault(t => t.TipoColuna == tipoRetorno);
            return await GetElementosAsync(stringConexao, tipo, chaveLicenca);
        }

        public static async Task<Dictionary<int, string>> GetElementosAsync(string stringConexao, Tipo tipo, string chaveLicenca)
        {
            // All three identifiers come from the Tipo and are quoted, and the query takes no
            // parameters.
            string sql = $"SELECT {QuoteIdentificador(tipo.NomeColunaId)} AS ID, {QuoteIdentificador(tipo.NomeColunaValor)} AS NOME FROM {QuoteIdentificador(tipo.Tabela)} ORDER BY {QuoteIdentificador(tipo.NomeColunaValor)}";
            using (IDbConnection conexao = Helpers.DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                // Maps key to value. ToDictionary throws ArgumentException if two rows share an
                // ID.
                return (await conexao.QueryAsync(sql)).ToDictionary(row => (int)row.ID, row => (string)row.NOME);
            }
        }

        /// <summary>
        /// Maps value to key using the caller's list instead of X_TIPOS. Duplicate names throw
        /// ArgumentException, a NULL name throws as a key, and no matching kind leaves tipo null,
        /// so the next line throws NullReferenceException.
        /// </summary>
        public static async Task<Dictionary<string, int>> GetDictionaryAsync(string stringConexao, eTipo tipoRetorno, IEnumerable<Tipo> tipos, string chaveLicenca)
        {
            Tipo tipo = tipos.FirstOrDefault(t => t.TipoColuna == tipoRetorno);
            string sql = $"SELECT {QuoteIdentificador(tipo.NomeColunaId)} AS ID, {QuoteIdentificador(tipo.NomeColunaValor)} AS NOME FROM {QuoteIdentificador(tipo.Tabela)} ORDER BY {QuoteIdentificador(tipo.NomeColunaValor)}";
            using (IDbConnection conexao = Helpers.DatabaseHelpers.GetConnectionByConnectionString(stringConexao, chaveLicenca))
            {
                return (await conexao.QueryAsync(sql)).ToDictionary(row => (string)row.NOME, row => (int)row.ID);
            }
        }

        #region Tipos das tabelas do banco
        // The table types as X_TIPOS describes them (ID = eTipo, Tabela = Nome, values in "Nome"),
        // for loaders that need the table before reading X_TIPOS. Each call gives a new instance.
        public static Tipo VendasProduto => GetHardcodedTipos().First(t => t.TipoColuna == eTipo.VendaProduto);
        /// <summary>
        /// The property name serves as table name and as every label. For example, Filial gives
        /// Tabela, DescricaoOriginal, DescricaoSingular and DescricaoPlural all equal to "Filial",
        /// with ID and Nome as columns.
        /// </summary>
        public static Tipo Filial => DaTabela(eTipo.Filial, nameof(Filial));
        public static Tipo Estado => DaTabela(eTipo.Estado, nameof(Estado));
        public static Tipo Cidade => DaTabela(eTipo.Cidade, nameof(Cidade));
        public static Tipo Regiao => DaTabela(eTipo.Regiao, nameof(Regiao));
        public static Tipo Gerente => DaTabela(eTipo.Gerente, nameof(Gerente));
        public static Tipo Representante => DaTabela(eTipo.Representante, nameof(Representante));
        public static Tipo Canal => DaTabela(eTipo.Canal, nameof(Canal));
        public static Tipo Segmento => DaTabela(eTipo.Segmento, nameof(Segmento));
        public static Tipo Marca => DaTabela(eTipo.Marca, nameof(Marca));
        public static Tipo Linha => DaTabela(eTipo.Linha, nameof(Linha));
        public static Tipo Grupo => DaTabela(eTipo.Grupo, nameof(Grupo));
        public static Tipo Subgrupo => DaTabela(eTipo.Subgrupo, nameof(Subgrupo));
        public static Tipo Produto => DaTabela(eTipo.Produto, nameof(Produto));
        public static Tipo Cliente => DaTabela(eTipo.Cliente, nameof(Cliente));
        public static Tipo Coringa => DaTabela(eTipo.Coringa, nameof(Coringa));
        public static Tipo VendaCampo1 => DaTabela(eTipo.VendaCampo1, nameof(VendaCampo1));
        public static Tipo VendaCampo2 => DaTabela(eTipo.VendaCampo2, nameof(VendaCampo2));
        public static Tipo VendaCampo3 => DaTabela(eTipo.VendaCampo3, nameof(VendaCampo3));
        public static Tipo VendaCampo4 => DaTabela(eTipo.VendaCampo4, nameof(VendaCampo4));
        public static Tipo VendaCampo5 => DaTabela(eTipo.VendaCampo5, nameof(VendaCampo5));
        public static Tipo ProdutoCampo1 => DaTabela(eTipo.ProdutoCampo1, nameof(ProdutoCampo1));
        public static Tipo ProdutoCampo2 => DaTabela(eTipo.ProdutoCampo2, nameof(ProdutoCampo2));
        public static Tipo ProdutoCampo3 => DaTabela(eTipo.ProdutoCampo3, nameof(ProdutoCampo3));
        public static Tipo ProdutoCampo4 => DaTabela(eTipo.ProdutoCampo4, nameof(ProdutoCampo4));
        public static Tipo ProdutoCampo5 => DaTabela(eTipo.ProdutoCampo5, nameof(ProdutoCampo5));
        public static Tipo ClienteCampo1 => DaTabela(eTipo.ClienteCampo1, nameof(ClienteCampo1));
        public static Tipo ClienteCampo2 => DaTabela(eTipo.ClienteCampo2, nameof(ClienteCampo2));
        public static Tipo ClienteCampo3 => DaTabela(eTipo.ClienteCampo3, nameof(ClienteCampo3));
        public static Tipo ClienteCampo4 => DaTabela(eTipo.ClienteCampo4, nameof(ClienteCampo4));
        public static Tipo ClienteCampo5 => DaTabela(eTipo.ClienteCampo5, nameof(ClienteCampo5));

        /// <summary>
        /// Genero and Categoria keep their enum defaults. None of these kinds is in the
        /// getPermiteFiltro list, so each gets PermiteFiltro true.
        /// </summary>
        private static Tipo DaTabela(eTipo tipo, string tabela)
        {
            return new Tipo
            {
                Ativo = true,
                NomeColunaId = "ID",
                NomeColunaValor = "Nome",
                DescricaoOriginal = tabela,
                DescricaoSingular = tabela,
                DescricaoPlural = tabela,
                Tabela = tabela,
                TipoColuna = tipo,
                PermiteFiltro = getPermiteFiltro(tipo)
            };
        }
        #endregion

        /// <summary>
        /// Retorna os tipos que não ficam na tabela X_TIPOS
        /// </summary>
        /// <returns>Tipos</returns>
        internal static IEnumerable<Tipo> GetHardcodedTipos()
        {
            // Reads the Cliente table under its own kind, ClienteFilial. Because it is in the
            // getPermiteFiltro list, PermiteFiltro is false.
            yield return new Tipo
            {
                Ativo = true,
                NomeColunaId = "ID",
                NomeColunaValor = "Nome",
                DescricaoSingular = "Rede de clientes",
                DescricaoPlural = "Redes de clientes",
                DescricaoOriginal = "Clientes (filiais agrupadas)",
                Tabela = "Cliente",
                Genero = eGenero.Masculino,
                TipoColuna = eTipo.ClienteFilial,
                PermiteFiltro = getPermiteFiltro(eTipo.ClienteFilial)
            };

            // The value column is ID itself, so a lookup by value compares against the key column.
            // VendasProduto depends on this entry: its First call throws if the entry is removed.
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
                TipoColuna = eTipo.VendaProduto,
                PermiteFiltro = getPermiteFiltro(eTipo.VendaProduto)
            };

            // TipoOperacao is not in the getPermiteFiltro list, so this is the only fixed entry
            // with PermiteFiltro true.
            yield return new Tipo
            {
                Ativo = true,
                NomeColunaId = "ID",
                NomeColunaValor = "Nome",
                DescricaoSingular = "Tipo de Operação",
                DescricaoPlural = "Tipos de Operação",
                DescricaoOriginal = "Tipo de Operação",
                Tabela = "TipoOperacao",
                Genero = eGenero.Masculino,
                TipoColuna = eTipo.TipoOperacao,
                PermiteFiltro = getPermiteFiltro(eTipo.TipoOperacao)
            };

        }
    }
}

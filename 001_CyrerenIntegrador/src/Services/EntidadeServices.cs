/*
 * Lists the distinct values of one column kind, given as an eTipoColuna, from a SQLite database
 * reached through the caller's connection string. GetValoresFromTipo picks the source for the
 * kind. Entity kinds go through that entity's own GetAll, and measure kinds go through GetValores,
 * which runs a fixed SQL text with Dapper. No state is kept between calls, and each call works
 * only with the connection string it is given.
 */
using Cyreren.Integrador.DataModel;
using Cyreren.Core.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SQLite;
using Dapper;

namespace Cyreren.Integrador.Services
{
    /// <summary>
    /// Stateless helper class. Every call is independent, so calls need no particular order.
    /// </summary>
    public static class EntidadeServices
    {
        /// <summary>
        /// Returns the candidate values for a column kind as strings. The Select projections are
        /// deferred, so the Nome or Nota of each item is read only when the caller enumerates the
        /// result. Throws ArgumentException for any kind without a case.
        /// </summary>
        public static IEnumerable<string> GetValoresFromTipo(eTipoColuna tipo, string connectionString)
        {
            // Measure columns are all read from VendaProduto by GetValores. Every other kind
            // delegates to its entity's GetAll.
            switch (tipo)
            {
                // Each entity case creates an empty instance only to reach its instance GetAll,
                // then keeps just the Nome of every row. This leaves the caller with a flat list
                // of names whatever the entity type.
                case eTipoColuna.Canal:
                    return new Canal().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Cidade:
                    return new Cidade().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Cliente:
                    return new Cliente().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.ClienteCampo1:
                    return new ClienteCampo1().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.ClienteCampo2:
                    return new ClienteCampo2().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.ClienteCampo3:
                    return new ClienteCampo3().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.ClienteCampo4:
                    return new ClienteCampo4().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.ClienteCampo5:
                    return new ClienteCampo5().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Coringa:
                    return new Coringa().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Estado:
                    return new Estado().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Filial:
                    return new Filial().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Gerente:
                    return new Gerente().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Grupo:
                    return new Grupo().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Linha:
                    return new Linha().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Litros:
                    // GROUP BY gives one row per distinct value and ORDER BY sorts them ascending.
                    // For example, if Litros holds 10, 5 and 10, the query yields two rows: 5,
                    // then 10. Rows where the column is NULL collapse into a single group.
                    return GetValores("Select Litros From VendaProduto Group By Litros Order By Litros", connectionString);
                case eTipoColuna.Marca:
                    return new Marca().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Metros:
                    return GetValores("Select Metros From VendaProduto Group By Metros Order By Metros", connectionString);
                case eTipoColuna.Produto:
                    return new Produto().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.ProdutoCampo1:
                    return new ProdutoCampo1().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.ProdutoCampo2:
                    return new ProdutoCampo2().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.ProdutoCampo3:
                    return new ProdutoCampo3().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.ProdutoCampo4:
                    return new ProdutoCampo4().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.ProdutoCampo5:
                    return new ProdutoCampo5().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Quantidade:
                    return GetValores("Select Quantidade From VendaProduto Group By Quantidade Order By Quantidade", connectionString);
                case eTipoColuna.Quilos:
                    return GetValores("Select Quilos From VendaProduto Group By Quilos Order By Quilos", connectionString);
                case eTipoColuna.Regiao:
                    return new Regiao().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Representante:
                    return new Representante().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Segmento:
                    return new Segmento().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Subgrupo:
                    return new Subgrupo().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.Valor1:
                    return GetValores("Select Valor1 From VendaProduto Group By Valor1 Order By Valor1", connectionString);
                case eTipoColuna.Valor2:
                    return GetValores("Select Valor2 From VendaProduto Group By Valor2 Order By Valor2", connectionString);
                case eTipoColuna.Valor3:
                    return GetValores("Select Valor3 From VendaProduto Group By Valor3 Order By Valor3", connectionString);
                case eTipoColuna.Valor4:
                    return GetValores("Select Valor4 From VendaProduto Group By Valor4 Order By Valor4", connectionString);
                case eTipoColuna.Valor5:
                    return GetValores("Select Valor5 From VendaProduto Group By Valor5 Order By Valor5", connectionString);
                // Venda differs from the other entities in two ways: GetAll is called on the type
                // rather than on a new instance, and the value taken is Nota rather than Nome.
                case eTipoColuna.Venda:
                    return Venda.GetAll(connectionString).Select(x => x.Nota);
                case eTipoColuna.VendaCampo1:
                    return new VendaCampo1().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.VendaCampo2:
                    return new VendaCampo2().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.VendaCampo3:
                    return new VendaCampo3().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.VendaCampo4:
                    return new VendaCampo4().GetAll(connectionString).Select(x => x.Nome);
                case eTipoColuna.VendaCampo5:
                    return new VendaCampo5().GetAll(connectionString).Select(x => x.Nome);
                // Reached by any eTipoColuna value without a case above, including integers cast
                // to the enum. The second argument names the offending parameter, tipo.
                default:
                    throw new ArgumentException("Tipo não reconhecido","tipo");
            }
        }
        /// <summary>
        /// Runs a query that selects one column and returns its values as strings. The query texts
        /// are fixed in GetValoresFromTipo, so no caller input is placed into the SQL.
        /// </summary>
        private static IEnumerable<string> GetValores(string query, string connectionString)
        {
            // The connection is disposed when the using block ends, even if the query throws.
            // Dapper opens the closed connection for the query itself.
            using (var c = new SQLiteConnection(connectionString))
            {
                // With Dapper's default buffering, Query reads every row into a list before
                // returning. This is why the result can still be enumerated after the using block
                // has disposed the connection.
                return c.Query<string>(query);
            }
        }
    }
}

/*
 * Represents one product line of a sale and reads and writes it in the SQLite VendaProduto table
 * with Dapper, opening a new connection on each call. A null ID marks a line that is not yet
 * stored: Save inserts it and records the generated ID, and later calls to Save update by that ID.
 * SaveAllAsync writes a batch with explicit IDs through Insert Or Replace, and DeleteAll empties
 * the table. Equality and hashing depend only on the sale and product IDs.
 */
using System.Collections.Generic;
using System.Data.SQLite;
using System.Threading.Tasks;
using Dapper;
using Cyreren.Integrador.Helpers;

namespace Cyreren.Integrador.DataModel
{
    public class VendaProduto : System.IEquatable<VendaProduto>
    {
        /// <summary>
        /// Null until the row is inserted; Save chooses between insert and update from this.
        /// </summary>
        public int? ID { get; set; }
        public int VendaID { get; set; }
        public int ProdutoID { get; set; }
        public double Quantidade { get; set; }
        public double Litros { get; set; }
        public double Quilos { get; set; }
        public double Metros { get; set; }
        public decimal Valor { get; set; }
        public decimal Rentabilidade { get; set; }
        public decimal Valor1 { get; set; }
        public decimal Valor2 { get; set; }
        public decimal Valor3 { get; set; }
        public decimal Valor4 { get; set; }
        public decimal Valor5 { get; set; }

        public VendaProduto() {}
        
        /// <summary>
        /// Leaves ID null, so the first Save inserts a new row.
        /// </summary>
        public VendaProduto(int vendaID, int produtoID, double quantidade, double litros, double quilos, double metros, decimal valor, decimal rentabilidade, decimal valor1, decimal valor2, decimal valor3, decimal valor4, decimal valor5)
        {
            this.VendaID = vendaID;
            this.ProdutoID = produtoID;
            this.Quantidade = quantidade;
            this.Litros = litros;
            this.Quilos = quilos;
            this.Metros = metros;
            this.Valor = valor;
            this.Rentabilidade = rentabilidade;
            this.Valor1 = valor1;
            this.Valor2 = valor2;
            this.Valor3 = valor3;
            this.Valor4 = valor4;
            this.Valor5 = valor5;
        }

        public VendaProduto(int id, int vendaID, int produtoID, double quantidade, double litros, double quilos, double metros, decimal valor, decimal rentabilidade, decimal valor1, decimal valor2, decimal valor3, decimal valor4, decimal valor5)
        {
            this.ID = id;
            this.VendaID = vendaID;
            this.ProdutoID = produtoID;
            this.Quantidade = quantidade;
            this.Litros = litros;
            this.Quilos = quilos;
            this.Metros = metros;
            this.Valor = valor;
            this.Rentabilidade = rentabilidade;
            this.Valor1 = valor1;
            this.Valor2 = valor2;
            this.Valor3 = valor3;
            this.Valor4 = valor4;
            this.Valor5 = valor5;
        }

        public static IEnumerable<VendaProduto> GetAll(string stringConnection)
        {
            string query = @"
                Select ID, VendaID, ProdutoID, Quantidade, Litros, Quilos, Metros,
                Valor, Rentabilidade, Valor1, Valor2, Valor3, Valor4, Valor5
                From VendaProduto";
            using (SQLiteConnection connection = new SQLiteConnection(stringConnection))
            {
                // Dapper's default buffered Query reads all rows into memory before the connection
                // is disposed, so the returned sequence stays usable.
                return connection.Query<VendaProduto>(sql: query);
            }
        }

        public static VendaProduto Get(int ID, string stringConnection)
        {
            string query = @"
                Select ID, VendaID, ProdutoID, Quantidade, Litros, Quilos, Metros,
                Valor, Rentabilidade, Valor1, Valor2, Valor3, Valor4, Valor5
                From VendaProduto Where ID = @ID Limit 1";
            using (SQLiteConnection connection = new SQLiteConnection(stringConnection))
            {
                // Returns null when no row has this ID.
                return connection.QueryFirstOrDefault<VendaProduto>(query, new { ID });
            }
        }

        public void Save(string stringConnection)
        {
            void Insert()
            {
                // Both statements run in one command on the same connection, so last_insert_rowid
                // returns the ID of the row just inserted; the parameter names bind to this
                // object's properties.
                string query = @"Insert Into VendaProduto(
                                VendaID, ProdutoID, Quantidade, Litros, Quilos, Metros, Valor, Rentabilidade,
                                Valor1, Valor2, Valor3, Valor4, Valor5
                            )
                            Values(
                                @VendaID, @ProdutoID, @Quantidade, @Litros, @Quilos, @Metros, @Valor, @Rentabilidade,
                                @Valor1, @Valor2, @Valor3, @Valor4, @Valor5
                            );
                            Select last_insert_rowid();";
                using (SQLiteConnection connection = new SQLiteConnection(stringConnection))
                {
                    // Storing the new ID makes a later Save on the same object an update instead
                    // of a second insert.
                    this.ID = connection.ExecuteScalar<int>(query, this);
                }
            }

            void Update()
            {
                string query = @"Update VendaProduto
                            Set VendaID = @VendaID,
                            ProdutoID = @ProdutoID,
                            Quantidade = @Quantidade,
                            Litros = @Litros,
                            Quilos = @Quilos,
                            Metros = @Metros,
                            Valor = @Valor,
                            Rentabilidade = @Rentabilidade,
                            Valor1 = @Valor1,
                            Valor2 = @Valor2,
                            Valor3 = @Valor3,
                            Valor4 = @Valor4,
                            Valor5 = @Valor5
                            Where ID = @ID";
                using (SQLiteConnection connection = new SQLiteConnection(stringConnection))
                {
                    // If no row has this ID, nothing changes and no error is raised.
                    connection.Execute(query, this);
                }
            }

            // Example: an object built without an id has ID null and is inserted; one read by Get
            // carries its ID and is updated.
            if (ID.HasValue)
                Update();
            else
                Insert();
        }

        public async static Task SaveAllAsync(IEnumerable<VendaProduto> vendaProdutos, string stringConnection)
        {
            // Unlike Save, this writes the ID column as given. A row whose ID already exists, or
            // that breaks another unique constraint, is deleted and replaced by the new values,
            // and generated IDs are not written back to the objects.
            string query = @"
                Insert Or Replace Into VendaProduto(
                    ID, VendaID, ProdutoID, Quantidade, Litros, Quilos, Metros, Valor, Rentabilidade,
                    Valor1, Valor2, Valor3, Valor4, Valor5
                )
                Values(
                    @ID, @VendaID, @ProdutoID, @Quantidade, @Litros, @Quilos, @Metros, @Valor, @Rentabilidade,
                    @Valor1, @Valor2, @Valor3, @Valor4, @Valor5
                )";
            using (var connection = new SQLiteConnection(stringConnection))
            {
                // The whole collection is passed as parameters in one ExecuteTransactionAsync call
                // on a single connection.
                await connection.ExecuteTransactionAsync(query, vendaProdutos);
            }
        }

        public static void DeleteAll(string stringConnection)
        {
            // There is no Where clause, so every sale line is removed.
            string query = @"Delete From VendaProduto";
            using (SQLiteConnection connection = new SQLiteConnection(stringConnection))
            {
                connection.Execute(query);
            }
        }

        public bool Equals(VendaProduto other)
        {
            // Two lines of the same product in the same sale count as equal even when their
            // quantities or IDs differ, so a HashSet keeps only one of them; other must not be
            // null.
            return VendaID == other.VendaID && ProdutoID == other.ProdutoID;
        }

        public override int GetHashCode()
        {
            var hashCode = -818763253;
            // Each field is folded in by multiply-and-add, which wraps on overflow in the default
            // unchecked context; an int hashes to its own value.
            hashCode = hashCode * -1521134295 + VendaID.GetHashCode();
            hashCode = hashCode * -1521134295 + ProdutoID.GetHashCode();
            return hashCode;
        }
    }
}

/*
 * Wraps one SQLiteConnection and gives the rest of the program commands, readers, scalars, data
 * tables and a manual transaction over it. The licence-key constructors do not work on the
 * original file. They either copy it to a temporary file and connect to the copy, or stream its
 * pages into a private in-memory database, so later changes land in that copy. ValidaBanco opens a
 * base this way to classify it as a demo or full base. RestringePermissoesUsuarioAsync prunes the
 * working copy to the rows a user may see. Most helpers open the connection lazily when it is
 * closed.
 */
using Cyreren.Core.Helpers;
using Cyreren.Core.Model;
using Cyreren.Core.Seguranca;
using SQLiteWrapper.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;

namespace Cyreren.Core.Data
{
    public class ConexaoSQLite : iConexao, IDisposable
    {
        /// <summary>
        /// Lowest X_VERSAO value accepted for a full base: 4 gives CompletoDesatualizado, and 5 or
        /// more gives CompletoValido.
        /// </summary>
        private const int VERSAO_ESPERADA_BANCO = 5;
        /// <summary>
        /// Set only by IniciarTransacao; ComitarTransacao and RollbackTransacao use it, so calling
        /// either one first hits a null reference.
        /// </summary>
        private SQLiteTransaction _transacao;
        /// <summary>
        /// Exact VENDAPRODUTO row count a demo base must have; one row more or less makes
        /// ValidaBanco report DemonstracaoAdulterado.
        /// </summary>
        private const int REGISTROS_BANCO_DEMONSTRACAO = 21094;
        public SQLiteConnection SqlConexao { get; private set; }
        public string StringConexao { get; private set; }

        /// <summary>
        /// Connects straight to the given file with no key and without copying it; the connection
        /// is not opened here.
        /// </summary>
        public ConexaoSQLite(string caminhoBanco)
        {
            var conexao = "Data Source=" + caminhoBanco + ";Version=3;";
            SqlConexao = new SQLiteConnection(conexao);
            this.StringConexao = conexao;
        }

        /// <summary>
        /// Same as the three-argument form with disk access, so it works on a temporary copy.
        /// </summary>
        public ConexaoSQLite(string caminhoBanco, string chaveLicenca)
        {
            CarregaBanco(caminhoBanco, chaveLicenca, eTipoAcesso.Disco);
        }

        public ConexaoSQLite(string caminhoBanco, string chaveLicenca, eTipoAcesso tipoAcesso)
        {
            this.CarregaBanco(caminhoBanco, chaveLicenca, tipoAcesso);
        }

        public void CarregaBanco(string caminhoBanco, string chaveLicenca, eTipoAcesso tipoAcesso)
        {
            // The in-memory connection is left open on purpose. SQLite drops a :memory: database
            // when its connection closes, so FecharConexao or Dispose discards the loaded data. A
            // new connection made from StringConexao sees an empty database.
            if (tipoAcesso == eTipoAcesso.Memoria)
            {
                //Passo 1: Abre a conexão com o banco em disco....
                StringConexao = @"Data Source=:memory:;Version=3;";
                SQLiteConnection conexaoSQLiteDisco = new SQLiteConnection(DatabaseHelpers.GetConnectionString(caminhoBanco, chaveLicenca));
                conexaoSQLiteDisco.Open();

                //Passo 2: Cria um banco em memória...
                SqlConexao = new SQLiteConnection(StringConexao);
                SqlConexao.Open();

                //Passo 3: Copia todos os itens do banco em disco para o banco em memória...
                conexaoSQLiteDisco.BackupDatabase(SqlConexao, "main", "main", -1, null, 0);
                // The backup above copied every page in one pass (page count -1), so the disk
                // connection is no longer needed.
                conexaoSQLiteDisco.Close();
            }
            else
            {
                // Disk mode copies the file to a new temporary path, overwriting any file there,
                // and keys the connection to the copy. The original is never opened, and the
                // connection stays closed until a helper opens it.
                string copiaBanco = GetCopiaBanco();
                StringConexao = DatabaseHelpers.GetConnectionString(copiaBanco, chaveLicenca);
                SqlConexao = new SQLiteConnection(StringConexao);

                string GetCopiaBanco()
                {
                    string caminhoArquivoTemporario = PastasPadrao.GetArquivoTemporario();
                    File.Copy(caminhoBanco, caminhoArquivoTemporario, true);
                    return caminhoArquivoTemporario;
                }
            }
        }


        /// <summary>
        /// Closes before disposing; in memory mode this loses the loaded database.
        /// </summary>
        public void Dispose()
        {
            FecharConexao();
            SqlConexao.Dispose();
            GC.SuppressFinalize(this);
        }

        public void AbrirConexao()
        {
            SqlConexao.Open();
        }

        public void FecharConexao()
        {
            SqlConexao.Close();
        }

        public void IniciarTransacao()
        {
            _transacao = SqlConexao.BeginTransaction();
        }

        public void ComitarTransacao()
        {
            _transacao.Commit();
        }

        public void RollbackTransacao()
        {
            _transacao.Rollback();
        }

        public void ExecutarComando(string strComando)
        {
            // Delegates with a command timeout of 0.
            ExecutarComando(strComando, 0);
        }

        public void ExecutarComando(string strComando, int TempoMaximoResposta)
        {
            using (SQLiteCommand sqlCom = new SQLiteCommand(strComando, SqlConexao))
            {
                sqlCom.CommandTimeout = TempoMaximoResposta;
                // Opens lazily, so callers need not call AbrirConexao first; the connection then
                // stays open after the command.
                if (SqlConexao.State != ConnectionState.Open) SqlConexao.Open();
                sqlCom.ExecuteNonQuery();
            }
        }

        public void ExecutarComando(string strComando, SQLiteParameter[] parametros)
        {
            using (SQLiteCommand sqlCom = new SQLiteCommand(strComando, SqlConexao))
            {
                sqlCom.CommandType = CommandType.Text;
                sqlCom.Parameters.AddRange(parametros);
                if (SqlConexao.State != ConnectionState.Open) SqlConexao.Open();
                sqlCom.Prepare();
                sqlCom.ExecuteNonQuery();
            }
        }

        public void ExecutarComandoLote(string strComando, List<SQLiteParameter[]> parametros)
        {
            using (SQLiteCommand sqlCom = new SQLiteCommand(strComando, SqlConexao))
            {
                sqlCom.CommandType = CommandType.Text;
                //Parâmetros de apoio
                foreach (var item in parametros[0])
                    sqlCom.Parameters.Add(item.ParameterName, item.DbType);

                if (SqlConexao.State != ConnectionState.Open) SqlConexao.Open();
                sqlCom.Prepare();
                // If any execution throws, the transaction is disposed without Commit and every
                // row of the batch is rolled back.
                using (var tr = SqlConexao.BeginTransaction())
                {
                    foreach (var lote in parametros)
                    {
                        foreach (var parametro in lote)
                        {
                            // Values persist between iterations, so a name missing from a later
                            // array keeps the previous row's value; a name absent from the first
                            // array is not found in the collection.
                            sqlCom.Parameters[parametro.ParameterName].Value = parametro.Value;
                        }
                        sqlCom.ExecuteNonQuery();
                    }
                    tr.Commit();
                }
            }
        }

        public DataTable RetornarDataTable(string strComando)
        {
            DataTable dt = new DataTable();
            // The adapter opens a closed connection for the fill and closes it afterwards; an
            // already open connection stays open.
            using (SQLiteDataAdapter Adapter = new SQLiteDataAdapter(strComando, SqlConexao))
            {
                Adapter.Fill(dt);
            }
            return dt;
        }

        public async Task<DataTable> RetornarDataTableAsync(string strComando)
        {
            DataTable dt = new DataTable();
            using (SQLiteDataAdapter Adapter = new SQLiteDataAdapter(strComando, SqlConexao))
            {
                // The blocking Fill runs on a pool thread; the adapter is disposed only after the
                // await completes, because the using block encloses it.
                await Task.Run(() =>
                {
                    Adapter.Fill(dt);
                });
            }
            return dt;
        }


        /// <summary>
        /// The reader is returned open over SqlConexao, and the caller must dispose it; the
        /// connection is left open.
        /// </summary>
        public IDataReader RetornarLeitor(string strComando)
        {
            using (SQLiteCommand sqlCom = new SQLiteCommand(strComando, SqlConexao))
            {
                if (SqlConexao.State != ConnectionState.Open) SqlConexao.Open();
                return sqlCom.ExecuteReader();
            }
        }

        public IDataReader RetornarLeitor(string strComando, SQLiteParameter[] parametros)
        {
            using (SQLiteCommand sqlCom = new SQLiteCommand(strComando, SqlConexao))
            {
                if (SqlConexao.State != ConnectionState.Open) SqlConexao.Open();
                sqlCom.Parameters.AddRange(parametros);
                return sqlCom.ExecuteReader();
            }
        }

        public async Task<IDataReader> RetornarLeitorAsync(string strComando)
        {
            using (SQLiteCommand comando = new SQLiteCommand(strComando, SqlConexao))
            {
                if (SqlConexao.State != ConnectionState.Open) SqlConexao.Open();
                return await comando.ExecuteReaderAsync();
            }
        }

        /// <summary>
        /// ExecuteScalar gives the first column of the first row, or null when there are no rows;
        /// callers such as ValidaBanco convert that result.
        /// </summary>
        public object RetornarValor(string strComando)
        {
            if (SqlConexao.State != ConnectionState.Open) SqlConexao.Open();
            using (SQLiteCommand sqlCom = new SQLiteCommand(strComando, SqlConexao))
            {
                return sqlCom.ExecuteScalar();
            }
        }

        public object RetornarValor(string strComando, SQLiteParameter[] parametros)
        {
            if (SqlConexao.State != ConnectionState.Open) SqlConexao.Open();
            using (SQLiteCommand sqlCom = new SQLiteCommand(strComando, SqlConexao))
            {
                sqlCom.Parameters.AddRange(parametros);
                return sqlCom.ExecuteScalar();
            }
        }




        #region "VALIDAÇÃO BANCO PARA CARGA"


        /// <summary>
        /// Classifies a base file before it is used. Each branch first checks that the file exists,
        /// then opens it through the disk-copy constructor, so the check reads a temporary copy.
        /// Any exception while copying, opening or querying, such as a wrong key or a missing
        /// table, is reported as that branch's Corrompido status.
        /// </summary>
        public static eStatusBanco ValidaBanco(string caminho, string chaveLicenca, bool demonstracao)
        {
            if (demonstracao)
            {
                if (!File.Exists(caminho))
                    return eStatusBanco.DemonstracaoNaoEncontrado;
                try
                {
                    using (var conexao = new ConexaoSQLite(caminho, chaveLicenca))
                    {
                        // Only an exact match is valid; any other count means
                        // DemonstracaoAdulterado.
                        if (Convert.ToInt32(conexao.RetornarValor("SELECT COUNT(*) FROM VENDAPRODUTO;")) != REGISTROS_BANCO_DEMONSTRACAO)
                            return eStatusBanco.DemonstracaoAdulterado;
                        else
                            return eStatusBanco.DemonstracaoValido;
                    }
                }
                catch
                {
                    return eStatusBanco.DemonstracaoCorrompido;
                }

            }
            else
            {
                if (!File.Exists(caminho))
                    return eStatusBanco.CompletoNaoEncontrado;
                try
                {
                    using (var conexao = new ConexaoSQLite(caminho, chaveLicenca))
                    {
                        // Convert.ToInt32 turns a null scalar from an empty X_VERSAO into 0, which
                        // is below the expected version and gives CompletoDesatualizado. A NULL
                        // column value throws and ends as CompletoCorrompido.
                        if (Convert.ToInt32(conexao.RetornarValor($"SELECT VERSAO FROM X_VERSAO LIMIT 1;")) < VERSAO_ESPERADA_BANCO)
                            return eStatusBanco.CompletoDesatualizado;
                        else
                            return eStatusBanco.CompletoValido;
                    }
                }
                catch
                {
                    return eStatusBanco.CompletoCorrompido;
                }
            }
        }

        #endregion

        #region "AJUSTA BANCO VENDAS"

        /// <summary>
        /// Joins the ids of one filter type into a comma list for an IN clause, e.g. ids 3 and 7
        /// give "3,7". Callers only ask for types present in the list, so the result is never
        /// empty.
        /// </summary>
        private string RetornaIdsDeTipo(eTipoColuna tipo, List<Filtro> filtros)
        {
            var ids = filtros.Where(t => t.Tipo == tipo).Select(s => s.Id).ToList();
            return String.Join(",", ids);
        }



        /// <summary>
        /// Rewrites the working copy so it holds only data the user may see. For each filter type
        /// present, it deletes dimension rows outside the allowed ids, then the sales or sold
        /// products that depend on them. All statements are gathered into one script, run by a
        /// single ExecutarComando call on a pool thread.
        /// </summary>
        public async Task RestringePermissoesUsuarioAsync(Usuario usuario)
        {
            await Task.Run(() =>
            {
                // A type with no filter leaves that dimension unrestricted.
                List<Filtro> filtros = usuario.FiltrosPadrao.ToList();
                bool possuiFiltroFilial = filtros.Exists(t => t.Tipo == eTipoColuna.Filial);
                bool possuiFiltroEstado = filtros.Exists(t => t.Tipo == eTipoColuna.Estado);
                bool possuiFiltroCidade = filtros.Exists(t => t.Tipo == eTipoColuna.Cidade);
                bool possuiFiltroRegiao = filtros.Exists(t => t.Tipo == eTipoColuna.Regiao);
                bool possuiFiltroGerente = filtros.Exists(t => t.Tipo == eTipoColuna.Gerente);
                bool possuiFiltroRepresentante = filtros.Exists(t => t.Tipo == eTipoColuna.Representante);
                bool possuiFiltroCanal = filtros.Exists(t => t.Tipo == eTipoColuna.Canal);
                bool possuiFiltroSegmento = filtros.Exists(t => t.Tipo == eTipoColuna.Segmento);
                bool possuiFiltroMarca = filtros.Exists(t => t.Tipo == eTipoColuna.Marca);
                bool possuiFiltroLinha = filtros.Exists(t => t.Tipo == eTipoColuna.Linha);
                bool possuiFiltroGrupo = filtros.Exists(t => t.Tipo == eTipoColuna.Grupo);
                bool possuiFiltroSubGrupo = filtros.Exists(t => t.Tipo == eTipoColuna.Subgrupo);
                bool possuiFiltroProduto = filtros.Exists(t => t.Tipo == eTipoColuna.Produto);
                bool possuiFiltroCliente = filtros.Exists(t => t.Tipo == eTipoColuna.Cliente);
                bool possuiFiltroCoringa = filtros.Exists(t => t.Tipo == eTipoColuna.Coringa);

                StringBuilder apagarCritica = new StringBuilder();
                if (possuiFiltroFilial)
                {
                    var filialIds = RetornaIdsDeTipo(eTipoColuna.Filial, filtros);
                    apagarCritica.AppendLine($"Delete From Venda Where FilialID NOT IN ({filialIds});");
                    apagarCritica.AppendLine($"Delete From Filial Where ID NOT IN ({filialIds});");
                }
                if (possuiFiltroEstado)
                {
                    var estadoIds = RetornaIdsDeTipo(eTipoColuna.Estado, filtros);
                    // Order matters because each later delete reads what the earlier one left.
                    // Cities of other states go first, then clients of removed cities, then those
                    // clients' sales.
                    apagarCritica.AppendLine($"Delete From Estado Where ID NOT IN ({estadoIds});");
                    apagarCritica.AppendLine($"Delete From Cidade Where EstadoID NOT IN ({estadoIds});");
                    apagarCritica.AppendLine($"Delete From Cliente Where CidadeID NOT IN (Select ID FROM Cidade);");
                    apagarCritica.AppendLine($"Delete From Venda Where ClienteID NOT IN (Select ID FROM Cliente);");
                }
                if (possuiFiltroCidade)
                {
                    var cidadeIds = RetornaIdsDeTipo(eTipoColuna.Cidade, filtros);
                    apagarCritica.AppendLine($"Delete From Cidade Where ID NOT IN ({cidadeIds});");
                    // City ids filter clients directly, and sales are then trimmed through the
                    // surviving clients.
                    apagarCritica.AppendLine($"Delete From Cliente Where CidadeID NOT IN ({cidadeIds});");
                    apagarCritica.AppendLine($"Delete From Venda Where ClienteID NOT IN (Select ID FROM Cliente);");
                }
                if (possuiFiltroRegiao)
                {
                    var regiaoIds = RetornaIdsDeTipo(eTipoColuna.Regiao, filtros);
                    apagarCritica.AppendLine($"Delete From Regiao Where ID NOT IN ({regiaoIds});");
                    // Regiao, Gerente, Representante, Canal, Segmento and Coringa filter sales
                    // directly by their own id column, with no intermediate table.
                    apagarCritica.AppendLine($"Delete From Venda Where RegiaoID NOT IN ({regiaoIds});");
                }
                if (possuiFiltroGerente)
                {
                    var gerenteIds = RetornaIdsDeTipo(eTipoColuna.Gerente, filtros);
                    apagarCritica.AppendLine($"Delete From Gerente Where ID NOT IN ({gerenteIds});");
                    apagarCritica.AppendLine($"Delete From Venda Where GerenteID NOT IN ({gerenteIds});");
                }
                if (possuiFiltroRepresentante)
                {
                    var representanteIds = RetornaIdsDeTipo(eTipoColuna.Representante, filtros);
                    apagarCritica.AppendLine($"Delete From Representante Where ID NOT IN ({representanteIds});");
                    apagarCritica.AppendLine($"Delete From Venda Where RepresentanteID NOT IN ({representanteIds});");
                }
                if (possuiFiltroCanal)
                {
                    var canalIds = RetornaIdsDeTipo(eTipoColuna.Canal, filtros);
                    apagarCritica.AppendLine($"Delete From Canal Where ID NOT IN ({canalIds});");
                    apagarCritica.AppendLine($"Delete From Venda Where CanalID NOT IN ({canalIds});");
                }
                if (possuiFiltroSegmento)
                {
                    var segmentoIds = RetornaIdsDeTipo(eTipoColuna.Segmento, filtros);
                    apagarCritica.AppendLine($"Delete From Segmento Where ID NOT IN ({segmentoIds});");
                    apagarCritica.AppendLine($"Delete From Venda Where SegmentoID NOT IN ({segmentoIds});");
                }
                if (possuiFiltroMarca)
                {
                    var marcaIds = RetornaIdsDeTipo(eTipoColuna.Marca, filtros);
                    apagarCritica.AppendLine($"Delete From Marca Where ID NOT IN ({marcaIds});");
                    // Product-side filters trim VendaProduto instead of Venda; the closing cleanup
                    // below brings Venda in line.
                    apagarCritica.AppendLine($"Delete From Produto Where MarcaID NOT IN ({marcaIds});");
                    apagarCritica.AppendLine($"Delete From VendaProduto Where ProdutoID NOT IN (Select ID From Produto);");
                }
                if (possuiFiltroLinha)
                {
                    var linhaIds = RetornaIdsDeTipo(eTipoColuna.Linha, filtros);
                    apagarCritica.AppendLine($"Delete From Linha Where ID NOT IN ({linhaIds});");
                    apagarCritica.AppendLine($"Delete From Produto Where LinhaID NOT IN ({linhaIds});");
                    apagarCritica.AppendLine($"Delete From VendaProduto Where ProdutoID NOT IN (Select ID From Produto);");
                }
                if (possuiFiltroGrupo)
                {
                    var grupoIds = RetornaIdsDeTipo(eTipoColuna.Grupo, filtros);
                    apagarCritica.AppendLine($"Delete From Grupo Where ID NOT IN ({grupoIds});");
                    apagarCritica.AppendLine($"Delete From Produto Where GrupoID NOT IN ({grupoIds});");
                    apagarCritica.AppendLine($"Delete From VendaProduto Where ProdutoID NOT IN (Select ID From Produto);");
                }
                if (possuiFiltroSubGrupo)
                {
                    var subGrupoIds = RetornaIdsDeTipo(eTipoColuna.Subgrupo, filtros);
                    apagarCritica.AppendLine($"Delete From Subgrupo Where ID NOT IN ({subGrupoIds});");
                    apagarCritica.AppendLine($"Delete From Produto Where SubgrupoID NOT IN ({subGrupoIds});");
                    apagarCritica.AppendLine($"Delete From VendaProduto Where ProdutoID NOT IN (Select ID From Produto);");
                }
                if (possuiFiltroProduto)
                {
                    var produtoIds = RetornaIdsDeTipo(eTipoColuna.Produto, filtros);
                    apagarCritica.AppendLine($"Delete From Produto Where ID NOT IN ({produtoIds});");
                    apagarCritica.AppendLine($"Delete From VendaProduto Where ProdutoID NOT IN ({produtoIds});");
                }
                if (possuiFiltroCliente)
                {
                    var clienteIds = RetornaIdsDeTipo(eTipoColuna.Cliente, filtros);
                    apagarCritica.AppendLine($"Delete From Cliente Where ID NOT IN ({clienteIds});");
                    apagarCritica.AppendLine($"Delete From Venda Where ClienteID NOT IN ({clienteIds});");
                }
                if (possuiFiltroCoringa)
                {
                    var coringaIds = RetornaIdsDeTipo(eTipoColuna.Coringa, filtros);
                    apagarCritica.AppendLine($"Delete From Coringa Where ID NOT IN ({coringaIds});");
                    apagarCritica.AppendLine($"Delete From Venda Where CoringaID NOT IN ({coringaIds});");
                }
                //Se foi apagado alterações na venda deve apagar produtos vendidos também
                if (apagarCritica.Length > 0)
                {
                    // Runs only when some filter applied. Sales with no remaining products go
                    // first, then sold products whose sale is gone, so both tables stay in step
                    // whichever side the filters touched.
                    apagarCritica.AppendLine($"DELETE FROM VENDA WHERE ID NOT IN (SELECT VENDAID FROM VENDAPRODUTO);");
                    apagarCritica.AppendLine($"DELETE FROM VENDAPRODUTO WHERE VENDAID NOT IN (SELECT ID FROM VENDA);");
                }
                // Masking is independent of the filters and zeroes Valor and Rentabilidade on
                // every remaining sold-product row.
                if (!usuario.PermiteVisualizarValor)
                    apagarCritica.AppendLine("Update VendaProduto Set Valor = 0, Rentabilidade = 0;");
                // The whole script goes to SQLite as one multi-statement command.
                ExecutarComando(apagarCritica.ToString());
            });
        }

        #endregion
    }
}

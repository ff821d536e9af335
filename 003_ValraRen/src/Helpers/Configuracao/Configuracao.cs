/*
 * Keeps application settings as name/value pairs loaded from a SQLite T_CONFIG table into the
 * in-memory Propriedades list. The typed properties read from and write to that list only, and
 * each write raises ConfiguracaoAtualizada with the field name. Nothing reaches the file until
 * SalvaPropriedades writes the whole list back. GetValorConfiguracao reads one value straight from
 * config.db in the maps folder, without any instance.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using Dapper;
using ValraRen.Model;
using Cyreren.Services;
using Microsoft.Data.Sqlite;

namespace ValraRen.Helpers.Configuracao
{
    public class Configuracao
    {
        /// <summary>
        /// A single connection, opened and closed around each load or save rather than held open.
        /// </summary>
        private readonly IDbConnection _conexao;

        public event EventHandler<ConfiguracaoAlteradaEventArgs> ConfiguracaoAtualizada;
        public List<IPropriedade> Propriedades { get; set; }

        public string CaminhoBancoConfiguracao { get; }
        public string CaminhoBanco
        {
            get => RetornaValor("CaminhoBanco").ToString();
            set => AtualizaValor("CaminhoBanco", value);
        }

        public bool BancoDemo
        {
            get => RetornaValor("BancoDemo").ToString() == "1";
            set => AtualizaValor("BancoDemo", value ? "1" : "0");
        }

        public bool PrimeiroAcesso
        {
            // A missing or empty value counts as a first access, so a fresh configuration reports
            // true.
            get => RetornaValor("PrimeiroAcesso").ToString() switch
            {
                "1" => true,
                "" => true,
                _ => false
            };
            set => AtualizaValor("PrimeiroAcesso", value ? "1" : "0");
        }

        public string MapKey
        {
            get => RetornaValor("MapKey").ToString();
            set => AtualizaValor("MapKey", value);
        }

        public Version Versao
        {
            get
            {
                // An absent field yields "", which fails to parse and falls back to 0.0.0.0.
                if (!Version.TryParse(RetornaValor("Versao"), out var versao))
                {
                    versao = new Version("0.0.0.0");
                }
                
                return versao;
            }
            
            set => AtualizaValor("Versao", value.ToString());
        }

        public Configuracao(string arquivoConfiguracao)
        {
            // Checked before connecting, so a missing file never leads to an empty database being
            // used.
            if (!File.Exists(arquivoConfiguracao))
                throw new Exception($"Não encontramos o arquivo de configurações em {arquivoConfiguracao}.\n\nVocê pode reinstalar o Cyreren BI para corrigir este problema.");

            var builder = new SqliteConnectionStringBuilder
            {
                DataSource = arquivoConfiguracao
            }.ToString();
            _conexao = new SqliteConnection(builder);
            CaminhoBancoConfiguracao = arquivoConfiguracao;

            Propriedades = new List<IPropriedade>();
            CarregaPropriedades();
        }

        private string RetornaValor(string campo)
        {
            // An unknown field returns "". If a name appears more than once, the first entry wins,
            // and AtualizaValor updates that same one.
            return Propriedades.Exists(p => p.Nome == campo) ? Propriedades.First(p => p.Nome == campo).Valor : "";
        }

        public void CarregaPropriedades()
        {
            Propriedades.Clear();

            // IFNULL turns NULL values into "", so every loaded Valor is a non-null string.
            var sql = "SELECT NM_CAMPO 'CAMPO', IFNULL(NM_VALOR, '') 'VALOR' FROM T_CONFIG";
            _conexao.Open();
            using (var command = _conexao.CreateCommand())
            {
                command.CommandText = sql;
                using (var reader = command.ExecuteReader())
                {
                    while (reader.Read())
                        Propriedades.Add(new Propriedade(reader["CAMPO"].ToString(), reader["VALOR"].ToString()));

                    _conexao.Close();
                }
            }
        }

        public static string GetValorConfiguracao(string nomeCampo)
        {
	        var mapaPasta = PastasPadrao.GetPastaMapas();
	        var caminhoConfiguracao = Path.Combine(mapaPasta, "config.db");
	        using var conexao = new SqliteConnection($"Data Source={caminhoConfiguracao};");
	        var sql = "Select Nm_Valor From T_Config Where Nm_Campo = @nomeCampo Limit 1";
	        // QuerySingle throws when no row matches, so a missing field raises an exception
	        // rather than returning "".
	        var valor = conexao.QuerySingle(sql, new { nomeCampo }).Nm_Valor.ToString();

			return valor;
        }
        
        public void SalvaPropriedades()
        {
            try
            {
                using (var command = _conexao.CreateCommand())
                {
                    _conexao.Open();
                    // Writes every property, changed or not. An existing row is replaced only if
                    // T_CONFIG enforces uniqueness on NM_CAMPO.
                    command.CommandText = "INSERT OR REPLACE INTO T_CONFIG(NM_CAMPO, NM_VALOR) VALUES(@nome, @valor);";

                    var parametroNome = command.CreateParameter();
                    parametroNome.ParameterName = "@nome";
                    command.Parameters.Add(parametroNome);

                    var parametroValor = command.CreateParameter();
                    parametroValor.ParameterName = "@valor";
                    command.Parameters.Add(parametroValor);

                    // The same command and parameter objects are reused for each property, with
                    // only their values changed between executions.
                    Propriedades.ForEach(p =>
                    {
                        parametroNome.Value = p.Nome ?? "";
                        parametroValor.Value = p.Valor ?? "";
                        command.ExecuteNonQuery();
                    });
                }
            }
            finally
            {
                // Runs even when an insert fails, so the shared connection is not left open for
                // the next load.
                _conexao.Close();
            }
        }

        private void AtualizaValor(string campo, string valor)
        {
            if (Propriedades.Exists(p => p.Nome == campo))
                Propriedades.First(p => p.Nome == campo).Valor = valor;
            else
                Propriedades.Add(new Propriedade(campo, valor));
            
            // Raised on every assignment, even when the value is unchanged or the field is new.
            ConfiguracaoAtualizada?.Invoke(this, new ConfiguracaoAlteradaEventArgs(campo));
        }

        public void SetaBancoDemonstracao()
        {
	        // Sets two fields in turn, so listeners receive two events: CaminhoBanco first, then
	        // BancoDemo.
	        var pasta = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Cyreren\\";
            CaminhoBanco = pasta + "Demonstracao.db";
            BancoDemo = true;
        }
    }

    public class ConfiguracaoAlteradaEventArgs : EventArgs
    {
        public string CampoAlterado { get; private set; }

        public ConfiguracaoAlteradaEventArgs(string campoAlterado)
        {
            CampoAlterado = campoAlterado;
        }
    }
}

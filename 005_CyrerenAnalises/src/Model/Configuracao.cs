/*
 * Loads name/value settings from the T_CONFIG table of a SQLite file into an in-memory list of
 * Propriedade objects. Typed properties read and write that list, not the database, so a change
 * only reaches the file when SalvaPropriedades writes every value back in one batch of UPDATE
 * statements. The constructor opens the file and loads the list at once, so getters work right
 * after construction. Booleans are stored as "1" or "0", and numbers and versions as text.
 */
using Cyreren.Core.Data;
using Cyreren.Core.Helpers;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;

namespace Cyreren.Analises.Model
{
    public class Configuracao
    {
        /// <summary>
        /// Shared by every typed property below; the load method replaces its contents and the save
        /// method writes all of them.
        /// </summary>
        public List<Propriedade> Propriedades { get; set; }
        public string CaminhoBancoConfiguracao { get; }

        public string EmailRemetente
        {
            get
            {
                // RetornaValor returns an empty string for a name that is absent from the table,
                // so this getter never returns null.
                return RetornaValor("EmailRemetente");
            }

            set
            {
                AtualizaValor("EmailRemetente", value);
            }
        }

        public string EmailSmtp
        {
            get
            {
                return RetornaValor("EmailSmtp").ToString();
            }

            set
            {
                AtualizaValor("EmailSmtp", value);
            }
        }

        public string EmailPorta
        {
            get
            {
                return RetornaValor("EmailPorta").ToString();
            }

            set
            {
                AtualizaValor("EmailPorta", value);
            }
        }

        public string EmailUsuario
        {
            get
            {
                return RetornaValor("EmailUsuario").ToString();
            }

            set
            {
                AtualizaValor("EmailUsuario", value);
            }
        }

        public string EmailSenha
        {
            get
            {
                return RetornaValor("EmailSenha").ToString();
            }

            set
            {
                AtualizaValor("EmailSenha", value);
            }
        }

        public bool EmailSSL
        {
            get
            {
                // Any stored text other than exactly "1", including an absent field, reads as
                // false.
                return RetornaValor("EmailSSL") == "1";
            }

            set
            {
                string valor = value ? "1" : "0";
                AtualizaValor("EmailSSL", valor);
            }
        }

        public string CaminhoBanco
        {
            get
            {
                return RetornaValor("CaminhoBanco").ToString();
            }

            set
            {
                AtualizaValor("CaminhoBanco", value);
            }
        }

        public bool BancoDemo
        {
            get
            {
                return RetornaValor("BancoDemo").ToString() == "1";
            }

            set
            {
                string valor = value ? "1" : "0";
                AtualizaValor("BancoDemo", valor);
            }
        }

        public int Aberturas
        {
            get
            {
                // A missing field gives an empty string, and Convert.ToInt32 throws
                // FormatException on it; "12" gives 12.
                return Convert.ToInt32(RetornaValor("Aberturas"));
            }

            set
            {
                AtualizaValor("Aberturas", value.ToString());
            }
        }

        public Version Versao
        {
            get
            {
                if (!Version.TryParse(RetornaValor("Versao"), out Version versao))
                {
                    versao = new Version("0.0.0.0");
                }

                return versao;
            }
            set => AtualizaValor("Versao", value.ToString());
        }

        /// <summary>
        /// Connection to the settings file, created in the constructor and used by both the load
        /// and the save methods.
        /// </summary>
        private iConexao dataBase;

        public Configuracao(string arquivoConfiguracao)
        {
            // Checked before any connection is created, so a missing file fails with this message.
            if (!File.Exists(arquivoConfiguracao))
            {
                throw new Exception(string.Format("Infelizmente não encontramos o arquivo de configurações em {0}.\n\nVocê pode reinstalar o Cyreren Análises para corrigir este problema.", arquivoConfiguracao));
            }

            dataBase = new ConexaoSQLite(arquivoConfiguracao);

            CaminhoBancoConfiguracao = arquivoConfiguracao;
            Propriedades = new List<Propriedade>();

            // Loaded right away so that every typed getter sees the stored values from
            // construction on.
            CarregaPropriedades();
        }

        private string RetornaValor(string strCampo)
        {
            // If a name repeats, the first entry wins; an unknown name or a null Valor yields an
            // empty string.
            Propriedade p = Propriedades.FirstOrDefault(x => x.Nome == strCampo);
            return p?.Valor ?? "";
        }

        public void CarregaPropriedades()
        {
            // Clearing first makes a reload replace the list rather than append duplicates, which
            // also drops any changes not yet saved.
            Propriedades.Clear();
            // IFNULL turns a null NM_VALOR into an empty string, so loaded values are never null.
            string strConsulta = @"SELECT NM_CAMPO 'CAMPO', IFNULL(NM_VALOR, '') 'VALOR' FROM T_CONFIG";

            using (IDataReader reader = dataBase.RetornarLeitor(strConsulta))
            {
                while (reader.Read())
                {
                    Propriedades.Add(new Propriedade(reader["CAMPO"].ToString(), reader["VALOR"].ToString()));
                }
            }
        }

        public void SalvaPropriedades()
        {
            StringBuilder strConsulta = new StringBuilder();

            // Builds one UPDATE per property and joins them into a single command, doubling single
            // quotes so a value like d'agua is written as d''agua. Only rows that already exist
            // are updated, so a name with no row changes nothing.
            foreach (Propriedade p in Propriedades)
            {
                strConsulta.AppendFormat("Update T_Config Set Nm_Valor = '{0}' Where Nm_Campo = '{1}';\n", p.Valor?.Replace("'", "''"), p.Nome?.Replace("'", "''"));
            }

            dataBase.ExecutarComando(strConsulta.ToString());
            dataBase.FecharConexao();
        }

        private void AtualizaValor(string strCampo, string strValor)
        {
            // First throws InvalidOperationException for a name that was never loaded, so setters
            // only work for fields already present in T_CONFIG and cannot add new settings.
            Propriedade p = Propriedades.First(x => x.Nome == strCampo);
            p.Valor = strValor;
        }

        public void SetaBancoDemonstracao()
        {
            // Only changes the in-memory list; SalvaPropriedades must be called to keep the switch
            // to the demonstration database.
            string pasta = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\Cyreren\";
            CaminhoBanco = $"{pasta}Demonstracao.db";
            BancoDemo = true;
        }
    }
}

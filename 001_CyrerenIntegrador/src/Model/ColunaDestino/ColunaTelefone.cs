/*
 * Describes the phone column of the Cliente category. Its metadata is constant, it has no database
 * column type, and ValorFromFonte returns the row's Telefone text, which per the description may
 * hold several numbers.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaTelefone : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Telefone;
            }
        }

        public eCategoriaColunaDestino Categoria
        {
            get
            {
                return eCategoriaColunaDestino.Cliente;
            }
        }

        public string Nome
        {
            get
            {
                return "Telefone";
            }
        }

        public string Descricao
        {
            get
            {
                return "Um ou mais telefones para contato do cliente";
            }
        }

        public string Exemplo
        {
            get
            {
                return "\"11 4002-8922\"";
            }
        }

        /// <summary>
        /// Null: there is no eTipoColuna mapping. Reading .Value without HasValue throws
        /// InvalidOperationException.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Returns Telefone as one string. Numbers are neither split nor validated here.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Telefone;
        }
    }
}

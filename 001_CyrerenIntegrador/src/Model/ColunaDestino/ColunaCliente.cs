/*
 * Describes the client-name column of the Cliente category. Its constant metadata maps it to
 * eTipoColuna.Cliente, and ValorFromFonte supplies the row's Cliente text.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaCliente : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Cliente;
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
                return "Nome do Cliente";
            }
        }

        public string Descricao
        {
            get
            {
                return "Nome fantasia ou razão social para identificação do cliente";
            }
        }

        public string Exemplo
        {
            get
            {
                return "\"Brinquedos Criança Ltda\"";
            }
        }

        /// <summary>
        /// Has the same enum member name, Cliente, as TipoColuna and Categoria. These are three
        /// distinct enums: eTipoColuna, eTipoColunaImportacao and eCategoriaColunaDestino.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.Cliente;
            }
        }

        /// <summary>
        /// Returns the name as read from the source row. No trimming or normalization is done here.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Cliente;
        }
    }
}

/*
 * Describes a free-text notes column of the Cliente category. Its metadata is constant, it has no
 * database column type, and ValorFromFonte returns the row's Observacoes text.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaObservacoes : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Observacoes;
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
                return "Observações";
            }
        }

        public string Descricao
        {
            get
            {
                return "Observações adicionais livres em um grande campo de até 500 caracteres. Este campo não poderá ser utilizado como filtro.";
            }
        }

        public string Exemplo
        {
            get
            {
                return "\"Cliente VIP, compra desde 2005. Tem acesso à tabela de descontos.\"";
            }
        }

        /// <summary>
        /// Null, so this column has no eTipoColuna mapping. This fits the description's statement
        /// that the field cannot be used as a filter.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Returns Observacoes as read. The 500-character figure in Descricao is only text, and
        /// this class truncates nothing.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Observacoes;
        }
    }
}

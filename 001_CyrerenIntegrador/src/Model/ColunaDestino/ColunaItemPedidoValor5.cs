/*
 * Describes the fifth extra money column of an order item. Its constant metadata maps it to
 * eTipoColuna.Valor5, and ValorFromFonte returns the row's Valor5 as currency text in the current
 * culture.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaItemPedidoValor5 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.ItemPedidoValorExtra5;
            }
        }

        public eCategoriaColunaDestino Categoria
        {
            get
            {
                return eCategoriaColunaDestino.ItemDoPedido;
            }
        }

        public string Nome
        {
            get
            {
                return "Campo extra 5";
            }
        }

        public string Descricao
        {
            get
            {
                return "Campo monetário adicional, como Desconto, Comissão, Impostos etc";
            }
        }

        /// <summary>
        /// Shares the unquoted sample "15,99" with the other three Valor columns.
        /// </summary>
        public string Exemplo
        {
            get
            {
                return "15,99";
            }
        }

        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.Valor5;
            }
        }

        /// <summary>
        /// Formats with "C". Under pt-BR, 0 becomes "R$ 0,00", so a zero amount still produces a
        /// non-empty string.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Valor5.ToString("C");
        }
    }
}

/*
 * Describes the third extra money column of an order item. Its constant metadata maps it to
 * eTipoColuna.Valor3, and ValorFromFonte formats the row's Valor3 as culture-dependent currency
 * text.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaItemPedidoValor3 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.ItemPedidoValorExtra3;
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
                return "Campo extra 3";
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
        /// A bare number with a decimal comma and no quotes, matching the other monetary samples
        /// rather than the quoted text ones.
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
                return eTipoColuna.Valor3;
            }
        }

        /// <summary>
        /// "C" applies the current culture's currency symbol, separators and decimal count. For
        /// example, under pt-BR, 1234.5 becomes "R$ 1.234,50".
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Valor3.ToString("C");
        }
    }
}

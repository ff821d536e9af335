/*
 * Describes the metres column of an order item (ItemDoPedido category). Its metadata is fixed, it
 * maps to eTipoColuna.Metros, and ValorFromFonte formats the row's Metros as a number with two
 * decimals.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaMetros : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Metros;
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
                return "Metros";
            }
        }

        public string Descricao
        {
            get
            {
                return "Total de metros do item do pedido";
            }
        }

        public string Exemplo
        {
            get
            {
                // Unquoted, like the monetary samples. It shows a decimal comma with exactly two
                // decimals, matching the "N2" output under a comma-decimal culture.
                return "12,98";
            }
        }

        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.Metros;
            }
        }

        /// <summary>
        /// "N2" uses the current culture and rounds to two decimals. For example, 1234.5 gives
        /// "1.234,50" under pt-BR and "1,234.50" under en-US, including the group separator.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Metros.ToString("N2");
        }
    }
}

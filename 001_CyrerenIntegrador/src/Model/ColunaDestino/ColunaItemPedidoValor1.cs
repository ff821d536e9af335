/*
 * Describes the first extra monetary destination column, an item-level field with its own database
 * column. It shares the Nome of the order-level extra field 1; Categoria tells the two apart.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaItemPedidoValor1 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.ItemPedidoValorExtra1;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.ItemDoPedido;
        public string Nome => "Campo extra 1";
        public string Descricao => "Campo monetário adicional, como Desconto, Comissão, Impostos etc";
        public string Exemplo => "15,99";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.ItemPedidoValorExtra1;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // "C" uses the current culture's currency symbol and separators.
            return linhaFonteDados.Valor1.ToString("C");
        }
    }
}

/*
 * Describes order-level extra text field 1 of an import, stored in the database column
 * CampoVenda1. It shares its Nome with the item-level monetary extra field, and Categoria tells
 * them apart.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaPedidoExtra1 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.PedidoCampoExtra1;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Campo extra 1";
        public string Descricao => "Campo de texto adicional do pedido, como Status, Responsável, Transportadora, dentre outros";
        public string Exemplo => "\"Pedido em aberto\"";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.CampoVenda1;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // The source row's CampoVenda1 string is passed through unchanged, null included.
            return linhaFonteDados.CampoVenda1;
        }
    }
}

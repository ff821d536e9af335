/*
 * Describes order-level extra text field 5 of an import, stored in the database column
 * CampoVenda5. Its description and example are the same for all five order-level extra fields.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaPedidoExtra5 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.PedidoCampoExtra5;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Campo extra 5";
        public string Descricao => "Campo de texto adicional do pedido, como Status, Responsável, Transportadora, dentre outros";

        public string Exemplo => "\"Pedido em aberto\"";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.CampoVenda5;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // The source row's CampoVenda5 string is passed through unchanged, null included.
            return linhaFonteDados.CampoVenda5;
        }
    }
}

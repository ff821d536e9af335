/*
 * Describes order-level extra text field 4 of an import, stored in the database column
 * CampoVenda4. Its description and example are the same for all five order-level extra fields.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaPedidoExtra4 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.PedidoCampoExtra4;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Campo extra 4";
        public string Descricao => "Campo de texto adicional do pedido, como Status, Responsável, Transportadora, dentre outros";
        public string Exemplo => "\"Pedido em aberto\"";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.CampoVenda4;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // The source row's CampoVenda4 string is passed through unchanged, null included.
            return linhaFonteDados.CampoVenda4;
        }
    }
}

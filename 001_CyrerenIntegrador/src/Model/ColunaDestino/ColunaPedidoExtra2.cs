/*
 * Describes order-level extra text field 2 of an import, stored in the database column
 * CampoVenda2. Its description and example are the same for all five order-level extra fields.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaPedidoExtra2 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.PedidoCampoExtra2;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Campo extra 2";
        public string Descricao => "Campo de texto adicional do pedido, como Status, Responsável, Transportadora, dentre outros";
        public string Exemplo => "\"Pedido em aberto\"";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.CampoVenda2;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // The source row's CampoVenda2 string is passed through unchanged, null included.
            return linhaFonteDados.CampoVenda2;
        }
    }
}

/*
 * Describes order-level extra text field 3 of an import, stored in the database column
 * CampoVenda3. Its description and example are the same for all five order-level extra fields.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaPedidoExtra3 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.PedidoCampoExtra3;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Campo extra 3";
        public string Descricao => "Campo de texto adicional do pedido, como Status, Responsável, Transportadora, dentre outros";
        public string Exemplo => "\"Pedido em aberto\"";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.CampoVenda3;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // The source row's CampoVenda3 string is passed through unchanged, null included.
            return linhaFonteDados.CampoVenda3;
        }
    }
}

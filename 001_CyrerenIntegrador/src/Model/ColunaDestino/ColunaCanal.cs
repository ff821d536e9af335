/*
 * Describes the sales-channel destination column of an import, an order-level text field stored in
 * the database's channel column.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaCanal : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Canal;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Canal de Vendas";
        public string Descricao => "Canal de venda ou distribuição do pedido";
        public string Exemplo => "\"Atacado\"";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.Canal;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // The source row's channel string is passed through unchanged, null included.
            return linhaFonteDados.Canal;
        }
    }
}

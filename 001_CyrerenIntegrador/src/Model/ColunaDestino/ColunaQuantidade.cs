/*
 * Describes the quantity destination column of an import, an item-level numeric field stored in
 * the database's quantity column.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaQuantidade : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Quantidade;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.ItemDoPedido;
        public string Nome => "Quantidade";
        public string Descricao => "Quantidade total do item no pedido";
        public string Exemplo => "15";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.Quantidade;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // "N1" gives one decimal with grouping; for example, 15 becomes 15.0 under an English
            // culture.
            return linhaFonteDados.Quantidade.ToString("N1");
        }
    }
}

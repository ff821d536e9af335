/*
 * Describes the kilograms destination column of an import, an item-level numeric field stored in
 * the database's kilograms column.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaQuilos : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Quilos;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.ItemDoPedido;
        public string Nome => "Quilos";
        public string Descricao => "Total de quilos do item do pedido";
        public string Exemplo => "19,2";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.Quilos;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // "N2" gives two decimals with grouping; for example, 19.2 becomes 19.20 under an
            // English culture.
            return linhaFonteDados.Quilos.ToString("N2");
        }
    }
}

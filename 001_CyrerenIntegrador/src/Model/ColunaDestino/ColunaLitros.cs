/*
 * Describes the litres destination column of an import, an item-level numeric field stored in the
 * database's litres column.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaLitros : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Litros;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.ItemDoPedido;
        public string Nome => "Litros";
        public string Descricao => "Total de litros do item do pedido";
        public string Exemplo => "19,2";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.Litros;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // "N2" gives two decimals with grouping; for example, 1234.5 becomes 1,234.50 under an
            // English culture.
            return linhaFonteDados.Litros.ToString("N2");
        }
    }
}

/*
 * Describes the profitability destination column of an import, an item-level amount that already
 * covers the whole quantity and has no database column type.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaRentabilidade : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Rentabilidade;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.ItemDoPedido;
        public string Nome => "Rentabilidade";
        public string Descricao => "Rentabilidade total do item (já multiplicada pela quantidade)";
        public string Exemplo => "1380,18";
        public eTipoColuna? TipoColunaBanco => null;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // "C" uses the current culture's currency symbol and separators.
            return linhaFonteDados.Rentabilidade.ToString("C");
        }
    }
}

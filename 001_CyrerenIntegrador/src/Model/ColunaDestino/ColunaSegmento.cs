/*
 * Describes the market segment destination column of an import, an order-level text field stored
 * in the database's segment column.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaSegmento : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Segmento;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Segmento";
        public string Descricao => "Segmento de mercado";
        public string Exemplo => "\"Moda e vestuário\"";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.Segmento;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // The source row's segment string is passed through unchanged, null included.
            return linhaFonteDados.Segmento;
        }
    }
}

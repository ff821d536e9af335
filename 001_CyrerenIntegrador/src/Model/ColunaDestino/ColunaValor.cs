/*
 * Describes the item value destination column of an import, an item-level amount that already
 * covers the whole quantity and has no database column type.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaValor : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Valor;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.ItemDoPedido;
        public string Nome => "Valor";
        public string Descricao => "Valor total do item (já multiplicado pela quantidade)";
        public string Exemplo => "2490,90";
        public eTipoColuna? TipoColunaBanco => null;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // "C" uses the current culture's currency symbol and separators.
            return linhaFonteDados.Valor.ToString("C");
        }
    }
}

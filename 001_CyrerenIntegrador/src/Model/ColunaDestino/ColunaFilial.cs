/*
 * Describes the branch destination column of an import, an order-level text field stored in the
 * database's branch column.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaFilial : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Filial;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Filial";
        public string Descricao => "Filial emissora do pedido ou nota";
        public string Exemplo => "\"Matriz\"";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.Filial;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // The source row's branch string is passed through unchanged, null included.
            return linhaFonteDados.Filial;
        }
    }
}

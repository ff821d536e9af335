/*
 * Describes the region destination column of an import, an order-level text field stored in the
 * database's region column.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaRegiao : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Regiao;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Região";
        public string Descricao => "Região ou área de vendas";
        public string Exemplo => "\"Nordeste\"";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.Regiao;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // The source row's region string is passed through unchanged, null included.
            return linhaFonteDados.Regiao;
        }
    }
}

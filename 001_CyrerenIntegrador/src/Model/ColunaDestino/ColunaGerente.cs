/*
 * Describes the manager destination column of an import, an order-level text field stored in the
 * database's manager column.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaGerente : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Gerente;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Gerente";
        public string Descricao => "Gerente, coordenador ou equipe de representantes";
        public string Exemplo => "\"Marcos Lima\"";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.Gerente;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // The source row's manager string is passed through unchanged, null included.
            return linhaFonteDados.Gerente;
        }
    }
}

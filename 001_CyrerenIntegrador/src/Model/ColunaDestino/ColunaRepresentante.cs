/*
 * Describes the sales representative destination column of an import, an order-level text field
 * stored in the database's representative column.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaRepresentante : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Representante;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Representante";
        public string Descricao => "Representante ou vendedor quem efetuou a venda";
        public string Exemplo => "\"Paulo Ribeiro\"";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.Representante;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // The source row's representative string is passed through unchanged, null included.
            return linhaFonteDados.Representante;
        }
    }
}

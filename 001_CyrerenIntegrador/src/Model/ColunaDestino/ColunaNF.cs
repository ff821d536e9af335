/*
 * Describes the invoice or order number destination column of an import, an order-level identifier
 * stored in the database's Pedido column.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaNF : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.NF;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "NF ou Pedido";
        public string Descricao => "Número da NF, Pedido ou outro identificador de venda";
        public string Exemplo => "\"4030-1\"";
        public eTipoColuna? TipoColunaBanco => eTipoColuna.Pedido;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            // The value comes from the source row's Nota property and is passed through unchanged.
            return linhaFonteDados.Nota;
        }
    }
}

/*
 * Describes the day destination column of an import. It is an order-level field and reads the day
 * from a source row as plain text.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaDia : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Dia;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Dia";
        public string Descricao => "Dia de emissão da nota ou pedido";
        public string Exemplo => "18";
        /// <summary>
        /// Null means this column has no matching database column type.
        /// </summary>
        public eTipoColuna? TipoColunaBanco => null;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Dia.ToString();
        }
    }
}

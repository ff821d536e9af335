/*
 * Describes the month destination column of an import. It is an order-level field and reads the
 * month from a source row as plain text.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaMes : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Mes;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Mês";
        public string Descricao => "Mês de emissão da nota ou pedido";
        public string Exemplo => "01";
        /// <summary>
        /// Null means this column has no matching database column type.
        /// </summary>
        public eTipoColuna? TipoColunaBanco => null;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Mes.ToString();
        }
    }
}

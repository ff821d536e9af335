/*
 * Describes the year destination column of an import. It is an order-level field and reads the
 * year from a source row as plain text.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaAno : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna => eTipoColunaImportacao.Ano;
        public eCategoriaColunaDestino Categoria => eCategoriaColunaDestino.Pedido;
        public string Nome => "Ano";
        public string Descricao => "Ano de emissão da nota ou pedido";
        public string Exemplo => "2022";
        /// <summary>
        /// Null means this column has no matching database column type.
        /// </summary>
        public eTipoColuna? TipoColunaBanco => null;

        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Ano.ToString();
        }
    }
}

/*
 * Describes the brand column of the Produto category. Its metadata is constant, it maps to
 * eTipoColuna.Marca, and ValorFromFonte copies the row's Marca text; the member order differs from
 * its sibling classes but has no effect.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaMarca : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Marca;
            }
        }

        public eCategoriaColunaDestino Categoria
        {
            get
            {
                return eCategoriaColunaDestino.Produto;
            }
        }

        public string Nome
        {
            get
            {
                return "Marca";
            }
        }

        public string Descricao
        {
            get
            {
                return "Marca do produto";
            }
        }

        public string Exemplo
        {
            get
            {
                return "\"Brinquemar\"";
            }
        }

        /// <summary>
        /// Returns Marca unchanged. A null linhaFonteDados throws NullReferenceException.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Marca;
        }

        /// <summary>
        /// Maps to eTipoColuna.Marca. It is declared after ValorFromFonte, which does not change
        /// how the interface members behave.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.Marca;
            }
        }
    }
}

/*
 * Describes the full-address column of the Cliente category. Its metadata is constant, it has no
 * database column type, and ValorFromFonte returns the row's Endereco text.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaEndereco : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Endereco;
            }
        }

        public eCategoriaColunaDestino Categoria
        {
            get
            {
                return eCategoriaColunaDestino.Cliente;
            }
        }

        public string Nome
        {
            get
            {
                return "Endereço";
            }
        }

        public string Descricao
        {
            get
            {
                return "Endereço completo para geolocalização do cliente";
            }
        }

        public string Exemplo
        {
            get
            {
                return "\"Rua das Flores, 100, Centro\"";
            }
        }

        /// <summary>
        /// Null, so this column has no eTipoColuna value. Reading .Value without a HasValue check
        /// throws InvalidOperationException.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return null;
            }
        }

        /// <summary>
        /// Returns Endereco unchanged. This class neither parses nor geocodes the address.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Endereco;
        }
    }
}

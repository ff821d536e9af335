/*
 * Describes the third free-text client column. Its metadata repeats that of the other extra client
 * columns, while slot number 3 ties together the import type ClienteCampoExtra3, the database type
 * CampoTextoCliente3 and the source property CampoCliente3.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaClienteExtra3 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.ClienteCampoExtra3;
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
                return "Campo extra 3";
            }
        }

        public string Descricao
        {
            get
            {
                return "Campo de texto adicional de cliente, como \"Tipo de Cliente\", \"Categoria\", \"Status financeiro\" etc.";
            }
        }

        public string Exemplo
        {
            get
            {
                return "\"Cliente VIP, compra desde 2005. Tem acesso à tabela de descontos.\"";
            }
        }

        /// <summary>
        /// Uses slot 3, which must stay in step with TipoColuna and ValorFromFonte. Otherwise the
        /// data is written to another numbered slot.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.CampoTextoCliente3;
            }
        }
        
        /// <summary>
        /// Returns CampoCliente3 unchanged, with no length limit applied here.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {            
            return linhaFonteDados.CampoCliente3;
        }
    }
}

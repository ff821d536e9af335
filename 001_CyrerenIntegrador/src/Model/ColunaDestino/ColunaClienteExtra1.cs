/*
 * Describes the first of five interchangeable free-text client columns. These five share Nome
 * pattern, Descricao and Exemplo, and differ only in the slot number. That number selects the
 * import type, the database column type and the LinhaFonteDados property to read.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaClienteExtra1 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.ClienteCampoExtra1;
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
                return "Campo extra 1";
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
        /// The slot number 1 is the same here as in ClienteCampoExtra1 and CampoCliente1. Keeping
        /// all three aligned keeps each value in its own database slot.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return  eTipoColuna.CampoTextoCliente1;
            }
        }

        /// <summary>
        /// Returns CampoCliente1 unchanged.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {            
            return linhaFonteDados.CampoCliente1;
        }
    }
}

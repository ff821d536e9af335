/*
 * Describes the second free-text client column. It matches the other extra client columns except
 * for its slot number, which picks ClienteCampoExtra2 as the import type, CampoTextoCliente2 as
 * the database type and CampoCliente2 as the source value.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaClienteExtra2 : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.ClienteCampoExtra2;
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
                return "Campo extra 2";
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
        /// Uses slot 2, which also appears in TipoColuna and ValorFromFonte. If one of the three
        /// changes alone, values land in a different slot from the one chosen.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.CampoTextoCliente2;
            }
        }

        /// <summary>
        /// Returns CampoCliente2 from the row unchanged.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.CampoCliente2;
        }
    }
}

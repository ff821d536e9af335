/*
 * Describes a destination column whose Categoria is Pedido, which maps to the database type
 * CoringaPedido and reads the row's Coringa value. Its Nome, Descricao and Exemplo reuse the
 * wording of the client extra text columns, with Nome numbered 6.
 */
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public class ColunaCoringa : IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna
        {
            get
            {
                return eTipoColunaImportacao.Coringa;
            }
        }

        /// <summary>
        /// Pedido, not Cliente: any grouping by Categoria places this column with order data,
        /// whatever its description text says.
        /// </summary>
        public eCategoriaColunaDestino Categoria
        {
            get
            {
                return eCategoriaColunaDestino.Pedido;
            }
        }

        public string Nome
        {
            get
            {
                return "Campo extra 6";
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
        /// The only eTipoColuna value in this folder that names the Pedido category.
        /// </summary>
        public eTipoColuna? TipoColunaBanco
        {
            get
            {
                return eTipoColuna.CoringaPedido;
            }
        }

        /// <summary>
        /// Returns Coringa unchanged.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados)
        {
            return linhaFonteDados.Coringa;
        }
    }
}

/*
 * Sets up the terms for mapping source data onto import target columns. eCategoriaColunaDestino
 * names the four groups a target column belongs to, each with a display label.
 * eTipoColunaImportacao lists every target column kind, marked with required, order and separator
 * attributes and grouped in regions by the same categories. IColunaDestino links a column kind and
 * category to its texts and optional database type, and pulls that column's text from a source
 * row.
 */
using System.ComponentModel;
using Cyreren.Core.Model;

namespace Cyreren.Integrador.Model.ColunaDestino
{
    public enum eCategoriaColunaDestino
    {
        [Description("Venda")]
        Pedido,
        [Description("Item da venda")]
        ItemDoPedido,
        [Description("Produto")]
        Produto,
        [Description("Cliente")]
        Cliente
    }
    /// <summary>
    /// Twelve members carry [Obrigatorio]: NF, Dia, Mes, Ano, Valor, Quantidade, Cliente, CNPJ,
    /// Estado, Cidade, Endereco and Produto. CNPJParte1 and CNPJParte2 sit outside the category
    /// regions.
    /// </summary>
    public enum eTipoColunaImportacao
    {
        #region Pedido
        [Obrigatorio]
        [Ordem(0)]
        NF,

        [Separator]
        [Obrigatorio]
        [Ordem(1)]
        Dia,

        [Obrigatorio]
        [Ordem(2)]
        Mes,

        [Obrigatorio]
        [Ordem(3)]
        Ano,


        [Separator]
        [Ordem(4)]
        Filial,

        [Ordem(5)]
        Representante,

        [Ordem(6)]
        Regiao,

        [Ordem(7)]
        Gerente,

        [Ordem(8)]
        Canal,

        [Ordem(9)]
        Segmento,

        [Separator]
        [Ordem(10)]
        PedidoCampoExtra1,

        [Ordem(11)]
        PedidoCampoExtra2,

        [Ordem(12)]
        PedidoCampoExtra3,

        [Ordem(13)]
        PedidoCampoExtra4,

        [Ordem(14)]
        PedidoCampoExtra5,

        [Ordem(15)]
        Coringa,
        #endregion

        #region ItemVenda
        [Obrigatorio]
        [Ordem(16)]
        Valor,

        [Obrigatorio]
        [Ordem(17)]
        Quantidade,

        [Ordem(18)]
        Rentabilidade,

        [Ordem(19)]
        Quilos,

        [Ordem(20)]
        Litros,

        [Ordem(21)]
        Metros,

        [Separator]
        [Ordem(22)]
        ItemPedidoValorExtra1,

        [Ordem(23)]
        ItemPedidoValorExtra2,

        [Ordem(24)]
        ItemPedidoValorExtra3,

        [Ordem(25)]
        ItemPedidoValorExtra4,

        [Ordem(26)]
        ItemPedidoValorExtra5,
        #endregion

        #region Cliente
        [Obrigatorio]
        [Ordem(27)]
        Cliente,

        /// <summary>
        /// Numeric values run implicitly from 0 to 27 up to Cliente, and from here the explicit
        /// assignments make value and Ordem differ. CNPJ is 30 with Ordem 28, Estado is 28 with
        /// Ordem 30, Cidade follows as 29, and Endereco is 31. From CEP (32, Ordem 33) to
        /// CNPJParte2 (52, Ordem 53), each value is one below its Ordem. No two members share a
        /// value, and no member has Ordem 29. Removing or moving an explicit assignment renumbers
        /// every implicit member after it.
        /// </summary>
        [Obrigatorio]
        [Ordem(28)]
        CNPJ = 30,

        [Separator]
        [Obrigatorio]
        [Ordem(30)]
        Estado = 28,

        [Obrigatorio]
        [Ordem(31)]
        Cidade,

        [Obrigatorio]
        [Ordem(32)]
        Endereco = 31,

        [Ordem(33)]
        CEP,

        [Separator]
        [Ordem(34)]
        Telefone,

        [Ordem(35)]
        Email,

        [Ordem(36)]
        Observacoes,

        [Separator]
        [Ordem(37)]
        ClienteCampoExtra1,

        [Ordem(38)]
        ClienteCampoExtra2,

        [Ordem(39)]
        ClienteCampoExtra3,

        [Ordem(40)]
        ClienteCampoExtra4,

        [Ordem(41)]
        ClienteCampoExtra5,
        #endregion
        
        #region Produto
        [Obrigatorio]
        [Ordem(42)]
        Produto,

        [Separator]
        [Ordem(43)]
        Marca,

        [Ordem(44)]
        Linha,

        [Ordem(45)]
        Grupo,

        [Ordem(46)]
        Subgrupo,

        [Separator]
        [Ordem(47)]
        ProdutoCampoExtra1,

        [Ordem(48)]
        ProdutoCampoExtra2,

        [Ordem(49)]
        ProdutoCampoExtra3,

        [Ordem(50)]
        ProdutoCampoExtra4,

        [Ordem(51)]
        ProdutoCampoExtra5,
        #endregion

        [Separator]
        [Ordem(52)]
        CNPJParte1,

        [Ordem(53)]
        CNPJParte2

    }

    /// <summary>
    /// A target column exposes its kind and category, display texts and an example. TipoColunaBanco
    /// is nullable, so callers must handle a column that has no database type.
    /// </summary>
    public interface IColunaDestino
    {
        public eTipoColunaImportacao TipoColuna { get; }
        public eCategoriaColunaDestino Categoria { get; }
        public string Nome { get; }
        public string Descricao { get; }
        public string Exemplo { get; }

        /// <summary>
        /// Returns this column's text from the given source row; each implementation decides how
        /// the row is read.
        /// </summary>
        public string ValorFromFonte(LinhaFonteDados linhaFonteDados);


        public eTipoColuna? TipoColunaBanco { get; }
    }

    
}

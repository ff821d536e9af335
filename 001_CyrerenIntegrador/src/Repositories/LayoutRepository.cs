/*
 * Provides import layouts: sets of column definitions built with LayoutImportacaoItem, each
 * pairing a column type with an optional integer and an optional display name. A display name is a
 * ColunaNome holding a singular form, a plural form and a grammatical gender. Get reads the layout
 * kept in the stored preferences through PreferenciasServices and throws if any step of that chain
 * is missing. The four builder methods construct fixed layouts in code and add their items in the
 * order written. The class holds no state, and each builder call allocates a new LayoutImportacao,
 * so callers can alter the result without affecting later calls.
 */
using System;
using Cyreren.Core.Model;
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Services;
using Cyreren.Integrador.Model.ColunaDestino;

namespace Cyreren.Integrador.Repositories
{
    /// <summary>
    /// Static and stateless, so nothing needs initialising before use; its only outside dependency
    /// is the preferences lookup in Get.
    /// </summary>
    public static class LayoutRepository
    {
        /// <summary>
        /// Returns the layout that belongs to the saved preferences, rather than building one, so
        /// edits made to the returned object are made to the object the preferences hold.
        /// </summary>
        public static LayoutImportacao Get()
        {
            // Each null check throws a plain Exception whose Portuguese message names the missing
            // level, so a caller can tell from the message where the chain stopped. Nothing here
            // falls back to a builder such as GetLayoutPadrao, so the preferences must be created
            // and filled first.
            var preferencias = PreferenciasServices.GetPreferencias() ?? throw new Exception("Preferências ainda não criadas");
            // Reached only when preferences exist; the import section inside them can still be
            // null on its own and gets its own message.
            var importacao = preferencias.Importacao ?? throw new Exception("Preferências de importação não criadas");
            // The last link: the layout itself is checked, so a non-null return here is guaranteed
            // to callers.
            return importacao.LayoutImportacao ?? throw new Exception("Layout de importação não criado");
        }

        /// <summary>
        /// Builds the smallest of the four layouts, with 18 items, each given an integer as the
        /// second constructor argument.
        /// </summary>
        public static LayoutImportacao GetLayoutPadrao()
        {
            // It keeps the tax identifier as a single CNPJ column with the integer 18, where the
            // other integer-sized layouts use CNPJParte1 and CNPJParte2 (9 and 4). Dia, Mes and
            // Ano follow NF directly instead of following Cliente. Only Filial, Representante,
            // Quantidade and Rentabilidade get a ColunaNome; the other items use the constructor
            // without a name.
            return new LayoutImportacao
            {
                new LayoutImportacaoItem(eTipoColunaImportacao.NF, 6),
                new LayoutImportacaoItem(eTipoColunaImportacao.Dia, 2),
                new LayoutImportacaoItem(eTipoColunaImportacao.Mes, 2),
                new LayoutImportacaoItem(eTipoColunaImportacao.Ano, 4),
                new LayoutImportacaoItem(eTipoColunaImportacao.Filial, 20, new ColunaNome("Filial", "Filiais", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Representante, 30, new ColunaNome("Representante", "Representantes", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Valor, 11),
                new LayoutImportacaoItem(eTipoColunaImportacao.Quantidade, 11, new ColunaNome("Quantidade", "Quantidade", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Rentabilidade, 11, new ColunaNome("Rentabilidade", "Rentabilidade", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Cliente, 50),
                new LayoutImportacaoItem(eTipoColunaImportacao.Estado, 2),
                new LayoutImportacaoItem(eTipoColunaImportacao.Cidade, 30),
                new LayoutImportacaoItem(eTipoColunaImportacao.CNPJ, 18),
                new LayoutImportacaoItem(eTipoColunaImportacao.Endereco, 150),
                new LayoutImportacaoItem(eTipoColunaImportacao.CEP, 9),
                new LayoutImportacaoItem(eTipoColunaImportacao.Telefone, 100),
                new LayoutImportacaoItem(eTipoColunaImportacao.Email, 100),
                new LayoutImportacaoItem(eTipoColunaImportacao.Produto, 50),
            };
        }

        /// <summary>
        /// Builds the broadest layout, with 52 items: every other builder here uses column types
        /// that appear in this list, apart from the single CNPJ column of GetLayoutPadrao.
        /// </summary>
        public static LayoutImportacao GetLayoutLegado()
        {
            // The items run in this order: grouping columns (Filial, Regiao, Gerente, Canal,
            // Segmento, Marca, Linha, Grupo, Subgrupo), then Produto, Cliente and Coringa, then
            // date parts, then measures (Valor, Rentabilidade, Quantidade, Quilos, Litros,
            // Metros), then contact data. Five numbered slots follow for each of four groups:
            // ItemPedidoValorExtra1 to 5 use 11 like the other measures, while PedidoCampoExtra,
            // ProdutoCampoExtra and ClienteCampoExtra 1 to 5 use 50. Their ColunaNome labels carry
            // the slot number, so in the plural "Valores adicionais 2" the number stays unchanged.
            return new LayoutImportacao
            {
                new LayoutImportacaoItem(eTipoColunaImportacao.NF, 6),
                new LayoutImportacaoItem(eTipoColunaImportacao.Filial, 20, new ColunaNome("Filial", "Filiais", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Estado, 2),
                new LayoutImportacaoItem(eTipoColunaImportacao.Cidade, 30),
                new LayoutImportacaoItem(eTipoColunaImportacao.Regiao, 50, new ColunaNome("Região", "Regiões", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Gerente, 20, new ColunaNome("Gerente", "Gerentes", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Representante, 30, new ColunaNome("Representante", "Representantes", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Canal, 20, new ColunaNome("Canal", "Canais", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Segmento, 20, new ColunaNome("Segmento", "Segmentos", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Marca, 20, new ColunaNome("Marca", "Marcas", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Linha, 20, new ColunaNome("Linha", "Linhas", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Grupo, 20, new ColunaNome("Grupo", "Grupos", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Subgrupo, 20, new ColunaNome("Subgrupo", "Subgrupos", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Produto, 50),
                new LayoutImportacaoItem(eTipoColunaImportacao.Cliente, 50),
                new LayoutImportacaoItem(eTipoColunaImportacao.Coringa, 20, new ColunaNome("Campo adicional", "Campos adicionais", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Dia, 2),
                new LayoutImportacaoItem(eTipoColunaImportacao.Mes, 2),
                new LayoutImportacaoItem(eTipoColunaImportacao.Ano, 4),
                new LayoutImportacaoItem(eTipoColunaImportacao.Valor, 11),
                new LayoutImportacaoItem(eTipoColunaImportacao.Rentabilidade, 11, new ColunaNome("Rentabilidade", "Rentabilidade", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Quantidade, 11, new ColunaNome("Quantidade", "Quantidade", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Quilos, 11, new ColunaNome("Quilo", "Quilos", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Litros, 11, new ColunaNome("Litro", "Litros", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Metros, 11, new ColunaNome("Metro", "Metros", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.CNPJParte1, 9),
                new LayoutImportacaoItem(eTipoColunaImportacao.CNPJParte2, 4),
                new LayoutImportacaoItem(eTipoColunaImportacao.Endereco, 150),
                new LayoutImportacaoItem(eTipoColunaImportacao.CEP, 9, new ColunaNome("CEP", "CEPs", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Telefone, 100, new ColunaNome("Telefone", "Telefones", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Email, 100, new ColunaNome("Email", "Emails", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Observacoes, 100, new ColunaNome("Observações", "Observações", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ItemPedidoValorExtra1, 11, new ColunaNome("Valor adicional 1", "Valores adicionais 1", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ItemPedidoValorExtra2, 11, new ColunaNome("Valor adicional 2", "Valores adicionais 2", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ItemPedidoValorExtra3, 11, new ColunaNome("Valor adicional 3", "Valores adicionais 3", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ItemPedidoValorExtra4, 11, new ColunaNome("Valor adicional 4", "Valores adicionais 4", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ItemPedidoValorExtra5, 11, new ColunaNome("Valor adicional 5", "Valores adicionais 5", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.PedidoCampoExtra1, 50, new ColunaNome("Campo adicional de venda 1", "Campos adicionais de vendas 1", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.PedidoCampoExtra2, 50, new ColunaNome("Campo adicional de venda 2", "Campos adicionais de vendas 2", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.PedidoCampoExtra3, 50, new ColunaNome("Campo adicional de venda 3", "Campos adicionais de vendas 3", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.PedidoCampoExtra4, 50, new ColunaNome("Campo adicional de venda 4", "Campos adicionais de vendas 4", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.PedidoCampoExtra5, 50, new ColunaNome("Campo adicional de venda 5", "Campos adicionais de vendas 5", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ProdutoCampoExtra1, 50, new ColunaNome("Campo adicional de produto 1", "Campos adicionais de produto 1", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ProdutoCampoExtra2, 50, new ColunaNome("Campo adicional de produto 2", "Campos adicionais de produto 2", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ProdutoCampoExtra3, 50, new ColunaNome("Campo adicional de produto 3", "Campos adicionais de produto 3", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ProdutoCampoExtra4, 50, new ColunaNome("Campo adicional de produto 4", "Campos adicionais de produto 4", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ProdutoCampoExtra5, 50, new ColunaNome("Campo adicional de produto 5", "Campos adicionais de produto 5", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ClienteCampoExtra1, 50, new ColunaNome("Campo adicional de cliente 1", "Campos adicionais de cliente 1", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ClienteCampoExtra2, 50, new ColunaNome("Campo adicional de cliente 2", "Campos adicionais de cliente 2", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ClienteCampoExtra3, 50, new ColunaNome("Campo adicional de cliente 3", "Campos adicionais de cliente 3", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ClienteCampoExtra4, 50, new ColunaNome("Campo adicional de cliente 4", "Campos adicionais de cliente 4", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ClienteCampoExtra5, 50, new ColunaNome("Campo adicional de cliente 5", "Campos adicionais de cliente 5", eGenero.Masculino)),
            };
        } 

        /// <summary>
        /// Builds a 32-item layout with no integer on any item: every entry uses a constructor
        /// taking only the column type, or the type and a ColunaNome.
        /// </summary>
        public static LayoutImportacao GetLayoutBling()
        {
            // Generic slots get specific meanings through their labels instead of new column
            // types. PedidoCampoExtra1 to 4 become Situação, Transportadora, Tipo de frete and
            // Pagamento; ItemPedidoValorExtra1 to 3 become Frete, Desconto and Comissão;
            // ClienteCampoExtra1 and ProdutoCampoExtra1 become Tipo de cliente and Código produto.
            // Metros is shown as Volume. The ColunaNome values are set through property
            // initializers rather than the three-argument constructor used elsewhere, so each
            // property is assigned by name. ItemPedidoValorExtra2 and 3 come last, after the
            // client and product slots, so the item order does not follow slot numbering. Mapping
            // code that looks items up by column type rather than by position is unaffected by
            // this.
            return new LayoutImportacao
            {
                new LayoutImportacaoItem(eTipoColunaImportacao.NF),
                new LayoutImportacaoItem(eTipoColunaImportacao.Filial),
                new LayoutImportacaoItem(eTipoColunaImportacao.Estado),
                new LayoutImportacaoItem(eTipoColunaImportacao.Cidade),
                new LayoutImportacaoItem(eTipoColunaImportacao.PedidoCampoExtra1, new ColunaNome { NomeSingular = "Situação", NomePlural = "Situações", Genero = eGenero.Feminino }),
                new LayoutImportacaoItem(eTipoColunaImportacao.Representante, new ColunaNome("Representante", "Representantes", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Marca, new ColunaNome("Marca", "Marcas", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Grupo, new ColunaNome("Grupo", "Grupos", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Produto),
                new LayoutImportacaoItem(eTipoColunaImportacao.Cliente),
                new LayoutImportacaoItem(eTipoColunaImportacao.Dia),
                new LayoutImportacaoItem(eTipoColunaImportacao.Mes),
                new LayoutImportacaoItem(eTipoColunaImportacao.Ano),
                new LayoutImportacaoItem(eTipoColunaImportacao.Valor),
                new LayoutImportacaoItem(eTipoColunaImportacao.Rentabilidade),
                new LayoutImportacaoItem(eTipoColunaImportacao.Quantidade),
                new LayoutImportacaoItem(eTipoColunaImportacao.Quilos),
                new LayoutImportacaoItem(eTipoColunaImportacao.Metros, new ColunaNome { NomeSingular = "Volume", NomePlural = "Volume", Genero = eGenero.Masculino }),
                new LayoutImportacaoItem(eTipoColunaImportacao.CNPJParte1),
                new LayoutImportacaoItem(eTipoColunaImportacao.CNPJParte2),
                new LayoutImportacaoItem(eTipoColunaImportacao.Endereco),
                new LayoutImportacaoItem(eTipoColunaImportacao.CEP),
                new LayoutImportacaoItem(eTipoColunaImportacao.Telefone),
                new LayoutImportacaoItem(eTipoColunaImportacao.Email),
                new LayoutImportacaoItem(eTipoColunaImportacao.ItemPedidoValorExtra1, new ColunaNome { NomeSingular = "Frete", NomePlural = "Frete", Genero = eGenero.Masculino }),
                new LayoutImportacaoItem(eTipoColunaImportacao.PedidoCampoExtra2, new ColunaNome { NomeSingular = "Transportadora", NomePlural = "Transportadores", Genero = eGenero.Feminino }),
                new LayoutImportacaoItem(eTipoColunaImportacao.PedidoCampoExtra3, new ColunaNome { NomeSingular = "Tipo de frete", NomePlural = "Tipos de frete", Genero = eGenero.Masculino }),
                new LayoutImportacaoItem(eTipoColunaImportacao.PedidoCampoExtra4, new ColunaNome { NomeSingular = "Pagamento", NomePlural = "Pagamentos", Genero = eGenero.Masculino }),
                new LayoutImportacaoItem(eTipoColunaImportacao.ClienteCampoExtra1, new ColunaNome { NomeSingular = "Tipo de cliente", NomePlural = "Tipos de cliente", Genero = eGenero.Masculino }),
                new LayoutImportacaoItem(eTipoColunaImportacao.ProdutoCampoExtra1, new ColunaNome { NomeSingular = "Código produto", NomePlural = "Códigos produtos", Genero = eGenero.Masculino }),
                new LayoutImportacaoItem(eTipoColunaImportacao.ItemPedidoValorExtra2,new ColunaNome { NomeSingular = "Desconto", NomePlural = "Desconto", Genero = eGenero.Masculino }),
                new LayoutImportacaoItem(eTipoColunaImportacao.ItemPedidoValorExtra3,new ColunaNome { NomeSingular = "Comissão", NomePlural = "Comissão", Genero = eGenero.Feminino })
            };
        }


        /// <summary>
        /// Builds a 30-item layout that reuses the integers of GetLayoutLegado for every column
        /// type the two share (for example 20 for Gerente, 150 for Endereco, 100 for Observacoes).
        /// Regiao, Coringa, Quilos, Litros, Metros and most extra slots are left out.
        /// </summary>
        public static LayoutImportacao GetLayoutOmie()
        {
            // Linha keeps its column type but is labelled Família, and two generic slots are
            // renamed: PedidoCampoExtra1 becomes Operação, placed between Cidade and Gerente, and
            // PedidoCampoExtra2 becomes Etapa, placed last after ProdutoCampoExtra1, which is
            // labelled Código Produto. Anything that reads these values by column type receives
            // Família data under Linha and Operação data under PedidoCampoExtra1.
            return new LayoutImportacao
            {
                new LayoutImportacaoItem(eTipoColunaImportacao.NF, 6),
                new LayoutImportacaoItem(eTipoColunaImportacao.Filial, 20, new ColunaNome("Filial", "Filiais", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Estado, 2),
                new LayoutImportacaoItem(eTipoColunaImportacao.Cidade, 30),
                new LayoutImportacaoItem(eTipoColunaImportacao.PedidoCampoExtra1, 50, new ColunaNome("Operação", "Operações", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Gerente, 20, new ColunaNome("Gerente", "Gerentes", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Representante, 30, new ColunaNome("Representante", "Representantes", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Canal, 20, new ColunaNome("Canal", "Canais", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Segmento, 20, new ColunaNome("Segmento", "Segmentos", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Marca, 20, new ColunaNome("Marca", "Marcas", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Linha, 20, new ColunaNome("Família", "Famílias", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Grupo, 20, new ColunaNome("Grupo", "Grupos", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Subgrupo, 20, new ColunaNome("Subgrupo", "Subgrupos", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Produto, 50),
                new LayoutImportacaoItem(eTipoColunaImportacao.Cliente, 50),
                new LayoutImportacaoItem(eTipoColunaImportacao.Dia, 2),
                new LayoutImportacaoItem(eTipoColunaImportacao.Mes, 2),
                new LayoutImportacaoItem(eTipoColunaImportacao.Ano, 4),
                new LayoutImportacaoItem(eTipoColunaImportacao.Valor, 11),
                new LayoutImportacaoItem(eTipoColunaImportacao.Rentabilidade, 11, new ColunaNome("Rentabilidade", "Rentabilidade", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Quantidade, 11, new ColunaNome("Quantidade", "Quantidade", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.CNPJParte1, 9),
                new LayoutImportacaoItem(eTipoColunaImportacao.CNPJParte2, 4),
                new LayoutImportacaoItem(eTipoColunaImportacao.Endereco, 150),
                new LayoutImportacaoItem(eTipoColunaImportacao.CEP, 9, new ColunaNome("CEP", "CEPs", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Telefone, 100, new ColunaNome("Telefone", "Telefones", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Email, 100, new ColunaNome("Email", "Emails", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.Observacoes, 100, new ColunaNome("Observações", "Observações", eGenero.Feminino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.ProdutoCampoExtra1, 50, new ColunaNome("Código Produto", "Códigos Produtos", eGenero.Masculino)),
                new LayoutImportacaoItem(eTipoColunaImportacao.PedidoCampoExtra2, 50, new ColunaNome("Etapa", "Etapas", eGenero.Feminino)),
            };
        }
    }
}

/*
 * Maps each eTipoColunaImportacao value to a newly created IColunaDestino implementation, so
 * callers can work with destination columns through the interface. GetColunaDestino is a plain
 * switch that builds one object per call. GetAll runs every enum value through that switch and
 * sorts the results by the key GetOrder gives for each column's TipoColuna. Because GetAll depends
 * on the switch, the enum and the switch must stay in step: any enum value without a case makes
 * both methods throw. Nothing is cached, so no state is shared between calls.
 */
using Cyreren.Integrador.Helpers.Extensions;
using Cyreren.Integrador.Model.ColunaDestino;
using System;
using System.Linq;

namespace Cyreren.Integrador.Services
{
    /// <summary>
    /// Static and stateless: it holds no fields, and every call constructs new column objects, so
    /// two calls never hand out the same instance.
    /// </summary>
    public static class ColunaDestinoFactory
    {
        /// <summary>
        /// Each call returns a new instance, even when the same tipoColunaDestino is passed twice.
        /// The grouping comments inside the switch (NF, cliente, produto) only arrange the cases
        /// for reading; the switch matches by value, so the order of the cases has no effect on the
        /// result.
        /// </summary>
        public static IColunaDestino GetColunaDestino(eTipoColunaImportacao tipoColunaDestino)
        {
            IColunaDestino coluna;

            // Every case assigns coluna and then breaks, and the default throws, so coluna is
            // always assigned when control reaches the return. A new case that left coluna
            // unassigned would not compile.
            switch (tipoColunaDestino)
            {
                //dados da NF
                case eTipoColunaImportacao.NF:
                    coluna = new ColunaNF();
                    break;
                case eTipoColunaImportacao.Dia:
                    coluna = new ColunaDia();
                    break;
                case eTipoColunaImportacao.Mes:
                    coluna = new ColunaMes();
                    break;
                case eTipoColunaImportacao.Ano:
                    coluna = new ColunaAno();
                    break;
                case eTipoColunaImportacao.Filial:
                    coluna = new ColunaFilial();
                    break;
                case eTipoColunaImportacao.Representante:
                    coluna = new ColunaRepresentante();
                    break;
                case eTipoColunaImportacao.Regiao:
                    coluna = new ColunaRegiao();
                    break;
                case eTipoColunaImportacao.Gerente:
                    coluna = new ColunaGerente();
                    break;
                case eTipoColunaImportacao.Canal:
                    coluna = new ColunaCanal();
                    break;
                case eTipoColunaImportacao.Segmento:
                    coluna = new ColunaSegmento();
                    break;
                case eTipoColunaImportacao.PedidoCampoExtra1:
                    coluna = new ColunaPedidoExtra1();
                    break;
                case eTipoColunaImportacao.PedidoCampoExtra2:
                    coluna = new ColunaPedidoExtra2();
                    break;
                case eTipoColunaImportacao.PedidoCampoExtra3:
                    coluna = new ColunaPedidoExtra3();
                    break;
                case eTipoColunaImportacao.PedidoCampoExtra4:
                    coluna = new ColunaPedidoExtra4();
                    break;
                case eTipoColunaImportacao.PedidoCampoExtra5:
                    coluna = new ColunaPedidoExtra5();
                    break;
                case eTipoColunaImportacao.Coringa:
                    coluna = new ColunaCoringa();
                    break;
                case eTipoColunaImportacao.Valor:
                    coluna = new ColunaValor();
                    break;
                case eTipoColunaImportacao.Quantidade:
                    coluna = new ColunaQuantidade();
                    break;
                case eTipoColunaImportacao.Rentabilidade:
                    coluna = new ColunaRentabilidade();
                    break;
                case eTipoColunaImportacao.Quilos:
                    coluna = new ColunaQuilos();
                    break;
                case eTipoColunaImportacao.Litros:
                    coluna = new ColunaLitros();
                    break;
                case eTipoColunaImportacao.Metros:
                    coluna = new ColunaMetros();
                    break;
                case eTipoColunaImportacao.ItemPedidoValorExtra1:
                    coluna = new ColunaItemPedidoValor1();
                    break;
                case eTipoColunaImportacao.ItemPedidoValorExtra2:
                    coluna = new ColunaItemPedidoValor2();
                    break;
                case eTipoColunaImportacao.ItemPedidoValorExtra3:
                    coluna = new ColunaItemPedidoValor3();
                    break;
                case eTipoColunaImportacao.ItemPedidoValorExtra4:
                    coluna = new ColunaItemPedidoValor4();
                    break;
                case eTipoColunaImportacao.ItemPedidoValorExtra5:
                    coluna = new ColunaItemPedidoValor5();
                    break;
                //dados do cliente
                case eTipoColunaImportacao.Cliente:
                    coluna = new ColunaCliente();
                    break;
                case eTipoColunaImportacao.Estado:
                    coluna = new ColunaEstado();
                    break;
                case eTipoColunaImportacao.Cidade:
                    coluna = new ColunaCidade();
                    break;
                case eTipoColunaImportacao.CNPJ:
                    coluna = new ColunaCNPJ();
                    break;
                case eTipoColunaImportacao.Endereco:
                    coluna = new ColunaEndereco();
                    break;
                case eTipoColunaImportacao.CEP:
                    coluna = new ColunaCEP();
                    break;
                case eTipoColunaImportacao.Telefone:
                    coluna = new ColunaTelefone();
                    break;
                case eTipoColunaImportacao.Email:
                    coluna = new ColunaEmail();
                    break;
                case eTipoColunaImportacao.Observacoes:
                    coluna = new ColunaObservacoes();
                    break;
                case eTipoColunaImportacao.ClienteCampoExtra1:
                    coluna = new ColunaClienteExtra1();
                    break;
                case eTipoColunaImportacao.ClienteCampoExtra2:
                    coluna = new ColunaClienteExtra2();
                    break;
                case eTipoColunaImportacao.ClienteCampoExtra3:
                    coluna = new ColunaClienteExtra3();
                    break;
                case eTipoColunaImportacao.ClienteCampoExtra4:
                    coluna = new ColunaClienteExtra4();
                    break;
                case eTipoColunaImportacao.ClienteCampoExtra5:
                    coluna = new ColunaClienteExtra5();
                    break;
                //dados do produto
                case eTipoColunaImportacao.Produto:
                    coluna = new ColunaProduto();
                    break;
                case eTipoColunaImportacao.Marca:
                    coluna = new ColunaMarca();
                    break;
                case eTipoColunaImportacao.Linha:
                    coluna = new ColunaLinha();
                    break;
                case eTipoColunaImportacao.Grupo:
                    coluna = new ColunaGrupo();
                    break;
                case eTipoColunaImportacao.Subgrupo:
                    coluna = new ColunaSubgrupo();
                    break;
                case eTipoColunaImportacao.ProdutoCampoExtra1:
                    coluna = new ColunaProdutoExtra1();
                    break;
                case eTipoColunaImportacao.ProdutoCampoExtra2:
                    coluna = new ColunaProdutoExtra2();
                    break;
                case eTipoColunaImportacao.ProdutoCampoExtra3:
                    coluna = new ColunaProdutoExtra3();
                    break;
                case eTipoColunaImportacao.ProdutoCampoExtra4:
                    coluna = new ColunaProdutoExtra4();
                    break;
                case eTipoColunaImportacao.ProdutoCampoExtra5:
                    coluna = new ColunaProdutoExtra5();
                    break;
                //CNPJParte1
                case eTipoColunaImportacao.CNPJParte1:
                    coluna = new ColunaCNPJParte1();
                    break;
                //CNPJParte2
                case eTipoColunaImportacao.CNPJParte2:
                    coluna = new ColunaCNPJParte2();
                    break;
                // Reached for any value not listed above, including an integer cast to the enum
                // that matches no member. A new enum member needs a case here, or both this method
                // and GetAll will throw NotImplementedException.
                default:
                    throw new NotImplementedException("Coluna de destino não encontrada");
            }

            return coluna;
        }

        /// <summary>
        /// Returns a deferred LINQ query, so no column is created until the result is enumerated.
        /// Each enumeration builds a fresh set of column objects and sorts them again. Because it
        /// calls GetColunaDestino for every member, a single unmapped member makes the whole
        /// enumeration throw.
        /// </summary>
        public static IOrderedEnumerable<IColunaDestino> GetAll()
        {
            // Enum.GetValues lists members in ascending order of their underlying values, and
            // OrderBy is a stable sort, so columns whose GetOrder keys tie keep that enum order.
            // For example, if two columns share the same key, the one whose enum member has the
            // smaller numeric value comes first.
            return Enum.GetValues(typeof(eTipoColunaImportacao))
                .Cast<eTipoColunaImportacao>()
                .Select(tipo => GetColunaDestino(tipo))
                .OrderBy(tipo => tipo.TipoColuna.GetOrder());
        }
    }
}

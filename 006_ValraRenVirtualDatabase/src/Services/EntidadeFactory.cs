/*
 * Maps each eTipo value to the Entidade subclass that represents it, and to the three collections
 * a Database keeps for that kind of entity. GetNovaInstanciaDeEntidade creates a fresh object,
 * either from a generic type or from an enum value. GetTabelas creates no entities; it only
 * gathers existing collections from the Database it is given. Both enum-based methods throw a
 * plain Exception for any tipo they do not list, and their lists differ: ClienteFilial can be
 * instantiated but has no arm in GetTabelas. Supporting a new eTipo in both methods takes a case
 * in each switch.
 */
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
namespace ValraRen.VirtualDatabase.Services
{
    /// <summary>
    /// Stateless; every method works only on its arguments, so the methods can be called in any
    /// order.
    /// </summary>
    public static class EntidadeFactory
    {
        /// <summary>
        /// Creates T through reflection rather than new(), since T carries no new() constraint. A T
        /// without a public parameterless constructor, or an abstract T, therefore fails at runtime
        /// instead of at compile time. The result is typed as Entidade, so callers that need T must
        /// cast it.
        /// </summary>
        public static Entidade GetNovaInstanciaDeEntidade<T>() where T : Entidade
        {
            // An exception thrown by T's constructor reaches the caller wrapped in a
            // TargetInvocationException.
            return Activator.CreateInstance<T>();
        }

        /// <summary>
        /// Chooses the concrete class with a switch on tipo, each case calling that class's
        /// parameterless constructor directly. The object is new on every call and is not placed in
        /// any Database. Example: eTipo.Marca returns a new Marca, typed as Entidade.
        /// </summary>
        public static Entidade GetNovaInstanciaDeEntidade(eTipo tipo)
        {
            // Assigned in every case that breaks, so the compiler accepts the return below; the
            // default case throws instead of assigning.
            Entidade entidade;
            // The cases cover the core types first, then the five numbered Campo types for each of
            // Cliente, Produto and Venda, then TipoOperacao.
            switch (tipo)
            {
                case eTipo.Canal:
                    entidade = new Canal();
                    break;
                case eTipo.Cidade:
                    entidade = new Cidade();
                    break;
                case eTipo.Cliente:
                    entidade = new Cliente();
                    break;
                // ClienteFilial is handled here but not in GetTabelas, so an entity of this tipo
                // can be built, yet looking up its tables throws.
                case eTipo.ClienteFilial:
                    entidade = new ClienteFilial();
                    break;
                case eTipo.Coringa:
                    entidade = new Coringa();
                    break;
                case eTipo.Estado:
                    entidade = new Estado();
                    break;
                case eTipo.Filial:
                    entidade = new Filial();
                    break;
                case eTipo.Gerente:
                    entidade = new Gerente();
                    break;
                case eTipo.Grupo:
                    entidade = new Grupo();
                    break;
                case eTipo.Linha:
                    entidade = new Linha();
                    break;
                case eTipo.Marca:
                    entidade = new Marca();
                    break;
                case eTipo.Venda:
                    entidade = new Venda();
                    break;
                case eTipo.Produto:
                    entidade = new Produto();
                    break;
                case eTipo.Regiao:
                    entidade = new Regiao();
                    break;
                case eTipo.Representante:
                    entidade = new Representante();
                    break;
                case eTipo.Segmento:
                    entidade = new Segmento();
                    break;
                case eTipo.Subgrupo:
                    entidade = new Subgrupo();
                    break;
                // VendaProduto is its own tipo with its own class, distinct from Venda.
                case eTipo.VendaProduto:
                    entidade = new VendaProduto();
                    break;
                // ClienteCampo1 to ClienteCampo5 each map to their own class, with the digit in
                // the enum name matching the digit in the class name; the same holds for the
                // Produto and Venda groups below.
                case eTipo.ClienteCampo1:
                    entidade = new ClienteCampo1();
                    break;
                case eTipo.ClienteCampo2:
                    entidade = new ClienteCampo2();
                    break;
                case eTipo.ClienteCampo3:
                    entidade = new ClienteCampo3();
                    break;
                case eTipo.ClienteCampo4:
                    entidade = new ClienteCampo4();
                    break;
                case eTipo.ClienteCampo5:
                    entidade = new ClienteCampo5();
                    break;
                // Produto numbered fields, following the same pattern as the Cliente group.
                case eTipo.ProdutoCampo1:
                    entidade = new ProdutoCampo1();
                    break;
                case eTipo.ProdutoCampo2:
                    entidade = new ProdutoCampo2();
                    break;
                case eTipo.ProdutoCampo3:
                    entidade = new ProdutoCampo3();
                    break;
                case eTipo.ProdutoCampo4:
                    entidade = new ProdutoCampo4();
                    break;
                case eTipo.ProdutoCampo5:
                    entidade = new ProdutoCampo5();
                    break;
                case eTipo.VendaCampo1:
                    entidade = new VendaCampo1();
                    break;
                case eTipo.VendaCampo2:
                    entidade = new VendaCampo2();
                    break;
                case eTipo.VendaCampo3:
                    entidade = new VendaCampo3();
                    break;
                case eTipo.VendaCampo4:
                    entidade = new VendaCampo4();
                    break;
                case eTipo.VendaCampo5:
                    entidade = new VendaCampo5();
                    break;
                // TipoOperacao is the last listed tipo and is handled by both methods.
                case eTipo.TipoOperacao:
                    entidade = new TipoOperacao();
                    break;
                // Reached by any eTipo not listed above, including an integer cast to eTipo that
                // names no member. The caller gets a plain Exception whose message is the only
                // clue, not a specific exception type.
                default:
                    throw new Exception("Entidade sem objeto");
            }
            return entidade;
        }

        public static Tabelas GetTabelas(eTipo tipo, Database database)
        {
            return tipo switch
            {
                eTipo.Canal => new Tabelas
                {
                    Tabela = database.Canais,
                    TabelaTodosElementos = database.TodosCanais,
                    TabelaForaDePeriodo = database.CanaisForaPeriodo,
                },
                eTipo.Cidade => new Tabelas
                {
                    Tabela = database.Cidades,
                    TabelaTodosElementos = database.TodasCidades,
                    TabelaForaDePeriodo = database.CidadesForaPeriodo,
                },
                eTipo.Cliente => new Tabelas
                {
                    Tabela = database.Clientes,
                    TabelaTodosElementos = database.TodosClientes,
                    TabelaForaDePeriodo = database.ClientesForaPeriodo,
                },
                eTipo.Coringa => new Tabelas
                {
                    Tabela = database.Coringas,
                    TabelaTodosElementos = database.TodosCoringas,
                    TabelaForaDePeriodo = database.CoringasForaPeriodo,
                },
                eTipo.Estado => new Tabelas
                {
                    Tabela = database.Estados,
                    TabelaTodosElementos = database.TodosEstados,
                    TabelaForaDePeriodo = database.EstadosForaPeriodo,
                },
                eTipo.Filial => new Tabelas
                {
                    Tabela = database.Filiais,
                    TabelaTodosElementos = database.TodasFiliais,
                    TabelaForaDePeriodo = database.FiliaisForaPeriodo,
                },
                eTipo.Gerente => new Tabelas
                {
                    Tabela = database.Gerentes,
                    TabelaTodosElementos = database.TodosGerentes,
                    TabelaForaDePeriodo = database.GerentesForaPeriodo,
                },
                eTipo.Grupo => new Tabelas
                {
                    Tabela = database.Grupos,
                    TabelaTodosElementos = database.TodosGrupos,
                    TabelaForaDePeriodo = database.GruposForaPeriodo,
                },
                eTipo.Linha => new Tabelas
                {
                    Tabela = database.Linhas,
                    TabelaTodosElementos = database.TodasLinhas,
                    TabelaForaDePeriodo = database.LinhasForaPeriodo,
                },
                eTipo.Marca => new Tabelas
                {
                    Tabela = database.Marcas,
                    TabelaTodosElementos = database.TodasMarcas,
                    TabelaForaDePeriodo = database.MarcasForaPeriodo,
                },
                eTipo.Venda => new Tabelas
                {
                    Tabela = database.Vendas,
                    TabelaTodosElementos = database.TodasVendas,
                    TabelaForaDePeriodo = database.VendasForaPeriodo,
                },
                eTipo.Produto => new Tabelas
                {
                    Tabela = database.Produtos,
                    TabelaTodosElementos = database.TodosProdutos,
                    TabelaForaDePeriodo = database.ProdutosForaPeriodo,
                },
                eTipo.Regiao => new Tabelas
                {
                    Tabela = database.Regioes,
                    TabelaTodosElementos = database.TodasRegioes,
                    TabelaForaDePeriodo = database.RegioesForaPeriodo,
                },
                eTipo.Representante => new Tabelas
                {
                    Tabela = database.Representantes,
                    TabelaTodosElementos = database.TodosRepresentantes,
                    TabelaForaDePeriodo = database.RepresentantesForaPeriodo,
                },
                eTipo.Segmento => new Tabelas
                {
                    Tabela = database.Segmentos,
                    TabelaTodosElementos = database.TodosSegmentos,
                    TabelaForaDePeriodo = database.SegmentosForaPeriodo,
                },
                eTipo.Subgrupo => new Tabelas
                {
                    Tabela = database.Subgrupos,
                    TabelaTodosElementos = database.TodosSubgrupos,
                    TabelaForaDePeriodo = database.SubgruposForaPeriodo,
                },
                eTipo.VendaProduto => new Tabelas
                {
                    Tabela = database.VendasProduto,
                    TabelaTodosElementos = database.TodasVendasProduto,
                    TabelaForaDePeriodo = database.VendasProdutoForaPeriodo,
                },
                eTipo.ClienteCampo1 => new Tabelas
                {
                    Tabela = database.ClientesCampos1,
                    TabelaTodosElementos = database.TodosClientesCampos1,
                    TabelaForaDePeriodo = database.ClientesCampos1ForaPeriodo,
                },
                eTipo.ClienteCampo2 => new Tabelas
                {
                    Tabela = database.ClientesCampos2,
                    TabelaTodosElementos = database.TodosClientesCampos2,
                    TabelaForaDePeriodo = database.ClientesCampos2ForaPeriodo,
                },
                eTipo.ClienteCampo3 => new Tabelas
                {
                    Tabela = database.ClientesCampos3,
                    TabelaTodosElementos = database.TodosClientesCampos3,
                    TabelaForaDePeriodo = database.ClientesCampos3ForaPeriodo,
                },
                eTipo.ClienteCampo4 => new Tabelas
                {
                    Tabela = database.ClientesCampos4,
                    TabelaTodosElementos = database.TodosClientesCampos4,
                    TabelaForaDePeriodo = database.ClientesCampos4ForaPeriodo,
                },
                eTipo.ClienteCampo5 => new Tabelas
                {
                    Tabela = database.ClientesCampos5,
                    TabelaTodosElementos = database.TodosClientesCampos5,
                    TabelaForaDePeriodo = database.ClientesCampos5ForaPeriodo,
                },
                eTipo.ProdutoCampo1 => new Tabelas
                {
                    Tabela = database.ProdutosCampos1,
                    TabelaTodosElementos = database.TodosProdutosCampos1,
                    TabelaForaDePeriodo = database.ProdutosCampos1ForaPeriodo,
                },
                eTipo.ProdutoCampo2 => new Tabelas
                {
                    Tabela = database.ProdutosCampos2,
                    TabelaTodosElementos = database.TodosProdutosCampos2,
                    TabelaForaDePeriodo = database.ProdutosCampos2ForaPeriodo,
                },
                eTipo.ProdutoCampo3 => new Tabelas
                {
                    Tabela = database.ProdutosCampos3,
                    TabelaTodosElementos = database.TodosProdutosCampos3,
                    TabelaForaDePeriodo = database.ProdutosCampos3ForaPeriodo,
                },
                eTipo.ProdutoCampo4 => new Tabelas
                {
                    Tabela = database.ProdutosCampos4,
                    TabelaTodosElementos = database.TodosProdutosCampos4,
                    TabelaForaDePeriodo = database.ProdutosCampos4ForaPeriodo,
                },
                eTipo.ProdutoCampo5 => new Tabelas
                {
                    Tabela = database.ProdutosCampos5,
                    TabelaTodosElementos = database.TodosProdutosCampos5,
                    TabelaForaDePeriodo = database.ProdutosCampos5ForaPeriodo,
                },
                eTipo.VendaCampo1 => new Tabelas
                {
                    Tabela = database.VendasCampos1,
                    TabelaTodosElementos = database.TodasVendasCampos1,
                    TabelaForaDePeriodo = database.VendasCampos1ForaPeriodo,
                },
                eTipo.VendaCampo2 => new Tabelas
                {
                    Tabela = database.VendasCampos2,
                    TabelaTodosElementos = database.TodasVendasCampos2,
                    TabelaForaDePeriodo = database.VendasCampos2ForaPeriodo,
                },
                eTipo.VendaCampo3 => new Tabelas
                {
                    Tabela = database.VendasCampos3,
                    TabelaTodosElementos = database.TodasVendasCampos3,
                    TabelaForaDePeriodo = database.VendasCampos3ForaPeriodo,
                },
                eTipo.VendaCampo4 => new Tabelas
                {
                    Tabela = database.VendasCampos4,
                    TabelaTodosElementos = database.TodasVendasCampos4,
                    TabelaForaDePeriodo = database.VendasCampos4ForaPeriodo,
                },
                eTipo.VendaCampo5 => new Tabelas
                {
                    Tabela = database.VendasCampos5,
                    TabelaTodosElementos = database.TodasVendasCampos5,
                    TabelaForaDePeriodo = database.VendasCampos5ForaPeriodo,
                },
                eTipo.TipoOperacao => new Tabelas
                {
                    Tabela = database.TiposOperacoes,
                    TabelaTodosElementos = database.TodosTiposOperacoes,
                    TabelaForaDePeriodo = database.TiposOperacoesForaPeriodo,
                },
                _ => throw new Exception("Entidade sem objeto"),
            };
        }

        /// <summary>
        /// Holds the three sequences of one tipo and has no behavior of its own. Instances come
        /// from GetTabelas, and any of the sequences can be passed to AtivaTodas to set the
        /// visibility flags across that set.
        /// </summary>
        public class Tabelas
        {
            /// <summary>
            /// With required and init together, the compiler rejects an initializer that omits any
            /// of the three properties, and none can be reassigned afterwards.
            /// </summary>
            public required IEnumerable<Entidade> Tabela { get; init; }
            public required IEnumerable<Entidade> TabelaTodosElementos { get; init; }
            /// <summary>
            /// Filled from the Database member whose name ends in ForaPeriodo.
            /// </summary>
            public required IEnumerable<Entidade> TabelaForaDePeriodo { get; init; }
        }
    }
}

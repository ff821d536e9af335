using ValraRen.VirtualDatabase.Model;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel
{
    public partial class Database : IDisposable
    {
        //Variáveis
        private double _progressoProcessamento;
        /// <summary>
        /// Starts false, so a newly built instance counts as not yet disposed.
        /// </summary>
        private bool _disposed = false;

        //Getters e Setters
        public IEnumerable<Filtro> Filtros => _filtros;
        /// <summary>
        /// Both date setters are private, so only code inside this class can change the selected
        /// start and end dates; callers can only read them.
        /// </summary>
        public DateOnly DataInicialSelecionada { get; private set; }
        public DateOnly DataFinalSelecionada { get; private set; }
        /// <summary>
        /// Nothing is stored here: every read calls GetPeriodoSelecionado again, so the result
        /// follows whatever state that method reads at that moment, and reading it repeatedly in a
        /// loop repeats the work.
        /// </summary>
        public Periodo PeriodoSelecionado => GetPeriodoSelecionado();
        /// <summary>
        /// Starts as an empty list, so readers never see null before anything is loaded. The setter
        /// is private, but the list itself is returned by reference, so callers can still add or
        /// remove items.
        /// </summary>
        public List<Tipo> Tipos { get; private set; } = [];
        /// <summary>
        /// These flags default to false and can be set only from code in the same assembly; each
        /// one stays false until such code sets it.
        /// </summary>
        public bool PossuiLitros { get; internal set; } = false;
        public bool PossuiQuilos { get; internal set; } = false;
        public bool PossuiMetros { get; internal set; } = false;
        public bool PossuiValor { get; internal set; } = false;
        public bool PossuiRentabilidade { get; internal set; } = false;
        /// <summary>
        /// The five numbered value flags follow the same rule as the named flags above: false until
        /// set from inside the assembly.
        /// </summary>
        public bool PossuiValor1 { get; internal set; } = false;
        public bool PossuiValor2 { get; internal set; } = false;
        public bool PossuiValor3 { get; internal set; } = false;
        public bool PossuiValor4 { get; internal set; } = false;
        public bool PossuiValor5 { get; internal set; } = false;
        public bool PossuiRedesDeClientes { get; internal set; } = false;
        public bool PossuiDevolucoes { get; internal set; } = false;
        /// <summary>
        /// Each read builds a new deferred query over the backing HashSet, and nothing is copied.
        /// The Visivel filter runs again on every enumeration, Count() scans the whole set, and
        /// changing the set while a caller is still enumerating makes HashSet throw
        /// InvalidOperationException. A caller who needs a stable snapshot has to materialise it,
        /// for example with ToList().
        /// </summary>
        public IEnumerable<Canal> Canais => _canais.Where(c => c.Visivel);
        public IEnumerable<Cidade> Cidades => _cidades.Where(c => c.Visivel);
        public IEnumerable<Cliente> Clientes => _clientes.Where(c => c.Visivel);
        public IEnumerable<Coringa> Coringas => _coringas.Where(c => c.Visivel);
        public IEnumerable<Estado> Estados => _estados.Where(c => c.Visivel);
        public IEnumerable<Filial> Filiais => _filiais.Where(c => c.Visivel);
        public IEnumerable<Gerente> Gerentes => _gerentes.Where(c => c.Visivel);
        public IEnumerable<Grupo> Grupos => _grupos.Where(c => c.Visivel);
        public IEnumerable<Subgrupo> Subgrupos => _subgrupos.Where(c => c.Visivel);
        public IEnumerable<Linha> Linhas => _linhas.Where(c => c.Visivel);
        public IEnumerable<Marca> Marcas => _marcas.Where(c => c.Visivel);
        public IEnumerable<Produto> Produtos => _produtos.Where(c => c.Visivel);
        public IEnumerable<Regiao> Regioes => _regioes.Where(c => c.Visivel);
        public IEnumerable<Representante> Representantes => _representantes.Where(c => c.Visivel);
        public IEnumerable<Segmento> Segmentos => _segmentos.Where(c => c.Visivel);
        /// <summary>
        /// Vendas and VendasProduto use the same visible-only filter as the other collections. A
        /// record whose Visivel flag is false is left out here but is still held in TodasVendas or
        /// TodasVendasProduto.
        /// </summary>
        public IEnumerable<Venda> Vendas => _vendas.Where(c => c.Visivel);
        public IEnumerable<VendaProduto> VendasProduto => _vendasProduto.Where(c => c.Visivel);
        public IEnumerable<ClienteCampo1> ClientesCampos1 => _clientesCampos1.Where(c => c.Visivel);
        public IEnumerable<ClienteCampo2> ClientesCampos2 => _clientesCampos2.Where(c => c.Visivel);
        public IEnumerable<ClienteCampo3> ClientesCampos3 => _clientesCampos3.Where(c => c.Visivel);
        public IEnumerable<ClienteCampo4> ClientesCampos4 => _clientesCampos4.Where(c => c.Visivel);
        public IEnumerable<ClienteCampo5> ClientesCampos5 => _clientesCampos5.Where(c => c.Visivel);
        public IEnumerable<ProdutoCampo1> ProdutosCampos1 => _produtosCampos1.Where(c => c.Visivel);
        public IEnumerable<ProdutoCampo2> ProdutosCampos2 => _produtosCampos2.Where(c => c.Visivel);
        public IEnumerable<ProdutoCampo3> ProdutosCampos3 => _produtosCampos3.Where(c => c.Visivel);
        public IEnumerable<ProdutoCampo4> ProdutosCampos4 => _produtosCampos4.Where(c => c.Visivel);
        public IEnumerable<ProdutoCampo5> ProdutosCampos5 => _produtosCampos5.Where(c => c.Visivel);
        public IEnumerable<VendaCampo1> VendasCampos1 => _vendasCampos1.Where(c => c.Visivel);
        public IEnumerable<VendaCampo2> VendasCampos2 => _vendasCampos2.Where(c => c.Visivel);
        public IEnumerable<VendaCampo3> VendasCampos3 => _vendasCampos3.Where(c => c.Visivel);
        public IEnumerable<VendaCampo4> VendasCampos4 => _vendasCampos4.Where(c => c.Visivel);
        public IEnumerable<VendaCampo5> VendasCampos5 => _vendasCampos5.Where(c => c.Visivel);
        public IEnumerable<TipoOperacao> TiposOperacoes => _tiposOperacoes.Where(c => c.Visivel);

        public IEnumerable<Canal> CanaisForaPeriodo => _canais.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Cidade> CidadesForaPeriodo => _cidades.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Cliente> ClientesForaPeriodo => _clientes.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Coringa> CoringasForaPeriodo => _coringas.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Estado> EstadosForaPeriodo => _estados.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Filial> FiliaisForaPeriodo => _filiais.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Gerente> GerentesForaPeriodo => _gerentes.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Grupo> GruposForaPeriodo => _grupos.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Subgrupo> SubgruposForaPeriodo => _subgrupos.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Linha> LinhasForaPeriodo => _linhas.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Marca> MarcasForaPeriodo => _marcas.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Produto> ProdutosForaPeriodo => _produtos.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Regiao> RegioesForaPeriodo => _regioes.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Representante> RepresentantesForaPeriodo => _representantes.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<Segmento> SegmentosForaPeriodo => _segmentos.Where(c => c.VisivelForaDoPeriodo);
        /// <summary>
        /// Sales are split the same way: a Venda whose VisivelForaDoPeriodo is true is listed here
        /// whatever its Visivel flag says.
        /// </summary>
        public IEnumerable<Venda> VendasForaPeriodo => _vendas.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<VendaProduto> VendasProdutoForaPeriodo => _vendasProduto.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<ClienteCampo1> ClientesCampos1ForaPeriodo => _clientesCampos1.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<ClienteCampo2> ClientesCampos2ForaPeriodo => _clientesCampos2.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<ClienteCampo3> ClientesCampos3ForaPeriodo => _clientesCampos3.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<ClienteCampo4> ClientesCampos4ForaPeriodo => _clientesCampos4.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<ClienteCampo5> ClientesCampos5ForaPeriodo => _clientesCampos5.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<ProdutoCampo1> ProdutosCampos1ForaPeriodo => _produtosCampos1.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<ProdutoCampo2> ProdutosCampos2ForaPeriodo => _produtosCampos2.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<ProdutoCampo3> ProdutosCampos3ForaPeriodo => _produtosCampos3.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<ProdutoCampo4> ProdutosCampos4ForaPeriodo => _produtosCampos4.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<ProdutoCampo5> ProdutosCampos5ForaPeriodo => _produtosCampos5.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<VendaCampo1> VendasCampos1ForaPeriodo => _vendasCampos1.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<VendaCampo2> VendasCampos2ForaPeriodo => _vendasCampos2.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<VendaCampo3> VendasCampos3ForaPeriodo => _vendasCampos3.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<VendaCampo4> VendasCampos4ForaPeriodo => _vendasCampos4.Where(c => c.VisivelForaDoPeriodo);
        public IEnumerable<VendaCampo5> VendasCampos5ForaPeriodo => _vendasCampos5.Where(c => c.VisivelForaDoPeriodo);
        /// <summary>
        /// Like the other ForaPeriodo views, this query is rebuilt on each property read,
        /// re-evaluated on each enumeration and never cached.
        /// </summary>
        public IEnumerable<TipoOperacao> TiposOperacoesForaPeriodo => _tiposOperacoes.Where(c => c.VisivelForaDoPeriodo);

        /// <summary>
        /// Unlike the filtered views, these return the backing HashSet itself with no filter, so
        /// items hidden by either flag are included. Adding or removing through these properties
        /// changes the database's own contents, and every filtered view sees the change on its next
        /// enumeration.
        /// </summary>
        public HashSet<Canal> TodosCanais => _canais;
        public HashSet<Cidade> TodasCidades => _cidades;
        public HashSet<Cliente> TodosClientes => _clientes;
        public HashSet<Coringa> TodosCoringas => _coringas;
        public HashSet<Estado> TodosEstados => _estados;
        public HashSet<Filial> TodasFiliais => _filiais;
        public HashSet<Gerente> TodosGerentes => _gerentes;
        public HashSet<Grupo> TodosGrupos => _grupos;
        public HashSet<Subgrupo> TodosSubgrupos => _subgrupos;
        public HashSet<Linha> TodasLinhas => _linhas;
        public HashSet<Marca> TodasMarcas => _marcas;
        public HashSet<Produto> TodosProdutos => _produtos;
        public HashSet<Regiao> TodasRegioes => _regioes;
        public HashSet<Representante> TodosRepresentantes => _representantes;
        public HashSet<Segmento> TodosSegmentos => _segmentos;
        /// <summary>
        /// TodasVendas holds every sale regardless of either flag. For example, with 10 sales of
        /// which 3 have Visivel false, TodasVendas.Count is 10 and Vendas.Count() is 7.
        /// </summary>
        public HashSet<Venda> TodasVendas => _vendas;
        public HashSet<VendaProduto> TodasVendasProduto => _vendasProduto;
        public HashSet<ClienteCampo1> TodosClientesCampos1 => _clientesCampos1;
        public HashSet<ClienteCampo2> TodosClientesCampos2 => _clientesCampos2;
        public HashSet<ClienteCampo3> TodosClientesCampos3 => _clientesCampos3;
        public HashSet<ClienteCampo4> TodosClientesCampos4 => _clientesCampos4;
        public HashSet<ClienteCampo5> TodosClientesCampos5 => _clientesCampos5;
        public HashSet<ProdutoCampo1> TodosProdutosCampos1 => _produtosCampos1;
        public HashSet<ProdutoCampo2> TodosProdutosCampos2 => _produtosCampos2;
        public HashSet<ProdutoCampo3> TodosProdutosCampos3 => _produtosCampos3;
        public HashSet<ProdutoCampo4> TodosProdutosCampos4 => _produtosCampos4;
        public HashSet<ProdutoCampo5> TodosProdutosCampos5 => _produtosCampos5;
        public HashSet<VendaCampo1> TodasVendasCampos1 => _vendasCampos1;
        public HashSet<VendaCampo2> TodasVendasCampos2 => _vendasCampos2;
        public HashSet<VendaCampo3> TodasVendasCampos3 => _vendasCampos3;
        public HashSet<VendaCampo4> TodasVendasCampos4 => _vendasCampos4;
        public HashSet<VendaCampo5> TodasVendasCampos5 => _vendasCampos5;
        /// <summary>
        /// Each read returns whatever set the field holds at that moment, not a copy. A caller that
        /// keeps the reference therefore sees later additions and removals made through it or
        /// through the field.
        /// </summary>
        public HashSet<TipoOperacao> TodosTiposOperacoes => _tiposOperacoes;

        /// <summary>
        /// Ocorre quando o banco sofre alguma atualização
        /// </summary>
        public event EventHandler ComecouAtualizacaoBanco;

        /// <summary>
        /// Ocorre quando o banco terminou de ser atualizado
        /// </summary>
        public event EventHandler BancoAtualizado;
    }
}

/*
 * Builds an in-memory copy of a sales database and keeps visibility flags on its entities in step
 * with a list of filters. GetVirtualDatabase is the only way to get an instance: it builds the
 * connection string, loads the entities through CarregaEntidadesDoBanco, rejects a database
 * without sales, and derives the allowed period and the Possui flags from the loaded rows. Every
 * filter change that asks for a refresh goes through AplicaFiltrosAsync. It raises a start event,
 * turns all entities on when nothing is filtered, or otherwise clears them and runs two concurrent
 * passes, one for the selected period (Visivel) and one for the whole allowed period
 * (VisivelForaDoPeriodo), then raises a finished event. Optional entity kinds are processed only
 * when their Tipo, read once in the constructor, is active.
 */
using Dapper;
using Cyreren.Services.Model;
using ValraRen.VirtualDatabase.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using Cyreren.Helpers.Datas;
using Cyreren.Services;
using ValraRen.VirtualDatabase.Helpers;

namespace ValraRen.VirtualDatabase.DataModel
{
    public partial class Database : IDisposable
    {
        /// <summary>
        /// Connection string built from the database path and licence key; fixed once the
        /// constructor has run.
        /// </summary>
        private readonly string _stringConexao = string.Empty;
        /// <summary>
        /// Database path after corrigeCaminhoDeRede has adjusted a leading double backslash.
        /// </summary>
        private string _caminhoBancoFisico = string.Empty;
        private readonly string _chaveLicenca = string.Empty;
        /// <summary>
        /// Starts true so a freshly loaded database reports results before any filter is applied;
        /// AplicaFiltrosAsync recomputes it after every refresh.
        /// </summary>
        public bool PossuiResultadosFiltrados { get; private set; } = true;
        /// <summary>
        /// Current filter list; the Adiciona and Remove methods change it, and only
        /// AplicaFiltrosAsync turns it into entity visibility.
        /// </summary>
        private ListFiltros _filtros = new ListFiltros();
        /// <summary>
        /// Placeholder until GetVirtualDatabase replaces it with the span from the earliest to the
        /// latest sale emission date; the out-of-period pass uses it as its range.
        /// </summary>
        public Periodo PeriodoPermitido { get; private set; } = new Periodo();

        /// <summary>
        /// One set per entity kind. In this file, _vendas is joined against the active sale lines,
        /// _vendasProduto and _clientes are scanned for the Possui flags, and _vendas is also
        /// checked for returns.
        /// </summary>
        private HashSet<Canal> _canais = new HashSet<Canal>();
        private HashSet<Cidade> _cidades = new HashSet<Cidade>();
        private HashSet<Cliente> _clientes = new HashSet<Cliente>();
        private HashSet<Coringa> _coringas = new HashSet<Coringa>();
        private HashSet<Estado> _estados = new HashSet<Estado>();
        private HashSet<Filial> _filiais = new HashSet<Filial>();
        private HashSet<Gerente> _gerentes = new HashSet<Gerente>();
        private HashSet<Grupo> _grupos = new HashSet<Grupo>();
        private HashSet<Subgrupo> _subgrupos = new HashSet<Subgrupo>();
        private HashSet<Linha> _linhas = new HashSet<Linha>();
        private HashSet<Marca> _marcas = new HashSet<Marca>();
        private HashSet<Produto> _produtos = new HashSet<Produto>();
        private HashSet<Regiao> _regioes = new HashSet<Regiao>();
        private HashSet<Representante> _representantes = new HashSet<Representante>();
        private HashSet<Segmento> _segmentos = new HashSet<Segmento>();
        private HashSet<Venda> _vendas = new HashSet<Venda>();
        private HashSet<VendaProduto> _vendasProduto = new HashSet<VendaProduto>();
        private HashSet<ClienteCampo1> _clientesCampos1 = new HashSet<ClienteCampo1>();
        private HashSet<ClienteCampo2> _clientesCampos2 = new HashSet<ClienteCampo2>();
        private HashSet<ClienteCampo3> _clientesCampos3 = new HashSet<ClienteCampo3>();
        private HashSet<ClienteCampo4> _clientesCampos4 = new HashSet<ClienteCampo4>();
        private HashSet<ClienteCampo5> _clientesCampos5 = new HashSet<ClienteCampo5>();
        private HashSet<ProdutoCampo1> _produtosCampos1 = new HashSet<ProdutoCampo1>();
        private HashSet<ProdutoCampo2> _produtosCampos2 = new HashSet<ProdutoCampo2>();
        private HashSet<ProdutoCampo3> _produtosCampos3 = new HashSet<ProdutoCampo3>();
        private HashSet<ProdutoCampo4> _produtosCampos4 = new HashSet<ProdutoCampo4>();
        private HashSet<ProdutoCampo5> _produtosCampos5 = new HashSet<ProdutoCampo5>();
        private HashSet<VendaCampo1> _vendasCampos1 = new HashSet<VendaCampo1>();
        private HashSet<VendaCampo2> _vendasCampos2 = new HashSet<VendaCampo2>();
        private HashSet<VendaCampo3> _vendasCampos3 = new HashSet<VendaCampo3>();
        private HashSet<VendaCampo4> _vendasCampos4 = new HashSet<VendaCampo4>();
        private HashSet<VendaCampo5> _vendasCampos5 = new HashSet<VendaCampo5>();
        private HashSet<TipoOperacao> _tiposOperacoes = new HashSet<TipoOperacao>();

        /// <summary>
        /// Private, so callers must go through GetVirtualDatabase, which also loads the data and
        /// sets the period. Tipos is materialised here with ToList, so every later TipoEstaAtivo
        /// call reads this one snapshot and does not query the database again.
        /// </summary>
        private Database(string caminhoBancoFisico, string stringConexao, string chaveLicenca)
        {
            _caminhoBancoFisico = corrigeCaminhoDeRede(caminhoBancoFisico);
            _chaveLicenca = chaveLicenca;
            _stringConexao = stringConexao;
            _progressoProcessamento = 0;

            this.Tipos = Tipo.RetornaTipos(_stringConexao, chaveLicenca).ToList();
        }

        /// <summary>
        /// Adds two more backslashes to a verbatim path that starts with exactly two. For example,
        /// \\srv\base becomes \\\\srv\base. A path that already starts with four backslashes, or
        /// any local path, is returned unchanged.
        /// </summary>
        private string corrigeCaminhoDeRede(string caminhoBanco)
        {
            if (caminhoBanco.StartsWith(@"\\") && !caminhoBanco.StartsWith(@"\\\\"))
            {
                return @"\\" + caminhoBanco;
            }

            return caminhoBanco;
        }

        private Database() { }

        /// <summary>
        /// Convenience overload for opening without a licence key, user or default permission sets;
        /// it passes an empty string, null and an empty list.
        /// </summary>
        public static async System.Threading.Tasks.Task<Database> GetVirtualDatabase(string caminhoBancoFisico,
            IProgress<double> progresso)
        {
            return await GetVirtualDatabase(caminhoBancoFisico, "",  null, [], progresso);
        }

        /// <summary>
        /// Throws ArgumentNullException for a null, empty or whitespace path before any connection
        /// is attempted. The order matters: entities must be loaded before the sale dates and
        /// measure flags can be derived from them.
        /// </summary>
        public static async System.Threading.Tasks.Task<Database> GetVirtualDatabase(string caminhoBanco, string chaveLicenca, Usuario usuario, List<ConjuntoPermissao> filtrosPadrao,
            IProgress<double> progresso)
        {
            if (string.IsNullOrWhiteSpace(caminhoBanco))
            {
                throw new ArgumentNullException("caminhoBanco");
            }

            var stringConexao = DatabaseServices.GetConnectionString(caminhoBanco, chaveLicenca);
            var novoDatabase = new Database(caminhoBanco, stringConexao, chaveLicenca);

            await novoDatabase.CarregaEntidadesDoBanco(usuario, filtrosPadrao, progresso);

            // Min and Max below would throw on an empty sequence, so a database without sales is
            // rejected here with a specific exception instead.
            if (!novoDatabase.TodasVendas.Any())
            {
                throw new EmptyDatabaseException();
            }

            // Both the selected range and the allowed range start as the full span of emission
            // dates. For example, sales dated 2 Mar, 10 Jan and 5 Jun give a period from 10 Jan to
            // 5 Jun.
            var dataInicialVenda = novoDatabase.TodasVendas.Min(v => v.Emissao);
            var dataFinalVenda = novoDatabase.TodasVendas.Max(v => v.Emissao);
            novoDatabase.DataInicialSelecionada = dataInicialVenda;
            novoDatabase.DataFinalSelecionada = dataFinalVenda;
            novoDatabase.PeriodoPermitido = new Periodo(dataInicialVenda, dataFinalVenda);

            // Each flag is true when at least one sale line has a non-zero value for that measure,
            // so a column filled only with zeros reports as absent.
            novoDatabase.PossuiValor = novoDatabase._vendasProduto.Any(vp => vp.Valor != decimal.Zero);
            novoDatabase.PossuiRentabilidade = novoDatabase._vendasProduto.Any(vp => vp.Rentabilidade != decimal.Zero);
            novoDatabase.PossuiLitros = novoDatabase._vendasProduto.Any(vp => vp.Litros != default(double));
            novoDatabase.PossuiQuilos = novoDatabase._vendasProduto.Any(vp => vp.Quilos != default(double));
            novoDatabase.PossuiMetros = novoDatabase._vendasProduto.Any(vp => vp.Metros != default(double));
            novoDatabase.PossuiValor1 = novoDatabase._vendasProduto.Any(vp => vp.Valor1 != decimal.Zero);
            novoDatabase.PossuiValor2 = novoDatabase._vendasProduto.Any(vp => vp.Valor2 != decimal.Zero);
            novoDatabase.PossuiValor3 = novoDatabase._vendasProduto.Any(vp => vp.Valor3 != decimal.Zero);
            novoDatabase.PossuiValor4 = novoDatabase._vendasProduto.Any(vp => vp.Valor4 != decimal.Zero);
            novoDatabase.PossuiValor5 = novoDatabase._vendasProduto.Any(vp => vp.Valor5 != decimal.Zero);
            // True when at least two clients share the same CnpjInicio. For example, values A, A
            // and B form a group A with count 2, which gives true; A, B and C gives false.
            novoDatabase.PossuiRedesDeClientes = novoDatabase._clientes.GroupBy(x => x.CnpjInicio).Any(x => x.Count() > 1);
            novoDatabase.PossuiDevolucoes = novoDatabase._vendas.Any(x => x.Devolucao);

            return novoDatabase;
        }

        /// <summary>
        /// Returns a new Periodo on each call, so changing the returned object does not move the
        /// selected dates.
        /// </summary>
        public Periodo GetPeriodoSelecionado()
        {
            return new Periodo(this.DataInicialSelecionada, this.DataFinalSelecionada);
        }

        /// <summary>
        /// Always refreshes the visibility flags after adding the filter. Use the overload that
        /// takes atualizaDados to batch several changes.
        /// </summary>
        public async System.Threading.Tasks.Task AdicionaFiltroAsync(Filtro filtro)
        {
            _filtros.AdicionarFiltro(filtro);

            await AplicaFiltrosAsync();
        }

        public async System.Threading.Tasks.Task AdicionaFiltrosAsync(IEnumerable<Filtro> filtros)
        {
            await AdicionaFiltrosAsync(filtros, true);
        }

        /// <summary>
        /// With atualizaDados false the filters are only recorded and entity flags stay as they
        /// were. A later call that refreshes is needed before the data reflects them.
        /// </summary>
        public async System.Threading.Tasks.Task AdicionaFiltrosAsync(IEnumerable<Filtro> filtros, bool atualizaDados)
        {
            _filtros.AdicionarFiltros(filtros);

            if (atualizaDados)
            {
                await AplicaFiltrosAsync();
            }
        }

        /// <summary>
        /// Clearing the list makes AplicaFiltrosAsync take its activate-everything branch, unless
        /// the selected period is customised.
        /// </summary>
        public async System.Threading.Tasks.Task RemoveTodosOsFiltrosAsync(bool atualizaDados)
        {
            _filtros.Clear();

            if (atualizaDados)
            {
                await AplicaFiltrosAsync();
            }
        }

        public async System.Threading.Tasks.Task RemoveFiltrosAsync(IEnumerable<Filtro> filtros)
        {
            await RemoveFiltrosAsync(filtros, true);
        }

        /// <summary>
        /// Matches with Contains on the supplied sequence, so Filtro's equality decides what is
        /// removed. The sequence is enumerated once per filter in the list, so a lazy query is
        /// evaluated again each time.
        /// </summary>
        public async System.Threading.Tasks.Task RemoveFiltrosAsync(IEnumerable<Filtro> filtros, bool atualizaDados)
        {
            _filtros.RemoveAll(filtro => filtros.Contains(filtro));

            if (atualizaDados)
            {
                await AplicaFiltrosAsync();
            }
        }

        public async System.Threading.Tasks.Task RemoveFiltrosAsync(Predicate<Filtro> filtros)
        {
            await RemoveFiltrosAsync(filtros, true);
        }

        /// <summary>
        /// Removes every filter for which the predicate returns true; zero matches still triggers a
        /// refresh when atualizaDados is true.
        /// </summary>
        public async System.Threading.Tasks.Task RemoveFiltrosAsync(Predicate<Filtro> filtros, bool atualizaDados)
        {
            _filtros.RemoveAll(filtros);

            if (atualizaDados)
            {
                await AplicaFiltrosAsync();
            }
        }

        /// <summary>
        /// Central refresh: listeners get ComecouAtualizacaoBanco before any flag changes and
        /// BancoAtualizado only after the flags and PossuiResultadosFiltrados are updated. If a
        /// step throws, the finished event is not raised.
        /// </summary>
        private async System.Threading.Tasks.Task AplicaFiltrosAsync()
        {
            ComecouAtualizacaoBanco?.Invoke(this, EventArgs.Empty);

            // With no filters and no custom period, every entity is simply turned on and the two
            // filtering passes are skipped.
            if (!PossuiFiltrosOuPeriodoCustomizado())
            {
                await AtivaTodasEntidadesAsync(true);
            }
            else
            {
                // Flags are reset to false before the passes run because the passes only ever set
                // them to true. Without the reset, entities shown by a previous filter would stay
                // visible.
                await AtivaTodasEntidadesAsync(false);

                // The two passes write different flags, Visivel and VisivelForaDoPeriodo, and run
                // concurrently; both must finish before results are counted.
                await System.Threading.Tasks.Task.WhenAll(AtivaEntidadesAsync(), AtivaEntidadesForaPeriodoAsync());
            }

            // Computed after the passes, so it reflects the visibility just applied.
            PossuiResultadosFiltrados = Vendas.Any();

            BancoAtualizado?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Uses First, so a tipo with no matching entry in Tipos throws InvalidOperationException
        /// instead of returning false.
        /// </summary>
        public bool TipoEstaAtivo(Cyreren.Services.Model.eTipo tipo)
        {
            return Tipos.First(t => t.TipoColuna == tipo).Ativo;
        }

        /// <summary>
        /// Sale lines in the selected period are materialised once on a worker thread and then
        /// shared by every per-entity task.
        /// </summary>
        private async System.Threading.Tasks.Task AtivaEntidadesAsync()
        {
            var vendasProdutoAtivas = GetVendasProdutoAtivas(new Periodo(DataInicialSelecionada, DataFinalSelecionada));
            var vendaProdutosList = await System.Threading.Tasks.Task.Run(() => vendasProdutoAtivas.ToList());
            // The join gives one row per matching sale line, so a sale with three active lines
            // appears three times; Distinct reduces it to the single sale each entity pass
            // expects.
            var vendasList = (from venda in _vendas
                              join vendaProduto in vendaProdutosList on venda.ID equals vendaProduto.VendaID
                              select venda).Distinct().ToList();

            // These six kinds are always queued. The per-entity method still checks TipoEstaAtivo
            // and returns early when the kind is off.
            var tasks = new List<System.Threading.Tasks.Task>
            {
                AtivaEntidadesAsync(new VendaProduto(), vendaProdutosList, vendasList),
                AtivaEntidadesAsync(new Venda(), vendaProdutosList, vendasList),
                AtivaEntidadesAsync(new Cliente(), vendaProdutosList, vendasList),
                AtivaEntidadesAsync(new Cidade(), vendaProdutosList, vendasList),
                AtivaEntidadesAsync(new Estado(), vendaProdutosList, vendasList),
                AtivaEntidadesAsync(new Produto(), vendaProdutosList, vendasList)
            };

            // Each optional kind is queued only when its Tipo is active, so switched-off columns
            // cost no work. A kind missing from Tipos throws here through First.
            if (TipoEstaAtivo(eTipo.Coringa))
            {
                tasks.Add(AtivaEntidadesAsync(new Coringa(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.Filial))
            {
                tasks.Add(AtivaEntidadesAsync(new Filial(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.Gerente))
            {
                tasks.Add(AtivaEntidadesAsync(new Gerente(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.Regiao))
            {
                tasks.Add(AtivaEntidadesAsync(new Regiao(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.Representante))
            {
                tasks.Add(AtivaEntidadesAsync(new Representante(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.Segmento))
            {
                tasks.Add(AtivaEntidadesAsync(new Segmento(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.Canal))
            {
                tasks.Add(AtivaEntidadesAsync(new Canal(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.Grupo))
            {
                tasks.Add(AtivaEntidadesAsync(new Grupo(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.Subgrupo))
            {
                tasks.Add(AtivaEntidadesAsync(new Subgrupo(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.Marca))
            {
                tasks.Add(AtivaEntidadesAsync(new Marca(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.Linha))
            {
                tasks.Add(AtivaEntidadesAsync(new Linha(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.VendaCampo1))
            {
                tasks.Add(AtivaEntidadesAsync(new VendaCampo1(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.VendaCampo2))
            {
                tasks.Add(AtivaEntidadesAsync(new VendaCampo2(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.VendaCampo3))
            {
                tasks.Add(AtivaEntidadesAsync(new VendaCampo3(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.VendaCampo4))
            {
                tasks.Add(AtivaEntidadesAsync(new VendaCampo4(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.VendaCampo5))
            {
                tasks.Add(AtivaEntidadesAsync(new VendaCampo5(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.TipoOperacao))
            {
                tasks.Add(AtivaEntidadesAsync(new TipoOperacao(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.ClienteCampo1))
            {
                tasks.Add(AtivaEntidadesAsync(new ClienteCampo1(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.ClienteCampo2))
            {
                tasks.Add(AtivaEntidadesAsync(new ClienteCampo2(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.ClienteCampo3))
            {
                tasks.Add(AtivaEntidadesAsync(new ClienteCampo3(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.ClienteCampo4))
            {
                tasks.Add(AtivaEntidadesAsync(new ClienteCampo4(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.ClienteCampo5))
            {
                tasks.Add(AtivaEntidadesAsync(new ClienteCampo5(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.ProdutoCampo1))
            {
                tasks.Add(AtivaEntidadesAsync(new ProdutoCampo1(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.ProdutoCampo2))
            {
                tasks.Add(AtivaEntidadesAsync(new ProdutoCampo2(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.ProdutoCampo3))
            {
                tasks.Add(AtivaEntidadesAsync(new ProdutoCampo3(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.ProdutoCampo4))
            {
                tasks.Add(AtivaEntidadesAsync(new ProdutoCampo4(), vendaProdutosList, vendasList));
            }
            if (TipoEstaAtivo(eTipo.ProdutoCampo5))
            {
                tasks.Add(AtivaEntidadesAsync(new ProdutoCampo5(), vendaProdutosList, vendasList));
            }

            // Completes only when every queued kind has had its Visivel flags set.
            await System.Threading.Tasks.Task.WhenAll(tasks);
        }

        /// <summary>
        /// Same shape as the in-period pass, but driven by PeriodoPermitido, the full sale date
        /// range, and it passes no sale list.
        /// </summary>
        private async System.Threading.Tasks.Task AtivaEntidadesForaPeriodoAsync()
        {
            var vendasProdutoAtivas = GetVendasProdutoAtivas(PeriodoPermitido);
            var vendaProdutosList = await System.Threading.Tasks.Task.Run(() => vendasProdutoAtivas.ToList());

            // Same fixed set of six kinds as in AtivaEntidadesAsync; the optional kinds below
            // follow the same active-Tipo checks.
            var tasks = new List<System.Threading.Tasks.Task>
            {
                AtivaEntidadesForaPeriodoAsync(new VendaProduto(), vendaProdutosList),
                AtivaEntidadesForaPeriodoAsync(new Venda(), vendaProdutosList),
                AtivaEntidadesForaPeriodoAsync(new Cliente(), vendaProdutosList),
                AtivaEntidadesForaPeriodoAsync(new Cidade(), vendaProdutosList),
                AtivaEntidadesForaPeriodoAsync(new Estado(), vendaProdutosList),
                AtivaEntidadesForaPeriodoAsync(new Produto(), vendaProdutosList)
            };

            if (TipoEstaAtivo(eTipo.Coringa))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new Coringa(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.Filial))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new Filial(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.Gerente))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new Gerente(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.Regiao))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new Regiao(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.Representante))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new Representante(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.Segmento))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new Segmento(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.Canal))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new Canal(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.Grupo))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new Grupo(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.Subgrupo))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new Subgrupo(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.Marca))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new Marca(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.Linha))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new Linha(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.VendaCampo1))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new VendaCampo1(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.VendaCampo2))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new VendaCampo2(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.VendaCampo3))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new VendaCampo3(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.VendaCampo4))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new VendaCampo4(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.VendaCampo5))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new VendaCampo5(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.TipoOperacao))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new TipoOperacao(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.ClienteCampo1))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new ClienteCampo1(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.ClienteCampo2))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new ClienteCampo2(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.ClienteCampo3))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new ClienteCampo3(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.ClienteCampo4))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new ClienteCampo4(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.ClienteCampo5))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new ClienteCampo5(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.ProdutoCampo1))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new ProdutoCampo1(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.ProdutoCampo2))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new ProdutoCampo2(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.ProdutoCampo3))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new ProdutoCampo3(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.ProdutoCampo4))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new ProdutoCampo4(), vendaProdutosList));
            }
            if (TipoEstaAtivo(eTipo.ProdutoCampo5))
            {
                tasks.Add(AtivaEntidadesForaPeriodoAsync(new ProdutoCampo5(), vendaProdutosList));
            }

            // Completes only when every queued kind has had its VisivelForaDoPeriodo flags set.
            await System.Threading.Tasks.Task.WhenAll(tasks);
        }

        /// <summary>
        /// The empty entity instance only selects the kind. Its Tipo gates the work and its Lista
        /// picks the items tied to the given sale lines and sales.
        /// </summary>
        private async System.Threading.Tasks.Task AtivaEntidadesAsync(Entidade entidade, List<VendaProduto> vendaProdutosAtivas, List<Venda> vendasAtivas)
        {
            if (!TipoEstaAtivo(entidade.Tipo))
            {
                return;
            }

            await System.Threading.Tasks.Task.Run(() =>
            {
                // The lambda's value is the assigned true, so All never stops early and visits
                // every item; it acts as a for-each that sets the flag.
                entidade.Lista(this, vendaProdutosAtivas, vendasAtivas).All(a => a.Visivel = true);
            });
        }

        /// <summary>
        /// Counterpart for the whole allowed period; it sets VisivelForaDoPeriodo instead of
        /// Visivel and uses the Lista overload that takes only sale lines.
        /// </summary>
        private async System.Threading.Tasks.Task AtivaEntidadesForaPeriodoAsync(Entidade entidade, List<VendaProduto> vendaProdutosAtivas)
        {
            if (!TipoEstaAtivo(entidade.Tipo))
            {
                return;
            }

            await System.Threading.Tasks.Task.Run(() =>
            {
                // As above, the assignment yields true, so All walks the whole sequence and flags
                // every item.
                entidade.Lista(this, vendaProdutosAtivas).All(a => a.VisivelForaDoPeriodo = true);
            });
        }

        /// <summary>
        /// True when at least one filter in the current list has the given tipo.
        /// </summary>
        private bool PossuiFiltro(eTipo tipo)
        {
            return _filtros.Any(f => f.Tipo == tipo);
        }
    }
}

/*
 * Manages one SQLite sales database: opening it with or without a password, importing a validated
 * sales file into normalized tables, deleting periods, pruning orphaned rows and geolocating
 * clients. ImportarVendasAsync validates the source and optionally wipes the tables through
 * ApagaBancoAsync. AdicionarVendasAsync then saves each lookup table and reads it back to learn
 * its IDs, building clients, products, sales and sale items from those IDs in dependency order.
 * The connection string and license key set in the constructor are the state the methods share;
 * each method passes the string to the entity classes or opens its own short-lived connection with
 * it. DeletePeriodoAsync(Periodo) finishes with OtimizaBancoAsync, which removes orphans and then
 * recomputes the X_TIPOS flags. GeolocalizaClientesPendentes fills positions from a local cache
 * first, then geocodes online within a daily quota.
 */
namespace Cyreren.Integrador.Services
{
    using Configurations;
    using DataModel;
    using Helpers;
    using Model;
    using Repositories;
    using Serilog;
    using System;
    using System.Collections.Generic;
    using System.Data.SQLite;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using Dapper;
    using Cyreren.Core.Helpers;

    /// <summary>
    /// Holds no open connection between calls; each operation builds its connection from the string
    /// chosen in the constructor, so an instance can be reused for several operations in sequence.
    /// </summary>
    public class BancoSQLite
    {
        /// <summary>
        /// Database file path as given by the caller; it is only used to build the connection
        /// string.
        /// </summary>
        private string _caminho;
        /// <summary>
        /// License key; it stays null when the single-argument constructor is used, and
        /// GeolocalizaClientesPendentes then rejects the call.
        /// </summary>
        private string _chaveLicenca;
        /// <summary>
        /// Connection string shared by every query in the class. It is set once in a constructor
        /// and never changed afterwards.
        /// </summary>
        private string _stringConexao;

        /// <summary>
        /// Exposes the connection string that the constructor settled on, with or without the
        /// password part.
        /// </summary>
        public string StringConexao
        {
            get
            {
                return _stringConexao;
            }
        }

        /// <summary>
        /// Builds a password-less connection string and does not touch the file, so a bad path only
        /// surfaces on the first query. No license key is stored by this overload.
        /// </summary>
        public BancoSQLite(string caminho)
        {
            _caminho = caminho;
            _stringConexao = $"Data Source={_caminho};Version=3;";
        }

        /// <summary>
        /// Tries the password derived from the license key first and falls back to no password when
        /// that attempt raises SQLiteException. If the second TestaAcesso also fails, its exception
        /// leaves the constructor and no instance is created.
        /// </summary>
        public BancoSQLite(string caminho, string chaveLicenca)
        {
            _caminho = caminho;
            _chaveLicenca = chaveLicenca;

            try
            {
                // The password comes from DatabaseHelpers using the license key; an exception that
                // is not a SQLiteException propagates out of the constructor without trying the
                // fallback.
                var senha = DatabaseHelpers.GetSenhaBanco(chaveLicenca);
                _stringConexao = $"Data Source={_caminho};Version=3;Password={senha}";
                // Opening the connection and querying Venda is what proves the password works;
                // SQLite reports a wrong password as SQLiteException, which is the only type
                // caught below.
                TestaAcesso(this._stringConexao);
            }
            catch (SQLiteException)
            {
                // Fallback for a database without a password. A missing Venda table also raises
                // SQLiteException, so it reaches this branch as well and then fails again here.
                _stringConexao = $"Data Source={_caminho};Version=3;";
                TestaAcesso(this._stringConexao);
            }
        }

        /// <summary>
        /// Runs the whole import: validation, optional wipe, then saving all rows. Progress goes
        /// 0.2 while validating, 0.4 when importing starts, and AdicionarVendasAsync continues from
        /// 0.45 to 0.65. Returns the period reported by the validator. Every exception is logged
        /// and rethrown, so the caller sees the original failure; a null options throws when its
        /// first property is read.
        /// </summary>
        public async Task<Periodo> ImportarVendasAsync(Model.FonteDados.FonteDados fonteDados, ImportarVendasOptions options, IProgress<ProgressoIntegracao> progresso, CancellationToken cancellationToken)
        {
            if (fonteDados == null)
            {
                throw new System.ArgumentNullException(nameof(fonteDados));
            }

            try
            {
                Log.Information($"[Importar vendas]: Iniciando");
                // The null-conditional call lets callers pass no progress reporter.
                progresso?.Report(new ProgressoIntegracao(0.2, eStatusIntegracao.Validando));

                // Dates already present in Venda are read before validation so the validator can
                // compare them with the file's dates, together with the ApagarVendasExistentes and
                // AdicionaDataExistente options.
                var datasComVendas = GetDatas().ToArray();

                var layout = LayoutRepository.Get();

                // Validation runs on a thread-pool thread through Task.Run and receives the
                // cancellation token; its result carries both the error list and the analysed
                // period returned at the end.
                var resultadoValidacao = await Task.Run(() => fonteDados.Validar(datasComVendas, options.ApagarVendasExistentes, options.AdicionaDataExistente, layout, options.PossuiCabecalho, cancellationToken));

                // Any validation error stops the import before anything is written to the
                // database.
                if (resultadoValidacao.Erros.Count > 0)
                    throw new Exceptions.ValidacaoArquivoImportacaoException(resultadoValidacao.Erros);

                progresso?.Report(new ProgressoIntegracao(0.4, eStatusIntegracao.Importando));

                // The rows are materialized once with ToList because AdicionarVendasAsync
                // enumerates them many times, once per lookup table and join.
                var elementos = fonteDados.GetLinhas(layout, options.PossuiCabecalho, options.SeparadorDecimal, options.Normaliza).ToList();

                // Existing client positions are captured before the optional wipe below, so
                // clients re-imported after ApagaBancoAsync keep their earlier geolocation data.
                var localizacoes = GetLocalizacoes();
                
                // The wipe happens only after validation and parsing succeeded, so a rejected file
                // leaves the old data in place.
                if (options.ApagarVendasExistentes)
                    await ApagaBancoAsync();

                // This method contains no surrounding transaction, so a failure or cancellation
                // inside it leaves the tables saved up to that point.
                await AdicionarVendasAsync(elementos, progresso, localizacoes, cancellationToken);

                Log.Information($"[Importar vendas]: Concluído com sucesso");

                return resultadoValidacao.PeriodoAnalisado;
            }
            catch (Exceptions.ValidacaoArquivoImportacaoException e)
            {
                // Validation failures are logged with their error count separately from other
                // errors, then rethrown unchanged.
                Log.Error(e, $"[Importar vendas]: {e.Erros.Count} erro(s) de validação.");
                throw;
            }
            catch (Exception e)
            {
                Log.Error(e, $"[Importar vendas]: Erro");
                throw;
            }
            finally
            {
                // Runs on success and on failure, so the log always closes the import block.
                Log.Information($"[Importar vendas]: Finalizado");
            }
        }

        /// <summary>
        /// Indexes every stored client's location data by CnpjTotal. ToDictionary throws
        /// ArgumentException if two clients share the same CnpjTotal or one has a null CnpjTotal.
        /// </summary>
        private Dictionary<string, CacheLocalizacao> GetLocalizacoes()
        {
            return new Cliente().GetAll(_stringConexao).ToDictionary((cliente) => cliente.CnpjTotal, (cliente) => CacheLocalizacao.GetFromCliente(cliente));
        }

        /// <summary>
        /// Saves the parsed rows into the normalized schema in dependency order. Each lookup helper
        /// saves the distinct values from the rows and then reloads the whole table, so the
        /// returned list carries database IDs for both old and new values. Clients need cities,
        /// states and client fields; products need groups, lines, brands, subgroups and product
        /// fields; sales need their dimensions and clients; sale items need sales and products.
        /// Cancellation is checked between stages, and stages already saved stay in the database.
        /// </summary>
        private async Task AdicionarVendasAsync(List<LinhaFonteDados> elementos, IProgress<ProgressoIntegracao> progresso, Dictionary<string, CacheLocalizacao> localizacoes, CancellationToken cancellationToken)
        {
            Log.Information($"[Importação de dados de vendas]: Iniciando");

            #region Campos extras

            #region Cliente

            // The five client field lists are loaded first because GetListaSalvaClientes needs
            // their IDs; the product and sale field helpers are only called further down.
            var clientesCampos1 = await GetListaSalvaCampo1();
            var clientesCampos2 = await GetListaSalvaCampo2();
            var clientesCampos3 = await GetListaSalvaCampo3();
            var clientesCampos4 = await GetListaSalvaCampo4();
            var clientesCampos5 = await GetListaSalvaCampo5();

            // Pattern shared by all GetListaSalva helpers: build one entity per row, drop repeats
            // with Distinct according to the entity type's equality, save them, then read the
            // whole table back on a thread-pool thread to obtain IDs.
            async Task<List<ClienteCampo1>> GetListaSalvaCampo1()
            {
                await new ClienteCampo1().SaveAllAsync(
                        elementos.Select(elemento => new ClienteCampo1(elemento.CampoCliente1)).Distinct(),
                        _stringConexao);
                // The reload returns every row in the table, not only the ones just saved, so
                // later lookups by name also find values imported earlier.
                return await Task.Run(() => new ClienteCampo1().GetAll(_stringConexao).ToList());
            }

            async Task<List<ClienteCampo2>> GetListaSalvaCampo2()
            {
                await new ClienteCampo2().SaveAllAsync(
                        elementos.Select(elemento => new ClienteCampo2(elemento.CampoCliente2)).Distinct(),
                        _stringConexao);
                return await Task.Run(() => new ClienteCampo2().GetAll(_stringConexao).ToList());
            }

            async Task<List<ClienteCampo3>> GetListaSalvaCampo3()
            {
                await new ClienteCampo3().SaveAllAsync(
                        elementos.Select(elemento => new ClienteCampo3(elemento.CampoCliente3)).Distinct(),
                        _stringConexao);
                return await Task.Run(() => new ClienteCampo3().GetAll(_stringConexao).ToList());
            }

            async Task<List<ClienteCampo4>> GetListaSalvaCampo4()
            {
                await new ClienteCampo4().SaveAllAsync(
                        elementos.Select(elemento => new ClienteCampo4(elemento.CampoCliente4)).Distinct(),
                        _stringConexao);
                return await Task.Run(() => new ClienteCampo4().GetAll(_stringConexao).ToList());
            }

            async Task<List<ClienteCampo5>> GetListaSalvaCampo5()
            {
                await new ClienteCampo5().SaveAllAsync(
                        elementos.Select(elemento => new ClienteCampo5(elemento.CampoCliente5)).Distinct(),
                        _stringConexao);
                return await Task.Run(() => new ClienteCampo5().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Produto

            // Same save-and-reload pattern for the product extra fields; these are invoked after
            // the main lookup tables, just before GetListaSalvaProdutos.
            async Task<List<ProdutoCampo1>> GetListaSalvaProdutoCampo1()
            {
                await new ProdutoCampo1().SaveAllAsync(elementos.Select(elemento => new ProdutoCampo1(elemento.CampoProduto1)).Distinct(), _stringConexao);
                return await Task.Run(() => new ProdutoCampo1().GetAll(_stringConexao).ToList());
            }

            async Task<List<ProdutoCampo2>> GetListaSalvaProdutoCampo2()
            {
                await new ProdutoCampo2().SaveAllAsync(elementos.Select(elemento => new ProdutoCampo2(elemento.CampoProduto2)).Distinct(), _stringConexao);
                return await Task.Run(() => new ProdutoCampo2().GetAll(_stringConexao).ToList());
            }

            async Task<List<ProdutoCampo3>> GetListaSalvaProdutoCampo3()
            {
                await new ProdutoCampo3().SaveAllAsync(elementos.Select(elemento => new ProdutoCampo3(elemento.CampoProduto3)).Distinct(), _stringConexao);
                return await Task.Run(() => new ProdutoCampo3().GetAll(_stringConexao).ToList());
            }

            async Task<List<ProdutoCampo4>> GetListaSalvaProdutoCampo4()
            {
                await new ProdutoCampo4().SaveAllAsync(elementos.Select(elemento => new ProdutoCampo4(elemento.CampoProduto4)).Distinct(), _stringConexao);
                return await Task.Run(() => new ProdutoCampo4().GetAll(_stringConexao).ToList());
            }

            async Task<List<ProdutoCampo5>> GetListaSalvaProdutoCampo5()
            {
                await new ProdutoCampo5().SaveAllAsync(elementos.Select(elemento => new ProdutoCampo5(elemento.CampoProduto5)).Distinct(), _stringConexao);
                return await Task.Run(() => new ProdutoCampo5().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Venda

            // Same save-and-reload pattern for the sale extra fields, invoked just before
            // GetListaSalvaVendas needs their IDs.
            async Task<List<VendaCampo1>> GetListaSalvaVendaCampo1()
            {
                await new VendaCampo1().SaveAllAsync(elementos.Select(elemento => new VendaCampo1(elemento.CampoVenda1)).Distinct(), _stringConexao);
                return await Task.Run(() => new VendaCampo1().GetAll(_stringConexao).ToList());
            }

            async Task<List<VendaCampo2>> GetListaSalvaVendaCampo2()
            {
                await new VendaCampo2().SaveAllAsync(elementos.Select(elemento => new VendaCampo2(elemento.CampoVenda2)).Distinct(), _stringConexao);
                return await Task.Run(() => new VendaCampo2().GetAll(_stringConexao).ToList());
            }

            async Task<List<VendaCampo3>> GetListaSalvaVendaCampo3()
            {
                await new VendaCampo3().SaveAllAsync(elementos.Select(elemento => new VendaCampo3(elemento.CampoVenda3)).Distinct(), _stringConexao);
                return await Task.Run(() => new VendaCampo3().GetAll(_stringConexao).ToList());
            }

            async Task<List<VendaCampo4>> GetListaSalvaVendaCampo4()
            {
                await new VendaCampo4().SaveAllAsync(elementos.Select(elemento => new VendaCampo4(elemento.CampoVenda4)).Distinct(), _stringConexao);
                return await Task.Run(() => new VendaCampo4().GetAll(_stringConexao).ToList());
            }

            async Task<List<VendaCampo5>> GetListaSalvaVendaCampo5()
            {
                await new VendaCampo5().SaveAllAsync(elementos.Select(elemento => new VendaCampo5(elemento.CampoVenda5)).Distinct(), _stringConexao);
                return await Task.Run(() => new VendaCampo5().GetAll(_stringConexao).ToList());
            }

            #endregion

            #endregion

            #region Dados principais

            // From here the main lookup tables are saved; progress advances in steps of 0.05
            // between stages.
            progresso?.Report(new ProgressoIntegracao(0.45, eStatusIntegracao.Importando));

            // Throws OperationCanceledException between stages; work already awaited above is not
            // undone.
            cancellationToken.ThrowIfCancellationRequested();

            // Each call completes before the next starts, so the lookup tables are written one at
            // a time.
            var canais = await GetListaSalvaCanais();
            var coringas = await GetListaSalvaCoringas();
            var filiais = await GetListaSalvaFiliais();
            var gerentes = await GetListaSalvaGerentes();
            var grupos = await GetListaSalvaGrupos();
            var linhas = await GetListaSalvaLinhas();
            var marcas = await GetListaSalvaMarcas();
            var regioes = await GetListaSalvaRegioes();
            var representantes = await GetListaSalvaRepresentantes();
            var segmentos = await GetListaSalvaSegmentos();
            var subgrupos = await GetListaSalvaSubgrupos();
            var estados = await GetListaSalvaEstados();
            // Cities depend on states: each city is saved with the ID of its state, so estados
            // must be loaded first.
            var cidades = await GetListaSalvaCidades(estados);

            progresso?.Report(new ProgressoIntegracao(0.5, eStatusIntegracao.Importando));

            cancellationToken.ThrowIfCancellationRequested();

            // Clients are built only after cities, states and the five client field tables exist,
            // because each client row stores their IDs.
            var clientes = await GetListaSalvaClientes(cidades, estados, clientesCampos1, clientesCampos2, clientesCampos3, clientesCampos4, clientesCampos5);

            progresso?.Report(new ProgressoIntegracao(0.55, eStatusIntegracao.Importando));

            cancellationToken.ThrowIfCancellationRequested();

            #region Obtém Cidades/Estados

            // Builds each city with the ID of the row's state looked up by name. First throws
            // InvalidOperationException if a state name is missing from the list, and .Value
            // throws if the matched ID is null.
            async Task<List<Cidade>> GetListaSalvaCidades(List<Estado> listaEstados)
            {
                await new Cidade()
                        .SaveAllAsync(
                            elementos.Select(elemento =>
                            {
                                // The state list was just reloaded from the table after saving
                                // every row's state, so each row's state name is expected to be
                                // present.
                                var estadoID = listaEstados.First((e) => e.Nome == elemento.Estado).ID.Value;

                                return new Cidade(elemento.Cidade, estadoID);
                            })
                            .Distinct(), _stringConexao);
                return await Task.Run(() => new Cidade().GetAll(_stringConexao).ToList());
            }

            // States are keyed only by name; Distinct collapses repeated state names before
            // saving.
            async Task<List<Estado>> GetListaSalvaEstados()
            {
                await new Estado().SaveAllAsync(elementos.Select(elemento => new Estado(elemento.Estado)).Distinct(), _stringConexao);
                return await Task.Run(() => new Estado().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Obtém Canais

            async Task<List<Canal>> GetListaSalvaCanais()
            {
                await new Canal().SaveAllAsync(elementos.Select(elemento => new Canal(elemento.Canal)).Distinct(), _stringConexao);
                return await Task.Run(() => new Canal().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Obtém Clientes

            // Builds one Cliente per row with resolved city and field IDs and the earlier location
            // data, saves them and reloads all clients. Sales later find their client by
            // CnpjTotal, so the reload must contain every CNPJ in the rows.
            async Task<List<Cliente>> GetListaSalvaClientes(List<Cidade> listaCidades, List<Estado> listaEstados, List<ClienteCampo1> listaClientesCampos1,
                List<ClienteCampo2> listaClientesCampos2, List<ClienteCampo3> listaClientesCampos3, List<ClienteCampo4> listaClientesCampos4,
                List<ClienteCampo5> listaClientesCampos5)
            {
                // Rows for the same client repeat once per sale; Distinct relies on Cliente's
                // equality to reduce them before saving.
                var clientesTratados = elementos.Select(elemento =>
                {
                    var estado = listaEstados.First((e) => e.Nome == elemento.Estado);
                    // The city is matched by name and state ID together, because the same city
                    // name can be saved under different states.
                    var cidadeID = listaCidades.First((e) => e.Nome == elemento.Cidade && e.EstadoID == estado.ID).ID.Value;

                    var campoCliente1ID = listaClientesCampos1.First((e) => e.Nome == elemento.CampoCliente1).ID.Value;
                    var campoCliente2ID = listaClientesCampos2.First((e) => e.Nome == elemento.CampoCliente2).ID.Value;
                    var campoCliente3ID = listaClientesCampos3.First((e) => e.Nome == elemento.CampoCliente3).ID.Value;
                    var campoCliente4ID = listaClientesCampos4.First((e) => e.Nome == elemento.CampoCliente4).ID.Value;
                    var campoCliente5ID = listaClientesCampos5.First((e) => e.Nome == elemento.CampoCliente5).ID.Value;

                    // Clients with no saved location start with latitude and longitude "0",
                    // NaoPesquisado, NaoLocalizada and DateTime.MinValue dates.
                    // ObtemMelhoresClientesParaGeolocalizar later selects clients by exactly those
                    // values.
                    var localizacao = localizacoes.ContainsKey(elemento.CNPJTotal) ? localizacoes[elemento.CNPJTotal] : null;

                    return new Cliente(elemento.Cliente,
                                       elemento.CNPJInicial, //CNPJInicial
                                       elemento.CNPJTotal, //CNPJTotal
                                       cidadeID,
                                       elemento.Endereco, // endereço
                                       elemento.CEP,
                                       elemento.Telefone,
                                       elemento.Email,
                                       elemento.Observacoes,
                                       campoCliente1ID,
                                       campoCliente2ID,
                                       campoCliente3ID,
                                       campoCliente4ID,
                                       campoCliente5ID,
                                       localizacao?.Latitude ?? "0",
                                       localizacao?.Longitude ?? "0",
                                       localizacao?.StatusLocalizacao ?? eStatusLocalizacao.NaoPesquisado,
                                       localizacao?.PrecisaoLocalizacao ?? ePrecisaoLocalizacao.NaoLocalizada,
                                       localizacao?.DataUltimaLocalizacao ?? DateTime.MinValue,
                                       localizacao?.DataUltimaTentativa ?? DateTime.MinValue,
                                       localizacao?.StatusUltimaTentativa ?? eStatusLocalizacao.NaoPesquisado,
                                       localizacao?.GooglePlaceID,
                                       localizacao?.RuaLocalizada,
                                       localizacao?.BairroLocalizado,
                                       localizacao?.NumeroLocalizado,
                                       localizacao?.CEPLocalizado,
                                       localizacao?.CidadeIDLocalizada
                                       );
                }).Distinct().ToList();

                // Saves the distinct clients; the reload then supplies the IDs that sales and sale
                // items use.
                await new Cliente().SaveAllAsync(clientesTratados, _stringConexao);
                return await Task.Run(() => new Cliente().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Obtém Filiais

            async Task<List<Filial>> GetListaSalvaFiliais()
            {
                await new Filial().SaveAllAsync(elementos.Select(elemento => new Filial(elemento.Filial)).Distinct(), _stringConexao);
                return await Task.Run(() => new Filial().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Obtém Coringas

            async Task<List<Coringa>> GetListaSalvaCoringas()
            {
                await new Coringa().SaveAllAsync(elementos.Select(elemento => new Coringa(elemento.Coringa)).Distinct(), _stringConexao);
                return await Task.Run(() => new Coringa().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Obtém Gerentes

            async Task<List<Gerente>> GetListaSalvaGerentes()
            {
                await new Gerente().SaveAllAsync(elementos.Select(elemento => new Gerente(elemento.Gerente)).Distinct(), _stringConexao);
                return await Task.Run(() => new Gerente().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Obtém Grupos

            async Task<List<Grupo>> GetListaSalvaGrupos()
            {
                await new Grupo().SaveAllAsync(elementos.Select(elemento => new Grupo(elemento.Grupo)).Distinct(), _stringConexao);
                return await Task.Run(() => new Grupo().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Obtém Linhas

            async Task<List<Linha>> GetListaSalvaLinhas()
            {
                await new Linha().SaveAllAsync(elementos.Select(elemento => new Linha(elemento.Linha)).Distinct(), _stringConexao);
                return await Task.Run(() => new Linha().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Obtém Marcas

            async Task<List<Marca>> GetListaSalvaMarcas()
            {
                await new Marca().SaveAllAsync(elementos.Select(elemento => new Marca(elemento.Marca)).Distinct(), _stringConexao);
                return await Task.Run(() => new Marca().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Obtém Regiões

            async Task<List<Regiao>> GetListaSalvaRegioes()
            {
                await new Regiao().SaveAllAsync(elementos.Select(elemento => new Regiao(elemento.Regiao)).Distinct(), _stringConexao);
                return await Task.Run(() => new Regiao().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Obtém Representantes

            async Task<List<Representante>> GetListaSalvaRepresentantes()
            {
                await new Representante().SaveAllAsync(elementos.Select(elemento => new Representante(elemento.Representante)).Distinct(), _stringConexao);
                return await Task.Run(() => new Representante().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Obtém Segmentos

            async Task<List<Segmento>> GetListaSalvaSegmentos()
            {
                await new Segmento().SaveAllAsync(elementos.Select(elemento => new Segmento(elemento.Segmento)).Distinct(), _stringConexao);
                return await Task.Run(() => new Segmento().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Obtém Subgrupos

            async Task<List<Subgrupo>> GetListaSalvaSubgrupos()
            {
                await new Subgrupo().SaveAllAsync(elementos.Select(elemento => new Subgrupo(elemento.Subgrupo)).Distinct(), _stringConexao);
                return await Task.Run(() => new Subgrupo().GetAll(_stringConexao).ToList());
            }

            #endregion

            #endregion

            #region Dados de vendas

            #region Produtos

            // Builds each product from the IDs of its group, line, brand, subgroup and five
            // product fields, saves the distinct products and reloads the whole table. Every
            // lookup uses First, so a missing name throws InvalidOperationException and stops the
            // import at this stage.
            async Task<List<Produto>> GetListaSalvaProdutos(List<Grupo> listaGrupos, List<Linha> listaLinhas,
                                                            List<Marca> listaMarcas, List<Subgrupo> listaSubgrupos,
                                                            List<ProdutoCampo1> listaCampos1, List<ProdutoCampo2> listaCampos2,
                                                            List<ProdutoCampo3> listaCampos3, List<ProdutoCampo4> listaCampos4,
                                                            List<ProdutoCampo5> listaCampos5)
            {
                // Products are matched only by name in SalvaVendaProdutos, so the product name is
                // what ties a sale item to its product.
                var listaProdutos = elementos.Select(elemento =>
                    new Produto(elemento.Produto,
                                listaGrupos.First((e) => e.Nome == elemento.Grupo).ID.Value,
                                listaLinhas.First((e) => e.Nome == elemento.Linha).ID.Value,
                                listaMarcas.First((e) => e.Nome == elemento.Marca).ID.Value,
                                listaSubgrupos.First((e) => e.Nome == elemento.Subgrupo).ID.Value,
                                listaCampos1.First((e) => e.Nome == elemento.CampoProduto1).ID.Value,
                                listaCampos2.First((e) => e.Nome == elemento.CampoProduto2).ID.Value,
                                listaCampos3.First((e) => e.Nome == elemento.CampoProduto3).ID.Value,
                                listaCampos4.First((e) => e.Nome == elemento.CampoProduto4).ID.Value,
                                listaCampos5.First((e) => e.Nome == elemento.CampoProduto5).ID.Value))
                       .Distinct()
                       .ToList();

                // The list is materialized with ToList before saving, so the lookups run once per
                // row.
                await new Produto().SaveAllAsync(listaProdutos, _stringConexao);
                return await Task.Run(() => new Produto().GetAll(_stringConexao).ToList());
            }

            #endregion

            #region Vendas

            // Builds one Venda per row from the IDs of its dimensions, its client found by
            // CnpjTotal, the date assembled from Ano, Mes and Dia, and the invoice number. The
            // reloaded list includes sales from earlier imports.
            async Task<List<Venda>> GetListaSalvaVendas(List<Filial> listaFiliais, List<Regiao> listaRegioes, List<Gerente> listaGerentes,
                                                        List<Representante> listaRepresentantes, List<Canal> listaCanais,
                                                        List<Segmento> listaSegmentos, List<Cliente> listaClientes, List<Coringa> listaCoringas,
                                                        List<VendaCampo1> listaVendasCampos1, List<VendaCampo2> listaVendasCampos2,
                                                        List<VendaCampo3> listaVendasCampos3, List<VendaCampo4> listaVendasCampos4,
                                                        List<VendaCampo5> listaVendasCampos5)
            {
                // new DateTime throws ArgumentOutOfRangeException for an impossible date, such as
                // day 31 in a 30-day month.
                var listaVendas = elementos.Select(elemento => new Venda(listaFiliais.First((e) => e.Nome == elemento.Filial).ID.Value,
                                                        listaRegioes.First((e) => e.Nome == elemento.Regiao).ID.Value,
                                                        listaGerentes.First((e) => e.Nome == elemento.Gerente).ID.Value,
                                                        listaRepresentantes.First((e) => e.Nome == elemento.Representante).ID.Value,
                                                        listaCanais.First((e) => e.Nome == elemento.Canal).ID.Value,
                                                        listaSegmentos.First((e) => e.Nome == elemento.Segmento).ID.Value,
                                                        listaClientes.First((e) => e.CnpjTotal == elemento.CNPJTotal).ID.Value,
                                                        listaCoringas.First((e) => e.Nome == elemento.Coringa).ID.Value,
                                                        new DateTime(elemento.Ano, elemento.Mes, elemento.Dia),
                                                        elemento.Nota,
                                                        listaVendasCampos1.First((e) => e.Nome == elemento.CampoVenda1).ID.Value,
                                                        listaVendasCampos2.First((e) => e.Nome == elemento.CampoVenda2).ID.Value,
                                                        listaVendasCampos3.First((e) => e.Nome == elemento.CampoVenda3).ID.Value,
                                                        listaVendasCampos4.First((e) => e.Nome == elemento.CampoVenda4).ID.Value,
                                                        listaVendasCampos5.First((e) => e.Nome == elemento.CampoVenda5).ID.Value)).Distinct();

                // listaVendas is a deferred query, so the lookups run while SaveAllAsync
                // enumerates it.
                await Venda.SaveAllAsync(listaVendas, _stringConexao);

                return await Task.Run(() => Venda.GetAll(_stringConexao).ToList());
            }

            #endregion

            #region VendaProduto

            // Links each row to a sale and a product and saves its measures (quantity, liters,
            // kilos, meters, value, profitability and Valor1 to Valor5). Rows are matched by joins
            // instead of stored IDs because the sale IDs only exist after GetListaSalvaVendas.
            async Task SalvaVendaProdutos(List<Venda> listaVendas, List<Produto> listaProdutos, List<Cliente> listaClientes, List<Filial> listaFiliais)
            {
                // Inner joins drop rows without a match: a row whose branch, client or product
                // name is not found produces no sale item rather than an error.
                var vendas_filial = elementos.Join(listaFiliais, elemento => elemento.Filial, filial => filial.Nome, (elemento, filial) => new { elemento, filial });

                var vendas_cliente_filial = vendas_filial.Join(listaClientes, a => a.elemento.CNPJTotal, cliente => cliente.CnpjTotal, (a, cliente) => new { a, cliente });

                var vendas_produto_cliente_filial = vendas_cliente_filial.Join(listaProdutos, a => a.a.elemento.Produto, produto => produto.Nome, (a, produto) => new { a, produto });

                // The sale is found by branch ID, client ID and invoice number compared through
                // anonymous types, which compare by value. The key has no date, so each row is
                // paired with every stored sale sharing those three values.
                var vendaProduto = vendas_produto_cliente_filial.Join(listaVendas,
                               a => new { FilialID = a.a.a.filial.ID.Value, ClienteID = a.a.cliente.ID.Value, Nota = a.a.a.elemento.Nota },
                               venda => new { FilialID = venda.FilialID, ClienteID = venda.ClienteID, Nota = venda.Nota },
                               (a, venda) => new DataModel.VendaProduto(venda.ID.Value, a.produto.ID.Value,
                               a.a.a.elemento.Quantidade, a.a.a.elemento.Litros,
                               a.a.a.elemento.Quilos, a.a.a.elemento.Metros,
                               a.a.a.elemento.Valor, a.a.a.elemento.Rentabilidade,
                               a.a.a.elemento.Valor1, a.a.a.elemento.Valor2,
                               a.a.a.elemento.Valor3, a.a.a.elemento.Valor4,
                               a.a.a.elemento.Valor5));

                // The join is deferred; it runs while SaveAllAsync enumerates it.
                await DataModel.VendaProduto.SaveAllAsync(vendaProduto, _stringConexao);
            }

            #endregion

            // Product fields are saved here, after the main lookup tables, because
            // GetListaSalvaProdutos needs their IDs.
            var produtosCampos1 = await GetListaSalvaProdutoCampo1();
            var produtosCampos2 = await GetListaSalvaProdutoCampo2();
            var produtosCampos3 = await GetListaSalvaProdutoCampo3();
            var produtosCampos4 = await GetListaSalvaProdutoCampo4();
            var produtosCampos5 = await GetListaSalvaProdutoCampo5();

            // Products use the groups, lines, brands and subgroups saved in the main stage above.
            var produtos = await GetListaSalvaProdutos(grupos, linhas, marcas, subgrupos, produtosCampos1, produtosCampos2, produtosCampos3, produtosCampos4, produtosCampos5);
            
            progresso?.Report(new ProgressoIntegracao(0.6, eStatusIntegracao.Importando));

            cancellationToken.ThrowIfCancellationRequested();

            // Sale fields must exist before sales, which store their IDs.
            var vendasCampos1 = await GetListaSalvaVendaCampo1();
            var vendasCampos2 = await GetListaSalvaVendaCampo2();
            var vendasCampos3 = await GetListaSalvaVendaCampo3();
            var vendasCampos4 = await GetListaSalvaVendaCampo4();
            var vendasCampos5 = await GetListaSalvaVendaCampo5();
            
            // Sales depend on clients, so this must follow GetListaSalvaClientes.
            var listaVendas = await GetListaSalvaVendas(filiais, regioes, gerentes, representantes, canais, segmentos, clientes, coringas,
                                                        vendasCampos1, vendasCampos2, vendasCampos3, vendasCampos4, vendasCampos5);

            progresso?.Report(new ProgressoIntegracao(0.65, eStatusIntegracao.Importando));

            cancellationToken.ThrowIfCancellationRequested();

            // Sale items come last because they need both reloaded sales and reloaded products.
            await SalvaVendaProdutos(listaVendas, produtos, clientes, filiais);

            Log.Information($"[Importação de dados de vendas]: Finalizado");
            #endregion
        }

        /// <summary>
        /// Wraps DeletePeriodoAsync(Periodo) with logging; errors are logged and rethrown.
        /// </summary>
        public async Task DeletePeriodoAsync(DateTime inicial, DateTime final)
        {
            Log.Information("[Excluir período]: Iniciando exclusão de período de " + inicial.ToString() + " à " + final.ToString() + "...");
            try
            {
                var periodo = new Periodo(inicial, final);

                await DeletePeriodoAsync(periodo);
                Log.Information("[Excluir período]: Excluído com sucesso");
            }
            catch (Exception e)
            {
                Log.Error(e, "[Excluir período]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Excluir período]: Finalizado");
            }
        }

        /// <summary>
        /// Removes sales whose emission date falls in the period, including both end days, then
        /// removes sale items left without a sale, and finishes with OtimizaBancoAsync to prune
        /// lookup rows no longer referenced.
        /// </summary>
        public async Task DeletePeriodoAsync(Periodo periodo)
        {
            // DATE() strips the time on both sides, so a sale emitted at any hour of the final day
            // is still inside the range. Both statements run as one batch on a single ExecuteAsync
            // call.
            var sql = $@"DELETE FROM VENDA WHERE DATE(EMISSAO) BETWEEN DATE(@inicio) AND DATE(@fim);
                        DELETE FROM VENDAPRODUTO WHERE VENDAID NOT IN (SELECT ID FROM VENDA);";

            using (var conexao = new SQLiteConnection(_stringConexao))
            {
                await conexao.ExecuteAsync(sql, new { inicio = periodo.Inicial, fim = periodo.Final });
            }

            // Runs after the connection above is disposed; it rethrows its own errors after
            // logging them.
            await OtimizaBancoAsync();
        }

        /// <summary>
        /// Empties every data table on one connection, sale items first, then sales, then the sale,
        /// product and client lookup tables. The X_ tables are left untouched, so version, security
        /// and type flags survive. Each DELETE is a separate statement with no transaction, so a
        /// failure keeps the deletions already done.
        /// </summary>
        private async Task ApagaBancoAsync()
        {
            // Errors are logged and rethrown. A failed wipe therefore stops the import that called
            // it.
            try
            {
                Log.Information("[Apaga banco]: Iniciando");

                using (var conexao = new SQLiteConnection(_stringConexao))
                {
                    // Sale items reference sales, so they are deleted before Venda.
                    await conexao.ExecuteAsync("Delete From VendaProduto; ");
                    await conexao.ExecuteAsync("Delete From Venda; ");
                    await conexao.ExecuteAsync("Delete From VendaCampo1; ");
                    await conexao.ExecuteAsync("Delete From VendaCampo2; ");
                    await conexao.ExecuteAsync("Delete From VendaCampo3; ");
                    await conexao.ExecuteAsync("Delete From VendaCampo4; ");
                    await conexao.ExecuteAsync("Delete From VendaCampo5; ");
                    await conexao.ExecuteAsync("Delete From Regiao; ");
                    await conexao.ExecuteAsync("Delete From Cidade; ");
                    await conexao.ExecuteAsync("Delete From Estado; ");
                    await conexao.ExecuteAsync("Delete From Representante; ");
                    await conexao.ExecuteAsync("Delete From Gerente; ");
                    // Products are deleted before their group, line, brand and subgroup tables.
                    await conexao.ExecuteAsync("Delete From Produto; ");
                    await conexao.ExecuteAsync("Delete From ProdutoCampo1; ");
                    await conexao.ExecuteAsync("Delete From ProdutoCampo2; ");
                    await conexao.ExecuteAsync("Delete From ProdutoCampo3; ");
                    await conexao.ExecuteAsync("Delete From ProdutoCampo4; ");
                    await conexao.ExecuteAsync("Delete From ProdutoCampo5; ");
                    await conexao.ExecuteAsync("Delete From Linha; ");
                    await conexao.ExecuteAsync("Delete From Grupo; ");
                    await conexao.ExecuteAsync("Delete From Subgrupo; ");
                    await conexao.ExecuteAsync("Delete From Marca; ");
                    await conexao.ExecuteAsync("Delete From Canal; ");
                    await conexao.ExecuteAsync("Delete From Segmento; ");
                    await conexao.ExecuteAsync("Delete From Coringa; ");
                    await conexao.ExecuteAsync("Delete From Filial; ");
                    // Clients are deleted after sales, which reference them, and before the client
                    // field tables.
                    await conexao.ExecuteAsync("Delete From Cliente; ");
                    await conexao.ExecuteAsync("Delete From ClienteCampo1; ");
                    await conexao.ExecuteAsync("Delete From ClienteCampo2; ");
                    await conexao.ExecuteAsync("Delete From ClienteCampo3; ");
                    await conexao.ExecuteAsync("Delete From ClienteCampo4; ");
                    await conexao.ExecuteAsync("Delete From ClienteCampo5; ");
                }

                Log.Information("[Apaga banco]: Apagado com sucesso");
            }
            catch (Exception e)
            {
                Log.Error(e, "[Apaga banco]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Apaga banco]: Finalizado");
            }
        }

        /// <summary>
        /// Returns the earliest and latest emission in Venda mapped into a Periodo. On an empty
        /// table the aggregates still return one row, with NULL in both columns.
        /// </summary>
        public Periodo GetPeriodoVendas()
        {
            // The column aliases Inicial and Final match the names Dapper maps into Periodo.
            string sql = "Select Min(Emissao) 'Inicial', Max(Emissao) 'Final' From Venda";

            using (var c = new SQLiteConnection(_stringConexao))
            {
                return c.QueryFirstOrDefault<Periodo>(sql, null, null, null, null);
            }
        }

        /// <summary>
        /// Groups clients under a CNPJ prefix; this class is not used by the methods shown here.
        /// </summary>
        class CnpjInicioClientes
        {
            public string CnpjInicio { get; set; }
            public List<Cliente> Clientes { get; set; }
        }

        /// <summary>
        /// Runs the cache step and then the online step. Both steps catch and log their own
        /// exceptions, so this method only throws for the argument checks below.
        /// </summary>
        public async Task GeolocalizaClientesPendentes(string diretorioBancoOriginal)
        {
            // The constructors always set the connection string, so this check only fails if it
            // was built as empty.
            if (string.IsNullOrEmpty(_stringConexao))
                throw new ArgumentException("String de conexão obrigatório", nameof(this._stringConexao));

            // The single-argument constructor leaves the license key null, so geolocation requires
            // the two-argument constructor.
            if (string.IsNullOrEmpty(_chaveLicenca))
                throw new ArgumentException("Licença do usuário obrigatória", nameof(this._chaveLicenca));

            Log.Information("[Geolocalização]: Iniciando...");

            // The cache step runs first so clients found there are no longer NaoLocalizada and are
            // skipped by the online step's NaoLocalizada selection.
            await GeolocalizaClientesPendentesCache(diretorioBancoOriginal);

            // The online step's quota comes from the license, so the cache step's matches do not
            // consume it.
            await GeolocalizaClientesPendentesOnline(diretorioBancoOriginal);

            Log.Information("[Geolocalização]: Finalizada");
        }

        /// <summary>
        /// Copies coordinates from the local cache into clients still marked NaoLocalizada,
        /// matching by full CNPJ. Errors are logged as warnings and swallowed, so the online step
        /// still runs.
        /// </summary>
        private async Task GeolocalizaClientesPendentesCache(string diretorioBancoOriginal)
        {
            Log.Information("[Geolocalização local]: Iniciando...");

            try
            {
                var clientes = new Cliente().GetAll(_stringConexao);
                // Lazy filter over the loaded clients; it is enumerated once to build the CNPJ
                // array and again in the join.
                var clientesSemLocalizacao = clientes.Where(x => x.PrecisaoLocalizacaoID == ePrecisaoLocalizacao.NaoLocalizada);

                var cache = new CacheGeolocalizacoesRepository(diretorioBancoOriginal);
                // Creates the cache storage in the directory passed in when it does not exist yet,
                // before reading from it.
                cache.CreateCacheIfNotExists();

                // Only CNPJs of unlocated clients are requested, so the cache lookup is limited to
                // those clients.
                var clientesGeolocalizados = await cache.GetAll(clientesSemLocalizacao.Select(x => x.CnpjTotal).ToArray());

                // Inner join: clients without a cache entry are left out and keep their current
                // state. The join is deferred, so Count() in the log runs it once and SaveAllAsync
                // runs it again, cloning each matched client each time.
                var geolocalizacoesClientes = clientesSemLocalizacao.Join(clientesGeolocalizados, clienteBanco => clienteBanco.CnpjTotal, clienteCache => clienteCache.CNPJ, (clienteBanco, clienteCache) =>
                {
                    // Works on a clone so the loaded client object is not modified.
                    var clienteAtualizado = clienteBanco.Clone();
                    clienteAtualizado.Latitude = clienteCache.Latitude;
                    clienteAtualizado.Longitude = clienteCache.Longitude;
                    // Both dates are reset to DateTime.MinValue, so a client filled from the cache
                    // still counts as never tried by the online step's date filters.
                    clienteAtualizado.DataUltimaTentativa = DateTime.MinValue;
                    clienteAtualizado.DataUltimaLocalizacao = DateTime.MinValue;
                    clienteAtualizado.StatusUltimaTentativaID = eStatusLocalizacao.Geolocalizado;
                    // Cache hits are marked Aproximada, which also moves them out of the
                    // NaoLocalizada selection.
                    clienteAtualizado.PrecisaoLocalizacaoID = ePrecisaoLocalizacao.Aproximada;

                    return clienteAtualizado;
                });

                Log.Information(String.Format("[Geolocalização local]: {0} localizações encontradas no cache local", geolocalizacoesClientes.Count()));

                await new Cliente().SaveAllAsync(geolocalizacoesClientes, _stringConexao);

                Log.Information("[Geolocalização local]: Finalizada");
            }
            catch (Exception e)
            {
                // Logged as a warning rather than an error, and not rethrown.
                Log.Warning(e, "[Geolocalização local]: Erro");
            }
        }

        /// <summary>
        /// Picks clients to geocode within the quota, geocodes and saves them through
        /// GeocodingServices, then copies the successful positions into the local cache. Errors are
        /// logged and swallowed.
        /// </summary>
        private async Task GeolocalizaClientesPendentesOnline(string diretorioBancoOriginal)
        {
            Log.Information("[Geolocalização online]: Iniciando...");

            try
            {
                // The selection reloads all clients several times, after the cache step has
                // already saved its matches.
                var clientesALocalizar = await ObtemClientesALocalizar();

                // Uses the license key along with the connection string; what counts as success is
                // recorded by GeocodingServices in each client's status.
                await GeocodingServices.GeocodeAndSaveClientesAsync(clientesALocalizar, _stringConexao, _chaveLicenca);

                // Uses the CNPJs of all selected clients; AtualizaCacheGeolocalizacoes re-reads
                // them and keeps only those now marked Geolocalizado.
                await AtualizaCacheGeolocalizacoes(clientesALocalizar.Select(x => x.CnpjTotal).ToArray());

                Log.Information("[Geolocalização online]: Finalizada");
            }
            catch (Exception e)
            {
                Log.Error(e, "[Geolocalização online]: Erro");
            }

            // Fills the quota in priority order: clients never tried with no coordinates, then
            // clients never located whose last attempt is 30 or more days old, then located
            // clients whose last attempt is 120 or more days old. Each stage gets what the earlier
            // ones left. Example: quota 200, 150 never tried, 30 stale unlocated: 150, then 30,
            // then up to 20 from the last stage.
            async Task<IList<Cliente>> ObtemClientesALocalizar()
            {
                // Upper bound from Parameters; the effective quota is the smaller of this and the
                // license value.
                var geolocalizacoesDisponiveis = Parameters.MAXIMO_GEOLOCALIZACOES_DIARIAS;

                // A failed license lookup returns 0, which makes the quota 0 and every Take below
                // return nothing.
                int licencaMaximoGeolocalizacoes = await ObtemMaximoGeolocalizacoesDaLicenca();
                
                // Example: license allows 500, daily maximum 200, so quantidade is 200.
                var quantidade = Math.Min(licencaMaximoGeolocalizacoes, geolocalizacoesDisponiveis);

                // se nunca geolocalizou nenhum cliente, devolve lista com os melhores clientes
                if (EhPrimeiraGeolocalizacao())
                    return ObtemMelhoresClientesParaPrimeiraGeolocalizacao(quantidade).ToList();

                // Only clients never tried and still at the default coordinates count as best
                // here.
                var melhoresClientes = ObtemMelhoresClientesParaGeolocalizar(quantidade).ToList();

                // The next stages receive what remains; since each Take returns at most its
                // argument, quantidade never goes below zero.
                quantidade = quantidade - melhoresClientes.Count();

                // A client never tried has DataUltimaTentativa equal to DateTime.MinValue, which
                // also satisfies the 30-day filter, so it can appear in both lists.
                var clientesNuncaLocalizados = ObtemClientesNuncaLocalizados(quantidade).ToList();

                quantidade = quantidade - clientesNuncaLocalizados.Count();

                var clientesSemLocalizacao = ObtemClientesSemPrecisaoLocalizacao(quantidade).ToList();

                // Union removes entries repeated across the three lists according to Cliente's
                // equality.
                return melhoresClientes.Union(clientesNuncaLocalizados).Union(clientesSemLocalizacao).ToList();
            }

            // Returns the license's remaining geolocations, or 0 on any exception, so a license
            // failure disables online geocoding without failing the step.
            async Task<int> ObtemMaximoGeolocalizacoesDaLicenca()
            {
                try
                {
                    return await LicencaServices.GetGeolocalizacoesDisponiveis(_chaveLicenca);
                }
                catch
                {
                    return 0;
                }
            }

            // True when no client has an attempt date after DateTime.MinValue, including when the
            // table is empty.
            bool EhPrimeiraGeolocalizacao()
            {
                var clientes = new Cliente().GetAll(_stringConexao);
                return !clientes.Any(x => x.DataUltimaTentativa > DateTime.MinValue);
            }

            // On the first run the coordinate filter is skipped: every never-tried client
            // qualifies, taken by ascending ID.
            IEnumerable<Cliente> ObtemMelhoresClientesParaPrimeiraGeolocalizacao(int quantidadeMaxima)
            {
                var clientes = new Cliente().GetAll(_stringConexao);

                return clientes
                        .Where(x => x.DataUltimaTentativa == DateTime.MinValue)
                        .OrderBy(x => x.ID)
                        .Take(quantidadeMaxima);
            }

            // Clients whose latitude and longitude are "0", empty or null, ordered by ID, matching
            // the defaults set on import.
            IEnumerable<Cliente> ObtemMelhoresClientesParaGeolocalizar(int quantidadeMaxima)
            {
                var clientes = new Cliente().GetAll(_stringConexao);

                return clientes
                    .Where(x => x.DataUltimaTentativa == DateTime.MinValue)
                    .Where(x => x.Latitude == "0" || x.Latitude == "" || x.Latitude == null)
                    .Where(x => x.Longitude == "0" || x.Longitude == "" || x.Longitude == null)
                    .OrderBy(x => x.ID)
                    .Take(quantidadeMaxima);
            }

            // NaoLocalizada clients whose last attempt is at least 30 days before today; the
            // oldest attempts come first.
            IEnumerable<Cliente> ObtemClientesNuncaLocalizados(int quantidadeMaxima)
            {
                var clientes = new Cliente().GetAll(_stringConexao);
                // DateTime.Today has no time part, so the cutoff is midnight 30 days back.
                var dataMinimaUltimaTentativa = DateTime.Today.AddDays(-30);

                return clientes
                    .Where(x => x.DataUltimaTentativa <= dataMinimaUltimaTentativa)
                    .Where(x => x.PrecisaoLocalizacaoID == ePrecisaoLocalizacao.NaoLocalizada)
                    .OrderBy(x => x.DataUltimaTentativa)
                    .Take(quantidadeMaxima);
            }

            // Clients already located at some precision, revisited when their last attempt is at
            // least 120 days old; oldest attempts first.
            IEnumerable<Cliente> ObtemClientesSemPrecisaoLocalizacao(int quantidadeMaxima)
            {
                var clientes = new Cliente().GetAll(_stringConexao);
                var dataMinimaUltimaTentativa = DateTime.Today.AddDays(-120);

                return clientes
                    .Where(x => x.DataUltimaTentativa <= dataMinimaUltimaTentativa)
                    .Where(x => x.PrecisaoLocalizacaoID != ePrecisaoLocalizacao.NaoLocalizada)
                    .OrderBy(x => x.DataUltimaTentativa)
                    .Take(quantidadeMaxima);
            }

            // Reloads the given clients and stores the coordinates of those whose status is
            // Geolocalizado in the local cache, so a later cache step can reuse them.
            async Task AtualizaCacheGeolocalizacoes(string[] cnpjs)
            {
                // Filters on StatusLocalizacaoID, not the last-attempt status, so only clients
                // currently geolocated are cached.
                var clientesLocalizados = new Cliente().GetAll(cnpjs, _stringConexao)
                                                        .Where(x => x.StatusLocalizacaoID == eStatusLocalizacao.Geolocalizado)
                                                        .Select(x => new ClienteLocalizacao { CNPJ = x.CnpjTotal, Latitude = x.Latitude, Longitude = x.Longitude });

                // CreateCacheIfNotExists is not called here; in GeolocalizaClientesPendentes the
                // cache step calls it first.
                var cache = new CacheGeolocalizacoesRepository(diretorioBancoOriginal);

                await cache.Update(clientesLocalizados);
            }
        }
        
        /// <summary>
        /// Returns all clients via Cliente.GetAll with this instance's connection string.
        /// </summary>
        public IEnumerable<Cliente> GetClientes()
        {
            return new Cliente().GetAll(this._stringConexao);
        }

        /// <summary>
        /// The UPDATE has no WHERE clause, so every row of X_VERSAO receives the date.
        /// </summary>
        public async Task AtualizaDataIntegracao(DateTime data)
        {            
            using (var conexao = new SQLiteConnection(_stringConexao))
            {
                await conexao.ExecuteAsync("UPDATE X_VERSAO SET Ultima_Integracao = @data", new { data });
                Log.Information("[Atualização de data de integração]: Atualizada para {0}", data);
            }
        }

        /// <summary>
        /// ExecuteScalarAsync reads the first column of the first row; the nullable result lets an
        /// absent row or a NULL value come back as null.
        /// </summary>
        public async Task<DateTime?> GetDataUltimaIntegracao()
        {
            using (var conexao = new SQLiteConnection(_stringConexao))
            {
                return await conexao.ExecuteScalarAsync<DateTime?>("SELECT Ultima_Integracao FROM X_VERSAO");
            }
        }
    
        /// <summary>
        /// Runs four maintenance steps in sequence; errors are logged and rethrown.
        /// </summary>
        public async Task OtimizaBancoAsync()
        {
            Log.Information("[Otimização de banco]: Iniciando...");

            try
            {
                // Client date cleanup runs first, independent of the other steps.
                await LimpaTabelaClientes();

                // Orphans are removed before the flags are computed, so the counts in
                // DefinirTabelasUtilizadas reflect only referenced rows.
                await LimpaReferencias();

                await DefinirTabelasUtilizadas();

                // Runs last, after all deletions and updates are done.
                await TentaRealizarCleanup();

                Log.Information("[Otimização de banco]: Concluído com sucesso");
            }
            catch (Exception e)
            {
                Log.Error(e, "[Otimização de banco]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Otimização de banco]: Finalizado");
            }
        }

        /// <summary>
        /// Normalizes DataUltimaLocalizacao: values below the floor in the first statement are
        /// raised to it, and values that SQLite's datetime() cannot parse are set to NULL.
        /// </summary>
        private async Task LimpaTabelaClientes()
        {
            using (var conexao = new SQLiteConnection(_stringConexao))
            {
                await conexao.ExecuteAsync(@"UPDATE CLIENTE SET DataUltimaLocalizacao = '1990-01-01' WHERE DataUltimaLocalizacao < '1990-01-01'");
                // datetime() returns NULL for text it cannot read as a date, which is how invalid
                // values are found.
                await conexao.ExecuteAsync(@"update cliente set DataUltimaLocalizacao = null where DataUltimaLocalizacao is not null and datetime(DataUltimaLocalizacao) is null");
            }
        }

        /// <summary>
        /// Deletes rows no longer referenced, in dependency order: sale items without a sale,
        /// products without sale items, clients without sales, then cities and states, and finally
        /// the extra field tables. Each statement sees the deletions of the earlier ones.
        /// </summary>
        private async Task LimpaReferencias()
        {
            // In SQL, ID NOT IN (subquery) matches nothing when the subquery returns a NULL, so
            // such a statement deletes no rows.
            var sql = @"
                    DELETE FROM VENDAPRODUTO WHERE VENDAID NOT IN(SELECT ID FROM VENDA);
                    DELETE FROM PRODUTO WHERE ID NOT IN (SELECT PRODUTOID FROM VENDAPRODUTO);
                    DELETE FROM CLIENTE WHERE ID NOT IN (SELECT CLIENTEID FROM VENDA);
                    DELETE FROM CANAL WHERE ID NOT IN (SELECT CANALID FROM VENDA);
                    DELETE FROM CORINGA WHERE ID NOT IN (SELECT CORINGAID FROM VENDA);
                    DELETE FROM CIDADE WHERE ID NOT IN (SELECT CIDADEID FROM CLIENTE);
                    DELETE FROM ESTADO WHERE ID NOT IN (SELECT ESTADOID FROM CIDADE);
                    DELETE FROM FILIAL WHERE ID NOT IN (SELECT FILIALID FROM VENDA);
                    DELETE FROM GERENTE WHERE ID NOT IN (SELECT GERENTEID FROM VENDA);
                    DELETE FROM GRUPO WHERE ID NOT IN (SELECT GRUPOID FROM PRODUTO);
                    DELETE FROM LINHA WHERE ID NOT IN (SELECT LINHAID FROM PRODUTO);
                    DELETE FROM MARCA WHERE ID NOT IN (SELECT MARCAID FROM PRODUTO);
                    DELETE FROM REGIAO WHERE ID NOT IN (SELECT REGIAOID FROM VENDA);
                    DELETE FROM REPRESENTANTE WHERE ID NOT IN (SELECT REPRESENTANTEID FROM VENDA);
                    DELETE FROM SEGMENTO WHERE ID NOT IN (SELECT SEGMENTOID FROM VENDA);
                    DELETE FROM SUBGRUPO WHERE ID NOT IN (SELECT SUBGRUPOID FROM PRODUTO);

                    DELETE FROM ClienteCampo1 WHERE ID NOT IN (SELECT Campo1ID FROM Cliente);
                    DELETE FROM ClienteCampo2 WHERE ID NOT IN (SELECT Campo2ID FROM Cliente);
                    DELETE FROM ClienteCampo3 WHERE ID NOT IN (SELECT Campo3ID FROM Cliente);
                    DELETE FROM ClienteCampo4 WHERE ID NOT IN (SELECT Campo4ID FROM Cliente);
                    DELETE FROM ClienteCampo5 WHERE ID NOT IN (SELECT Campo5ID FROM Cliente);

                    DELETE FROM ProdutoCampo1 WHERE ID NOT IN (SELECT Campo1ID FROM Produto);
                    DELETE FROM ProdutoCampo2 WHERE ID NOT IN (SELECT Campo2ID FROM Produto);
                    DELETE FROM ProdutoCampo3 WHERE ID NOT IN (SELECT Campo3ID FROM Produto);
                    DELETE FROM ProdutoCampo4 WHERE ID NOT IN (SELECT Campo4ID FROM Produto);
                    DELETE FROM ProdutoCampo5 WHERE ID NOT IN (SELECT Campo5ID FROM Produto);

                    DELETE FROM VendaCampo1 WHERE ID NOT IN (SELECT Campo1ID FROM Venda);
                    DELETE FROM VendaCampo2 WHERE ID NOT IN (SELECT Campo2ID FROM Venda);
                    DELETE FROM VendaCampo3 WHERE ID NOT IN (SELECT Campo3ID FROM Venda);
                    DELETE FROM VendaCampo4 WHERE ID NOT IN (SELECT Campo4ID FROM Venda);
                    DELETE FROM VendaCampo5 WHERE ID NOT IN (SELECT Campo5ID FROM Venda);
                ";

            // The whole script runs as one batch on one ExecuteAsync call.
            using (var conexao = new SQLiteConnection(_stringConexao))
            {
                await conexao.ExecuteAsync(sql);
            }
        }

        /// <summary>
        /// Sets X_TIPOS.HABILITADO for each dimension and measure from the current data. A
        /// dimension is enabled only with more than one row: Marca with 1 row gets 0, with 2 rows
        /// gets 1. A measure is enabled when any sale item has it non-null and non-zero.
        /// </summary>
        private async Task DefinirTabelasUtilizadas()
        {
            // Each UPDATE targets a row by NOME; a name missing from X_TIPOS updates nothing and
            // raises no error.
            var sql = @"
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from CANAL) > 1 THEN 1 ELSE 0 END WHERE NOME = 'Canal';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from CORINGA) > 1 THEN 1 ELSE 0 END WHERE NOME = 'Coringa';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from FILIAL) > 1 THEN 1 ELSE 0 END WHERE NOME = 'Filial';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from GERENTE) > 1 THEN 1 ELSE 0 END WHERE NOME = 'Gerente';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from GRUPO) > 1 THEN 1 ELSE 0 END WHERE NOME = 'Grupo';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from LINHA) > 1 THEN 1 ELSE 0 END WHERE NOME = 'Linha';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from MARCA) > 1 THEN 1 ELSE 0 END WHERE NOME = 'Marca';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from REGIAO) > 1 THEN 1 ELSE 0 END WHERE NOME = 'Regiao';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from REPRESENTANTE) > 1 THEN 1 ELSE 0 END WHERE NOME = 'Representante';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from SEGMENTO) > 1 THEN 1 ELSE 0 END WHERE NOME = 'Segmento';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from SUBGRUPO) > 1 THEN 1 ELSE 0 END WHERE NOME = 'Subgrupo';

                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from ClienteCampo1) > 1 THEN 1 ELSE 0 END WHERE NOME = 'ClienteCampo1';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from ClienteCampo2) > 1 THEN 1 ELSE 0 END WHERE NOME = 'ClienteCampo2';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from ClienteCampo3) > 1 THEN 1 ELSE 0 END WHERE NOME = 'ClienteCampo3';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from ClienteCampo4) > 1 THEN 1 ELSE 0 END WHERE NOME = 'ClienteCampo4';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from ClienteCampo5) > 1 THEN 1 ELSE 0 END WHERE NOME = 'ClienteCampo5';

                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from ProdutoCampo1) > 1 THEN 1 ELSE 0 END WHERE NOME = 'ProdutoCampo1';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from ProdutoCampo2) > 1 THEN 1 ELSE 0 END WHERE NOME = 'ProdutoCampo2';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from ProdutoCampo3) > 1 THEN 1 ELSE 0 END WHERE NOME = 'ProdutoCampo3';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from ProdutoCampo4) > 1 THEN 1 ELSE 0 END WHERE NOME = 'ProdutoCampo4';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from ProdutoCampo5) > 1 THEN 1 ELSE 0 END WHERE NOME = 'ProdutoCampo5';

                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from VendaCampo1) > 1 THEN 1 ELSE 0 END WHERE NOME = 'VendaCampo1';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from VendaCampo2) > 1 THEN 1 ELSE 0 END WHERE NOME = 'VendaCampo2';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from VendaCampo3) > 1 THEN 1 ELSE 0 END WHERE NOME = 'VendaCampo3';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from VendaCampo4) > 1 THEN 1 ELSE 0 END WHERE NOME = 'VendaCampo4';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select count(*) from VendaCampo5) > 1 THEN 1 ELSE 0 END WHERE NOME = 'VendaCampo5';

                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select Count(*) from VendaProduto Where Valor1 IS NOT NULL AND Valor1 <> 0) > 0 THEN 1 ELSE 0 END WHERE NOME = 'Valor1';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select Count(*) from VendaProduto Where Valor2 IS NOT NULL AND Valor2 <> 0) > 0 THEN 1 ELSE 0 END WHERE NOME = 'Valor2';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select Count(*) from VendaProduto Where Valor3 IS NOT NULL AND Valor3 <> 0) > 0 THEN 1 ELSE 0 END WHERE NOME = 'Valor3';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select Count(*) from VendaProduto Where Valor4 IS NOT NULL AND Valor4 <> 0) > 0 THEN 1 ELSE 0 END WHERE NOME = 'Valor4';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select Count(*) from VendaProduto Where Valor5 IS NOT NULL AND Valor5 <> 0) > 0 THEN 1 ELSE 0 END WHERE NOME = 'Valor5';

                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select Count(*) from VendaProduto Where Quilos IS NOT NULL AND Quilos <> 0) > 0 THEN 1 ELSE 0 END WHERE NOME = 'Quilo';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select Count(*) from VendaProduto Where Litros IS NOT NULL AND Litros <> 0) > 0 THEN 1 ELSE 0 END WHERE NOME = 'Litro';
                    UPDATE X_TIPOS SET HABILITADO = CASE WHEN (select Count(*) from VendaProduto Where Metros IS NOT NULL AND Metros <> 0) > 0 THEN 1 ELSE 0 END WHERE NOME = 'Metro';
                ";

            using (var conexao = new SQLiteConnection(_stringConexao))
            {
                await conexao.ExecuteAsync(sql);
            }
        }

        /// <summary>
        /// Runs OptimizeDatabase on a fresh connection.
        /// </summary>
        private async Task TentaRealizarCleanup()
        {
            using (var conexao = new SQLiteConnection(_stringConexao))
            {
                await conexao.OptimizeDatabase();
            }
        }

        /// <summary>
        /// Returns each distinct EMISSAO value stored in Venda; Dapper's default buffered Query
        /// reads every row before the connection is disposed.
        /// </summary>
        public IEnumerable<DateTime> GetDatas()
        {
            using (var conexao = new SQLiteConnection(_stringConexao))
            {
                return conexao.Query<DateTime>("SELECT DISTINCT EMISSAO FROM VENDA");
            }
        }

        /// <summary>
        /// Compares the stored version with the expected one. Example with versaoEsperada 5: stored
        /// 5 gives Atualizado, stored 4 gives RequerAtualizacao, stored 3 gives
        /// NaoPermiteAtualizacao. Equality is checked first, so with versaoEsperada 4 a stored 4
        /// gives Atualizado.
        /// </summary>
        public Model.eVersaoBanco ValidaVersao(int versaoEsperada)
        {
            using (var conexao = new SQLiteConnection(_stringConexao))
            {
                // Checks sqlite_master first so a database without X_VERSAO returns a result
                // instead of raising a query error.
                var tabelaXVersao = conexao.QueryFirstOrDefault("SELECT name FROM sqlite_master WHERE type='table' AND name='X_VERSAO';");

                if (tabelaXVersao == null)
                    return eVersaoBanco.NaoPermiteAtualizacao;

                // QueryFirstOrDefault<int> yields 0 when the table has no rows, which falls to
                // NaoPermiteAtualizacao unless 0 is the expected version.
                var versaoAtual = conexao.QueryFirstOrDefault<int>("SELECT Versao FROM X_VERSAO LIMIT 1;");

                if (versaoAtual == versaoEsperada)
                    return eVersaoBanco.Atualizado;
                else if (versaoAtual == 4)
                    return eVersaoBanco.RequerAtualizacao;

                return eVersaoBanco.NaoPermiteAtualizacao;
            }
        }

        /// <summary>
        /// Returns the Versao of the first row of X_Versao, or 0 when the table is empty.
        /// </summary>
        public int GetVersaoBanco()
        {
            string sql = "Select Versao From X_Versao";

            using (var c = new SQLiteConnection(_stringConexao))
            {
                return c.QueryFirstOrDefault<int>(sql, null, null, null, null);
            }
        }

        /// <summary>
        /// Counts X_Seguranca rows with Seguranca_Habilitada = 1; a count above zero maps to true.
        /// </summary>
        public bool SegurancaEstaHabilitada()
        {
            string sql = "Select Count(*) 'Conta' From X_Seguranca Where Seguranca_Habilitada = 1";

            using (var c = new SQLiteConnection(_stringConexao))
            {
                return c.QueryFirstOrDefault<bool>(sql, null, null, null, null);
            }
        }

        #region Métodos privados

        /// <summary>
        /// Opens the connection and runs a trivial query on Venda; any failure, such as a wrong
        /// password or a missing table, surfaces as an exception that the constructor relies on.
        /// </summary>
        internal static void TestaAcesso(string stringConexao)
        {
            // LIMIT 1 keeps the probe to one row regardless of table size.
            string sql = "Select 'a' from Venda Limit 1";

            using (var c = new SQLiteConnection(stringConexao))
            {
                c.Execute(sql, null, null, null, null);
            }
        }

        #endregion
    }
}

/*
 * Holds the copy and teardown logic of the partial Database class, plus two static helpers that
 * build sets for it. Clone builds a new Database in three steps: it copies the flags and the Tipos
 * list, clones every entity set in parallel, and then calls AtivaTodasEntidadesAsync and copies
 * the allowed period. Dispose empties the same sets that Clone copies. CriaVendasProduto and
 * CriaSaidasDevolucoes are static and touch no instance state, so callers can use them while
 * filling a Database.
 */
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel
{
    public partial class Database : IDisposable
    {
        /// <summary>
        /// Returns a separate Database whose entity sets hold per-item Clone() results, so changing
        /// an item in the copy leaves the source item alone. Tipos is only copied into a new list
        /// holding the same entries. The caller must await the returned task before using the copy.
        /// </summary>
        public async Task<Database> Clone()
        {
            // Scalar flags are copied first so they are already set when AtivaTodasEntidadesAsync
            // runs on the copy.
            var novoVDB = new Database
            {
                Tipos = new List<Tipo>(Tipos),
                PossuiValor = PossuiValor,
                PossuiRentabilidade = PossuiRentabilidade,
                PossuiRedesDeClientes = PossuiRedesDeClientes,
                PossuiDevolucoes = PossuiDevolucoes,
                PossuiLitros = PossuiLitros,
                PossuiQuilos = PossuiQuilos,
                PossuiMetros = PossuiMetros,
                PossuiValor1 = PossuiValor1,
                PossuiValor2 = PossuiValor2,
                PossuiValor3 = PossuiValor3,
                PossuiValor4 = PossuiValor4,
                PossuiValor5 = PossuiValor5
            };

            // Each task writes a different field of novoVDB and only reads the source sets, so no
            // two tasks assign the same field. If two clones are equal under the element type's
            // equality, the new HashSet keeps only one of them. An exception in any clone surfaces
            // here through Task.WhenAll.
            await Task.WhenAll([
                Task.Run(() => novoVDB._vendasProduto = new HashSet<VendaProduto>(_vendasProduto.Select(c => (VendaProduto)c.Clone()))),
                Task.Run(() => novoVDB._vendas = new HashSet<Venda>(_vendas.Select(c => (Venda)c.Clone()))),
                Task.Run(() => novoVDB._produtos = new HashSet<Produto>(_produtos.Select(c => (Produto)c.Clone()))),
                Task.Run(() => novoVDB._clientes = new HashSet<Cliente>(_clientes.Select(c => (Cliente)c.Clone()))),
                Task.Run(() => novoVDB._cidades = new HashSet<Cidade>(_cidades.Select(c => (Cidade)c.Clone()))),
                Task.Run(() => novoVDB._canais = new HashSet<Canal>(_canais.Select(c => (Canal)c.Clone()))),
                Task.Run(() => novoVDB._coringas = new HashSet<Coringa>(_coringas.Select(c => (Coringa)c.Clone()))),
                Task.Run(() => novoVDB._estados = new HashSet<Estado>(_estados.Select(c => (Estado)c.Clone()))),
                Task.Run(() => novoVDB._filiais = new HashSet<Filial>(_filiais.Select(c => (Filial)c.Clone()))),
                Task.Run(() => novoVDB._gerentes = new HashSet<Gerente>(_gerentes.Select(c => (Gerente)c.Clone()))),
                Task.Run(() => novoVDB._grupos = new HashSet<Grupo>(_grupos.Select(c => (Grupo)c.Clone()))),
                Task.Run(() => novoVDB._linhas = new HashSet<Linha>(_linhas.Select(c => (Linha)c.Clone()))),
                Task.Run(() => novoVDB._marcas = new HashSet<Marca>(_marcas.Select(c => (Marca)c.Clone()))),
                Task.Run(() => novoVDB._regioes = new HashSet<Regiao>(_regioes.Select(c => (Regiao)c.Clone()))),
                Task.Run(() => novoVDB._representantes = new HashSet<Representante>(_representantes.Select(c => (Representante)c.Clone()))),
                Task.Run(() => novoVDB._segmentos = new HashSet<Segmento>(_segmentos.Select(c => (Segmento)c.Clone()))),
                Task.Run(() => novoVDB._subgrupos = new HashSet<Subgrupo>(_subgrupos.Select(c => (Subgrupo)c.Clone()))),

                Task.Run(() => novoVDB._clientesCampos1 = new HashSet<ClienteCampo1>(_clientesCampos1.Select(c => (ClienteCampo1)c.Clone()))),
                Task.Run(() => novoVDB._clientesCampos2 = new HashSet<ClienteCampo2>(_clientesCampos2.Select(c => (ClienteCampo2)c.Clone()))),
                Task.Run(() => novoVDB._clientesCampos3 = new HashSet<ClienteCampo3>(_clientesCampos3.Select(c => (ClienteCampo3)c.Clone()))),
                Task.Run(() => novoVDB._clientesCampos4 = new HashSet<ClienteCampo4>(_clientesCampos4.Select(c => (ClienteCampo4)c.Clone()))),
                Task.Run(() => novoVDB._clientesCampos5 = new HashSet<ClienteCampo5>(_clientesCampos5.Select(c => (ClienteCampo5)c.Clone()))),
                Task.Run(() => novoVDB._vendasCampos1 = new HashSet<VendaCampo1>(_vendasCampos1.Select(c => (VendaCampo1)c.Clone()))),
                Task.Run(() => novoVDB._vendasCampos2 = new HashSet<VendaCampo2>(_vendasCampos2.Select(c => (VendaCampo2)c.Clone()))),
                Task.Run(() => novoVDB._vendasCampos3 = new HashSet<VendaCampo3>(_vendasCampos3.Select(c => (VendaCampo3)c.Clone()))),
                Task.Run(() => novoVDB._vendasCampos4 = new HashSet<VendaCampo4>(_vendasCampos4.Select(c => (VendaCampo4)c.Clone()))),
                Task.Run(() => novoVDB._vendasCampos5 = new HashSet<VendaCampo5>(_vendasCampos5.Select(c => (VendaCampo5)c.Clone()))),
                Task.Run(() => novoVDB._produtosCampos1 = new HashSet<ProdutoCampo1>(_produtosCampos1.Select(c => (ProdutoCampo1)c.Clone()))),
                Task.Run(() => novoVDB._produtosCampos2 = new HashSet<ProdutoCampo2>(_produtosCampos2.Select(c => (ProdutoCampo2)c.Clone()))),
                Task.Run(() => novoVDB._produtosCampos3 = new HashSet<ProdutoCampo3>(_produtosCampos3.Select(c => (ProdutoCampo3)c.Clone()))),
                Task.Run(() => novoVDB._produtosCampos4 = new HashSet<ProdutoCampo4>(_produtosCampos4.Select(c => (ProdutoCampo4)c.Clone()))),
                Task.Run(() => novoVDB._produtosCampos5 = new HashSet<ProdutoCampo5>(_produtosCampos5.Select(c => (ProdutoCampo5)c.Clone()))),
                Task.Run(() => novoVDB._tiposOperacoes = new HashSet<TipoOperacao>(_tiposOperacoes.Select(c => (TipoOperacao)c.Clone())))
            ]);

            // Runs only after every set has been assigned. If it ran earlier, it could see fields
            // that the parallel tasks have not filled yet.
            await novoVDB.AtivaTodasEntidadesAsync(true);
            // The copy gets the source's allowed period.
            novoVDB.PeriodoPermitido.SetPeriodo(PeriodoPermitido.Inicial, PeriodoPermitido.Final);
            // The selected range is reset to the full allowed range rather than copied. A source
            // with allowed dates from January to December but only March selected yields a copy
            // with January to December selected.
            novoVDB.DataInicialSelecionada = PeriodoPermitido.Inicial;
            novoVDB.DataFinalSelecionada = PeriodoPermitido.Final;
            // Gives the copy the same physical database path, so both instances refer to one
            // backing location.
            novoVDB._caminhoBancoFisico = _caminhoBancoFisico;
            return novoVDB;
        }

        /// <summary>
        /// Follows the standard dispose pattern: it does the managed cleanup now and suppresses the
        /// finalizer, which would otherwise call Dispose(false) later.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // The _disposed flag makes a second Dispose call do nothing.
            if (!_disposed)
            {
                // Only an explicit Dispose empties the sets. The finalizer path skips this block
                // and only sets the flag.
                if (disposing)
                {
                    _canais.Clear();
                    _cidades.Clear();
                    _clientes.Clear();
                    _coringas.Clear();
                    _estados.Clear();
                    _filiais.Clear();
                    _gerentes.Clear();
                    _grupos.Clear();
                    _linhas.Clear();
                    _marcas.Clear();
                    _produtos.Clear();
                    _regioes.Clear();
                    _representantes.Clear();
                    _segmentos.Clear();
                    _subgrupos.Clear();
                    _subgrupos.Clear();
                    _vendas.Clear();
                    _vendasProduto.Clear();
                    _vendasCampos1.Clear();
                    _vendasCampos2.Clear();
                    _vendasCampos3.Clear();
                    _vendasCampos4.Clear();
                    _vendasCampos5.Clear();
                    _produtosCampos1.Clear();
                    _produtosCampos2.Clear();
                    _produtosCampos3.Clear();
                    _produtosCampos4.Clear();
                    _produtosCampos5.Clear();
                    _clientesCampos1.Clear();
                    _clientesCampos2.Clear();
                    _clientesCampos3.Clear();
                    _clientesCampos4.Clear();
                    _clientesCampos5.Clear();
                    _tiposOperacoes.Clear();
                }
                _disposed = true;
            }
        }

        /// <summary>
        /// Runs only if Dispose was never called, because Dispose suppresses finalization.
        /// </summary>
        ~Database()
        {
            Dispose(false);
        }

        /// <summary>
        /// Does an inner join from sales to sale items on venda.ID equal to vendaProduto.VendaID,
        /// so items with no matching sale are left out. For example, sales {ID 7, Devolucao true}
        /// and items with VendaID 7 and 9 yield one item, now with Devolucao true.
        /// </summary>
        internal static HashSet<VendaProduto> CriaVendasProduto(HashSet<Venda> vendas, HashSet<VendaProduto> vendasProdutos)
        {
            return vendas.Join(vendasProdutos,
                            venda => venda.ID,
                            vendaProduto => vendaProduto.VendaID,
                            (venda, vendaProduto) => new { venda, vendaProduto })
                            .Select(x =>
                            {
                                // The item object from the input set is changed in place, not
                                // copied. The passed-in set therefore sees the new Devolucao value
                                // too.
                                var vendaProduto = x.vendaProduto;
                                vendaProduto.Devolucao = x.venda.Devolucao;
                                return vendaProduto;
                            }).ToHashSet();
        }

        /// <summary>
        /// Builds a new set with two entries, IDs 1 and 2, each time it is called. Callers
        /// therefore never share these instances.
        /// </summary>
        internal static HashSet<TipoOperacao> CriaSaidasDevolucoes()
        {
            return new HashSet<TipoOperacao>
            {
                new() { ID = 1, Nome = "Saída" },
                new() { ID = 2, Nome = "Devolução" }
            };
        }
    }
}

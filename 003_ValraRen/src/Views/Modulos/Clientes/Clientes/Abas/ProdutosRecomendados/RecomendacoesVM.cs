/*
 * Builds the data behind a client's recommended-products tab. AtualizaAsync takes a database
 * snapshot and the selected client. On a worker thread it computes the products that client
 * already bought, plus the sales and sale items of other clients in the same state. It then hands
 * these shared collections to three parameter objects, one per recommendation list. The
 * already-bought filter follows ExibirAdquiridos, which starts from saved preferences and is
 * written back after each refresh, so AtualizaAsync must run again before a change to that flag
 * takes effect.
 */
using PropertyChanged;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados.MaisPopulares;
using Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados.MaiorSatisfacao;
using Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados.NovosProdutos;
using ValraRen.Storages;
using ValraRen.Services;

namespace Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados
{
    public class RecomendacoesVM : INotifyPropertyChanged
    {
        private const int QUANTIDADE_LISTAS = 30;

        /// <summary>
        /// Sales of other clients who live in the selected client's state; filled by AtualizaAsync
        /// and null until it first runs.
        /// </summary>
        private List<Venda> _vendasEstado;

        /// <summary>
        /// Sale items belonging to _vendasEstado; when ExibirAdquiridos is false, products the
        /// client already bought are left out.
        /// </summary>
        private List<VendaProduto> _vendasProdutosEstado;

        /// <summary>
        /// Distinct product IDs taken from every sale of the selected client.
        /// </summary>
        private int[] _produtosComprados;

        private Database _virtualDatabase;

        private bool _iniciado;

        public Database VirtualDatabase => _virtualDatabase;

        /// <summary>
        /// Each instance gets its own freshly generated GUID string.
        /// </summary>
        public string GuidRadio { get; init; }

        public bool TelaAlta { get; set; }

        public decimal ValorMaximo { get; private set; }

        public ColunaTotal NomeHeader { get; private set; }

        public ColunaTotal ValorHeader { get; private set; }

        public ColunaTotal PercentualHeader { get; private set; }

        public ColunaTotal UltimaCompraHeader { get; private set; }

        public bool PossuiPermissaoValores { get; private set; }

        public Cliente Cliente { get; private set; }

        public bool ExibirAdquiridos { get; set; }

        public MaisPopularesParams MaisPopulares { get; private set; }

        public MaiorSatisfacaoParams MaiorSatisfacao { get; private set; }

        public NovosProdutosParams NovosProdutos { get; private set; }

        public event PropertyChangedEventHandler? PropertyChanged;

        public RecomendacoesVM()
        {
            GuidRadio = Guid.NewGuid().ToString();
            // Values may be shown when no user is set in the session or when the user has
            // PermiteVisualizarValor.
            PossuiPermissaoValores = SessionSettings.Usuario == null || SessionSettings.Usuario.PermiteVisualizarValor;
            ExibirAdquiridos = Preferencias.GetPreferencias().Cliente_ProdutosRecomendados_ExibirProdutosJaAdquiridos;
        }

        public async Task AtualizaAsync(Database virtualDatabase, Cliente clienteSelecionado)
        {
            Cliente = clienteSelecionado;
            _virtualDatabase = virtualDatabase;

            // The queries run on a thread pool thread; the fields are assigned there and are read
            // only after the await completes.
            await Task.Run(() =>
            {
                _produtosComprados = (from a in (from venda in virtualDatabase.TodasVendas
                                                 join vendaProduto in virtualDatabase.TodasVendasProduto on venda.ID equals vendaProduto.VendaID
                                                 select new { venda, vendaProduto })
                                      where a.venda.ClienteID == clienteSelecionado.ID
                                      select a.vendaProduto.ProdutoID).Distinct().ToArray();
                // First throws when the client's CidadeID matches no city, so the whole refresh
                // fails in that case.
                var estado = virtualDatabase.TodasCidades.First(x => x.ID == clienteSelecionado.CidadeID).EstadoID;
                _vendasEstado = (from venda in virtualDatabase.TodasVendas
                                 join cliente in virtualDatabase.TodosClientes on venda.ClienteID equals cliente.ID
                                 join cidade in virtualDatabase.TodasCidades on cliente.CidadeID equals cidade.ID
                                 where cliente.ID != clienteSelecionado.ID && cidade.EstadoID == estado
                                 select venda).ToList<Venda>();
                // Example: the client bought products 5 and 7, and a neighbour's sale has items 5
                // and 9; only item 9 is kept unless ExibirAdquiridos is true.
                _vendasProdutosEstado = (from venda in _vendasEstado
                                         join vendaProduto in virtualDatabase.TodasVendasProduto.Where(x => ExibirAdquiridos || !_produtosComprados.Contains(x.ProdutoID)) on venda.ID equals vendaProduto.VendaID
                                         select vendaProduto).ToList<VendaProduto>();
            });

            // Reads the fields filled by the worker step and also Cliente, so it must come after
            // the await.
            CarregaTabelas();

            SalvaPreferencias();

            _iniciado = true;
        }

        private void SalvaPreferencias()
        {
            Preferencias.GetPreferencias().Cliente_ProdutosRecomendados_ExibirProdutosJaAdquiridos = ExibirAdquiridos;
        }

        /// <summary>
        /// Replaces the three parameter objects instead of changing them, so each refresh yields
        /// new instances; all three receive the same collections, flag and client name.
        /// </summary>
        private void CarregaTabelas()
        {
            LoadMaisVendidos();
            LoadMaiorSatisfacao();
            LoadNovosProdutos();

            void LoadMaisVendidos()
            {
                MaisPopulares = new MaisPopularesParams
                {
                    VirtualDatabase = _virtualDatabase,
                    VendasEstado = _vendasEstado,
                    VendasProdutosEstado = _vendasProdutosEstado,
                    ProdutosComprados = _produtosComprados,
                    ExibirAdquiridos = ExibirAdquiridos,
                    NomeCliente = Cliente.Nome
                };
            }

            void LoadMaiorSatisfacao()
            {
                MaiorSatisfacao = new MaiorSatisfacaoParams()
                {
                    VirtualDatabase = _virtualDatabase,
                    VendasEstado = _vendasEstado,
                    VendasProdutosEstado = _vendasProdutosEstado,
                    ProdutosComprados = _produtosComprados,
                    ExibirAdquiridos = ExibirAdquiridos,
                    NomeCliente = Cliente.Nome
                };
            }

            void LoadNovosProdutos()
            {
                NovosProdutos = new NovosProdutosParams()
                {
                    VirtualDatabase = _virtualDatabase,
                    VendasEstado = _vendasEstado,
                    VendasProdutosEstado = _vendasProdutosEstado,
                    ProdutosComprados = _produtosComprados,
                    ExibirAdquiridos = ExibirAdquiridos,
                    NomeCliente = Cliente.Nome,
                };
            }
        }
    }
}

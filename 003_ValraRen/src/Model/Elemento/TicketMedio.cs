using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.VirtualDatabase.DataModel;
using System.Windows;
using System.Windows.Media;
using Cyreren.Services.Model;
using ValraRen.Views.Controls;
using Cyreren.Helpers.Datas;
using ValraRen.Services;


namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// The average value per order. Every figure is the sum of product-line values divided by the
    /// number of distinct orders.
    /// </summary>
    public class TicketMedio : IElemento, IElementoNumerico
    {
        private readonly Database _virtualDatabase;

        /// <summary>
        /// Tipo de elemento
        /// </summary>
        public eTipoSelecao TipoElemento => eTipoSelecao.TicketMedio;

        /// <summary>
        /// Tipo de elemento
        /// </summary>
        public eTipo? TipoBanco => null;

        /// <summary>
        /// Nome singular do elemento
        /// </summary>
        public string NomeSingular => "Ticket médio";

        /// <summary>
        /// Nome plural do elemento
        /// </summary>
        public string NomePlural => "Ticket médio";

        /// <summary>
        /// Sigla do elemento
        /// </summary>
        public string Sigla => "TM";

        /// <summary>
        /// Ícone do elemento
        /// </summary>
        public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeTicketMedio");

        /// <summary>
        /// Cor do elemento
        /// </summary>
        public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeTicketMedio");

        /// <summary>
        /// Se o elemento possui histórico
        /// </summary>
        public bool PermiteHistorico => true;

        /// <summary>
        /// Se o elemento permite filtro de clientes
        /// </summary>
        public bool PermiteFiltroDados => false;

        /// <summary>
        /// Formato do valor total do elemento
        /// </summary>
        public Func<double, string> FormatoTotal => valor => $"{valor:C}";

        /// <summary>
        /// Formato do valor da média do elemento
        /// </summary>
        public Func<double, string> FormatoMedia => valor => $"{valor:C}";

        /// <summary>
        /// tipo do elemento
        /// </summary>
        public Type Type => typeof(decimal);

        /// <summary>
        /// Tipo de coluna en ranking geral
        /// </summary>
        public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;

        /// <summary>
        /// Se o ranking do elemento é invertido
        /// </summary>
        public bool RankingInvertido => false;

        /// <summary>
        /// Categoria do elemento
        /// </summary>
        public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIVendas;

        /// <summary>
        /// Se o usuário possui acesso ao elemento
        /// </summary>
        public bool PossuiAcesso => _virtualDatabase.PossuiValor;

        /// <summary>
        /// Descrição do elemento
        /// </summary>
        public string Descricao => "Valor médio por pedido";

        /// <summary>
        /// The database is held for the life of the element. PossuiAcesso and every total without
        /// an explicit sale list read from it.
        /// </summary>
        public TicketMedio(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
        }

        /// <summary>
        /// Total do elemento
        /// </summary>
        public double GetTotal()
        {
            // CalculadoraKPI returns decimal, and the cast to double keeps the IElementoNumerico
            // contract. Type still reports decimal, so consumers reading the dictionaries get
            // decimal values.
            return (double)CalculadoraKPI.TicketMedio(_virtualDatabase);
        }

        /// <summary>
        /// Retorna o total do elemento entre um período de data
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Defaults to todasVendas = false. Callers that need every sale must use the
            // three-argument overload.
            return GetTotal(dataInicial, dataFinal, false);
        }
        /// <summary>
        /// Retorna o total do elemento entre um período de data
        /// </summary>
        public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
        {
            return (double)CalculadoraKPI.TicketMedio(_virtualDatabase, dataInicial, dataFinal, todasVendas);
        }

        /// <summary>
        /// Retorna o total do elemento entre a lista de vendas
        /// </summary>
        public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            // The total comes from the product lines while the count comes from the sale list. The
            // two lists are not joined here, so lines whose VendaID is not in vendas still add to
            // the total.
            decimal totalVendas = vendasProdutos.Sum(x => x.Valor);
            int countVendas = vendas.Count;

            // With no sales the count is zero. The result then depends on how
            // CalculadoraKPI.TicketMedio treats a zero count.
            return (double)CalculadoraKPI.TicketMedio(totalVendas, countVendas);
        }

        /// <summary>
        /// Total do elemento por entidade
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        /// <summary>
        /// The one-argument overload passes false for todasAsVendas. Every per-entity figure
        /// divides the line total by the distinct orders that have lines for that entity.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // The per-entity sum covers only that entity's lines, so the ticket reflects the
            // entity's share of each order. The same order can be counted under several entities.
            var totalPorEntidade = elemento
                .GetVendasProdutosPorEntidade(todasAsVendas)
                .Select(x =>
                {
                    var total = x.Value.Sum(vendaProduto => vendaProduto.Valor);
                    // Counts distinct VendaID values, because an order with several product lines
                    // has one row per line. Example: lines worth 30 and 70 on order 1 plus 50 on
                    // order 2 give total 150 over 2 orders, a ticket of 75, not 50.
                    var qtd = x.Value.Select(y => y.VendaID).Distinct().Count();

                    return new
                    {
                        x.Key,
                        ticketMedio = CalculadoraKPI.TicketMedio(total, qtd)
                    };
                })
                .ToDictionary(x => x.Key, x => (object)x.ticketMedio);

            return totalPorEntidade;
        }

        /// <summary>
        /// Total do elemento por entidade dentro de um período de data
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var totalPorEntidade = elemento
                .GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x =>
                {
                    var total = x.Value.Sum(vendaProduto => vendaProduto.Valor);
                    var qtd = x.Value.Select(y => y.VendaID).Distinct().Count();

                    return new
                    {
                        x.Key,
                        ticketMedio = CalculadoraKPI.TicketMedio(total, qtd)
                    };
                })
                .ToDictionary(x => x.Key, x => (object)x.ticketMedio);

            return totalPorEntidade;
        }

        /// <summary>
        /// Total do elemento por entidade dentro base de dados informada, com base no filtro
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var totalPorEntidade = elemento
                .GetVendasProdutosPorEntidade(vendas, vendasProdutos)
                .Select(x =>
                {
                    var total = x.Value.Sum(vendaProduto => vendaProduto.Valor);
                    var qtd = x.Value.Select(y => y.VendaID).Distinct().Count();

                    return new
                    {
                        x.Key,
                        ticketMedio = CalculadoraKPI.TicketMedio(total, qtd)
                    };
                })
                .ToDictionary(x => x.Key, x => (object)x.ticketMedio);

            return totalPorEntidade;
        }

        /// <summary>
        /// Total do elemento por período
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            // The inner join drops sales with no product lines and lines with no matching sale.
            // Each group holds only product lines, and its key is the period of the parent sale's
            // Emissao.
            var totalPorPeriodo = _virtualDatabase.Vendas
                .Join(_virtualDatabase.VendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => a.vendaProduto)
                .Select(g => new
                {
                    Periodo = g.Key,
                    ticketMedio = CalculadoraKPI.TicketMedio(g.Sum(x => x.Valor), g.Select(x => x.VendaID).Distinct().Count())
                }).ToDictionary(x => x.Periodo, x => (object)x.ticketMedio);

            return totalPorPeriodo;
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Reads the "ForaPeriodo" collections and filters by date here, so the range may fall
            // outside the period already loaded in Vendas. The bounds are inclusive at both ends,
            // since Emissao is compared with >= and <=.
            var totalPorPeriodo = _virtualDatabase.VendasForaPeriodo
                .Join(_virtualDatabase.VendasProdutoForaPeriodo, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => a.vendaProduto)
                .Select(g => new
                {
                    Periodo = g.Key,
                    ticketMedio = CalculadoraKPI.TicketMedio(g.Sum(x => x.Valor), g.Select(x => x.VendaID).Distinct().Count())
                }).ToDictionary(x => x.Periodo, x => (object)x.ticketMedio);

            return totalPorPeriodo;
        }

        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            var totalPorPeriodo = vendas
                .Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                .GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => a.vendaProduto)
                .Select(g => new
                {
                    Periodo = g.Key,
                    ticketMedio = CalculadoraKPI.TicketMedio(g.Sum(x => x.Valor), g.Select(x => x.VendaID).Distinct().Count())
                }).ToDictionary(x => x.Periodo, x => (object)x.ticketMedio);

            return totalPorPeriodo;
        }

        /// <summary>
        /// Retorna a descrição do elemento
        /// </summary>
        public string GetAjudaTotal(double total)
        {
            // Uses FormatoTotal, so the amount is shown as currency in the current culture.
            return $"Cada pedido realizado no período teve um valor médio de {FormatoTotal(total)}.";
        }

        /// <summary>
        /// Retorna a descrição do elemento
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            // Returns an empty string, so no help text is shown for the per-period average.
            return "";
        }

        /// <summary>
        /// Retorna a descrição do elemento
        /// </summary>
        public string GetAjudaMediaPorCliente(double total)
        {
            return "";
        }
    }
}

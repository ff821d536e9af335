using ValraRen.Helpers.Extensions;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using ValraRen.Views.Controls.PopupSelecao;
using Cliente = ValraRen.Model.Elemento.Cliente;

namespace ValraRen.Services
{
    /// <summary>
    /// Classe estática utilizada para calcular cards, kpis, totais, 
    /// a partir da virtual database gerada através do arquivo Cyreren
    /// e dos parâmetros de configuração
    /// </summary>
    public static partial class CalculadoraKPI
    {
        /// <summary>
        /// Calcula o valor médio de cada venda gerada
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <returns>Ticket médio</returns>
        public static decimal TicketMedio(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var quantidadePedidos = virtualDatabase.Vendas.Count();

            if (quantidadePedidos == 0) return decimal.Zero;

            // Sums item values and divides by the number of sales, not by items. For example, 3
            // sales whose items total 600 give 200.
            var valorMedio = virtualDatabase.VendasProduto.Sum(vp => vp.Valor) / quantidadePedidos;

            return valorMedio;
        }

        /// <summary>
        /// Calcula o valor médio de cada venda gerada ao longo de um período
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="dataInicial">Data inicial do período</param>
        /// <param name="dataFinal">Data final do período</param>
        /// <returns>Ticket médio</returns>
        public static decimal TicketMedio(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal)
        {
            return TicketMedio(virtualDatabase, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Calcula o ticket médio
        /// </summary>
        /// <param name="valorTotal">Valor total das vendas</param>
        /// <param name="pedidos">Quantidade de pedidos</param>
        /// <returns></returns>
        public static decimal TicketMedio(decimal valorTotal, int pedidos)
        {
            // A zero order count returns 0 rather than throwing.
            if (pedidos != 0)
                return valorTotal / Convert.ToDecimal(pedidos);
            else
                return decimal.Zero;
        }

        /// <summary>
        /// Calcula a quantidade de média de dias que o elemento levou entre a primeira venda e a última venda
        /// </summary>
        /// <param name="elemento">Tipo do elemento que será calculada</param>
        /// <param name="dataInicial">Data inicial do período de vendas</param>
        /// <param name="dataFinal">Data final do período de vendas</param>
        public static double GetTempoDeVida(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Gives one first-to-last span in days per entity, then averages the spans. Average
            // throws when no entity has sales in the period.
            var query = from x in elemento.GetVendasPorEntidade(dataInicial, dataFinal)
                        let dias = x.Value.Min(a => a.Emissao).DiasAte(x.Value.Max(y => y.Emissao))
                        select dias;

            return query.Average(dias => dias);
        }

        /// <summary>
        /// Calcula a quantidade média de skus por pedido
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <returns></returns>
        public static double SKUsPorPedido(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var quantidadePedidos = virtualDatabase.Vendas.Count();

            if (quantidadePedidos == 0)
                return 0;

            return Convert.ToDouble(virtualDatabase.VendasProduto.Count()) / quantidadePedidos;
        }
        
        /// <summary>
        /// Calcula a quantidade média de skus por pedido
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="pedidos">Quantidade de pedidos</param>
        /// <returns></returns>
        public static double SKUsPorPedido(Database virtualDatabase, int pedidos)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            if (pedidos == 0)
                return 0;

            return Convert.ToDouble(virtualDatabase.VendasProduto.Count()) / pedidos;
        }

        /// <summary>
        /// Calcula a quantidade média de skus por pedido
        /// </summary>
        /// <param name="vendasProdutos">Itens de pedido</param>
        /// <returns></returns>
        public static double SKUsPorPedido(IEnumerable<VendaProduto> vendasProdutos)
        {
            // alguns grupos podem não ter filtro por sku
            // quantidade de skus é a quantidade de itens de pedidos
            var quantidadeSkus = vendasProdutos.Count();

            // alguns grupos podem não ter filtro por venda
            // quantidade de pedidos é a quantidade de itens de pedidos únicos
            var quantidadePedidos = vendasProdutos.Select(x => x.VendaID).Distinct().Count();

            if (quantidadePedidos == 0) return 0;

            return Convert.ToDouble(quantidadeSkus) / quantidadePedidos;
        }

        /// <summary>
        /// Calcula o valor médio de cada produto gerada
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <returns>Preço médio</returns>
        public static decimal PrecoMedio(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentNullException(nameof(virtualDatabase));
            }

            var quantidade = virtualDatabase.VendasProduto.Sum(s => s.Quantidade);

            if (quantidade == 0)
                return decimal.Zero;

            // Divides by units sold, not by item lines. For example, 300 over 2 lines holding 3
            // units gives 100.
            var valorMedio = virtualDatabase.VendasProduto.Sum(vp => vp.Valor) / (decimal)quantidade;

            return valorMedio;
        }

        /// <summary>
        /// Calcula o valor médio de cada item de pedido gerado ao longo de um/do período
        /// selecionado
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="dataInicial">Data inicial do período</param>
        /// <param name="dataFinal">Data final do período</param>
        /// <returns>Preço médio</returns>
        public static decimal PrecoMedio(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal)
        {
            return PrecoMedio(virtualDatabase, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Calcula o preço médio
        /// </summary>
        /// <param name="quantidadeTotal">Quantidade total de itens de pedido</param>
        /// <param name="valorTotal">Valor total de venda</param>
        /// <returns></returns>
        public static decimal PrecoMedio(double quantidadeTotal, decimal valorTotal)
        {
            // A zero quantity returns 0.
            if (quantidadeTotal != 0)
                return valorTotal / Convert.ToDecimal(quantidadeTotal);
            else
                return 0;
        }

        /// <summary>
        /// Calcula a quantidade média de itens de pedidos de um conjunto de vendas
        /// </summary>
        /// <param name="vendasProdutos">Itens de pedido</param>
        /// <returns></returns>
        public static double QuantidadeMediaPorPedido(IEnumerable<VendaProduto> vendasProdutos)
        {
            // alguns grupos podem não ter filtro por venda
            // quantidade de pedidos é a quantidade de itens de pedidos únicos
            var quantidadePedidos = vendasProdutos.Select(x => x.VendaID).Distinct().Count();

            if (quantidadePedidos == 0) return 0;

            return Convert.ToDouble(vendasProdutos.Sum(x => x.Quantidade)) / quantidadePedidos;
        }

        /// <summary>
        /// Calcula a quantidade média de itens de pedidos
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        public static double QuantidadeMediaPorPedido(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            // Orders are counted as distinct VendaID values among the items, so sales with no
            // items are not counted.
            var quantidadePedidos = virtualDatabase.VendasProduto.Select(x => x.VendaID).Distinct().Count();

            return Convert.ToDouble(virtualDatabase.VendasProduto.Sum(x => x.Quantidade)) / quantidadePedidos;
        }

        /// <summary>
        /// Calcula a quantidade média de itens de pedidos ao longo do período
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="dataInicial">Data inicial do faturamento</param>
        /// <param name="dataFinal">Data final do faturamento</param>
        public static double QuantidadeMediaPorPedido(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal)
        {
            return QuantidadeMediaPorPedido(virtualDatabase, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Calcula a quantidade média de itens de pedidos ao longo do período
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="dataInicial">Data inicial do faturamento</param>
        /// <param name="dataFinal">Data final do faturamento</param>
        /// <param name="todasVendas">Flag para determinar se a query deve usar toda a data, dentro ou fora do período selecionado</param>
        public static double QuantidadeMediaPorPedido(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase);

            var faturamento = new Pedido(virtualDatabase).GetTotal(dataInicial, dataFinal, todasVendas);

            // Both totals are taken over the same period and todasVendas choice, so the ratio is
            // units per order.
            return new Quantidade(virtualDatabase)
                .GetTotal(dataInicial, dataFinal, todasVendas) / faturamento;
        }

        /// <summary>
        /// Calcula o preço médio
        /// </summary>
        /// <param name="vendasProduto">Itens de pedido</param>
        /// <returns>Preço médio</returns>
        public static decimal PrecoMedio(IEnumerable<VendaProduto> vendasProduto)
        {
            var quantidade = vendasProduto.Sum(s => s.Quantidade);

            if (quantidade == 0)
                return decimal.Zero;

            // Price per unit: the value sum is divided by the Quantidade sum.
            var precoMedio = vendasProduto.Sum(vp => vp.Valor) / (decimal)quantidade;

            return precoMedio;
        }

        /// <summary>
        /// Calcula a quantidade de dias distintos com venda
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <returns>Quantidade de dias com venda</returns>
        public static int DiasComVenda(Database virtualDatabase)
        {
            if(virtualDatabase is not null)
                return virtualDatabase.Vendas.Select(v => v.Emissao).Distinct().Count();

            throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
        }

        /// <summary>
        /// Calcula o valor médio por dia a partir de todos os itens de venda, independendo se houve
        /// ou não venda
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <returns>Valor médio por dia</returns>
        public static decimal ValorMedioPorDia(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            // Counts distinct emission dates, so several sales on one day count as one day.
            var diasComVendas = DiasComVenda(virtualDatabase);

            if (diasComVendas != 0)
                return virtualDatabase.VendasProduto.Sum(vp => vp.Valor) / diasComVendas;

            return decimal.Zero;
        }

        /// <summary>
        /// Calcula o valor médio por dia a partir de todos os itens de venda, independendo se houve
        /// ou não venda
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="diasComVendas">Quantidade de dias com venda</param>
        /// <returns>Valor médio por dia</returns>
        public static decimal ValorMedioPorDia(Database virtualDatabase, int diasComVendas)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            if (diasComVendas != 0)
                return virtualDatabase.VendasProduto.Sum(vp => vp.Valor) / diasComVendas;

            return decimal.Zero;
        }

        /// <summary>
        /// Calcula o valor médio por dia da semana (dias úteis)
        /// </summary>
        /// <param name="virtualDatabase">Database do arquivo original</param>
        /// <returns></returns>
        public static decimal ValorMedioPorDiaDaSemana(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var valorTotal = virtualDatabase.VendasProduto.Sum(vp => vp.Valor);

            // Divides by working days between the first and last sale, counting days with no sales
            // too.
            var diasUteis = GetPeriodoDeVendasEmDiasUteis(virtualDatabase);

            if (diasUteis != 0)
                return valorTotal / diasUteis;

            return decimal.Zero;
        }

        /// <summary>
        /// Calcula o valor médio por dia da semana (dias úteis)
        /// </summary>
        /// <param name="vendasProdutos">Itens de venda</param>
        /// <param name="vendas">Vendas</param>
        /// <returns></returns>
        public static decimal ValorMedioPorDiaDaSemana(IEnumerable<VendaProduto> vendasProdutos, IEnumerable<Venda> vendas)
        {
            // Both sequences must be non-empty before taking Min/Max of the emission dates.
            if (!vendas.Any() || !vendasProdutos.Any()) return 0;

            var diasUteis = GetPeriodoDeVendasEmDiasUteis(vendas);

            if (diasUteis == 0)
                return decimal.Zero;

            return vendasProdutos.Sum(vp => vp.Valor) / diasUteis;
        }

        /// <summary>
        /// Calcula o valor médio por dia da semana (dias úteis)
        /// </summary>
        /// <param name="virtualDatabase">Database do arquivo original</param>
        /// <param name="valorTotal">Valor total das vendas</param>
        /// <returns></returns>
        public static decimal ValorMedioPorDiaDaSemana(Database virtualDatabase, decimal valorTotal)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var diasUteis = GetPeriodoDeVendasEmDiasUteis(virtualDatabase);

            if (diasUteis != 0)
                return valorTotal / diasUteis;

            return decimal.Zero;
        }

        /// <summary>
        /// Obtém a média por dia da semana (dias úteis)
        /// </summary>
        /// <param name="primeiroDia">Primeiro dia do calendário</param>
        /// <param name="ultimoDia">Último dia do calendário</param>
        /// <param name="valorTotal">Valor total das vendas</param>
        public static decimal ValorMedioPorDiaDaSemana(DateOnly primeiroDia, DateOnly ultimoDia, decimal valorTotal)
        {
            var diasUteis = primeiroDia.DiasUteisAte(ultimoDia);

            if (diasUteis != 0)
                return valorTotal / diasUteis;

            return 0;
        }

        /// <summary>
        /// Obtém a média por dia
        /// </summary>
        /// <param name="primeiroDia">Primeiro dia do calendário</param>
        /// <param name="ultimoDia">Último dia do calendário</param>
        /// <param name="quantidade">Quantidade de itens de pedido</param>
        public static decimal QuantidadeMediaPorDia(DateOnly primeiroDia, DateOnly ultimoDia, int quantidade)
        {
            // Uses DiasAte over all calendar days, not working days, despite the variable name.
            var diasUteis = primeiroDia.DiasAte(ultimoDia);

            // quantidade is converted to decimal before dividing, so the fraction is kept.
            // For example, 10 / 4 gives 2.5.
            if (diasUteis != 0)
                return Convert.ToDecimal(quantidade) / diasUteis;

            return 0;
        }

        /// <summary>
        /// Obtém a quantidade de dias de apontamento por dias úteis
        /// </summary>
        /// <param name="virtualDatabase">Database do arquivo original</param>
        private static int GetPeriodoDeVendasEmDiasUteis(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            // An empty database returns 0 before Min/Max is reached.
            if (!virtualDatabase.Vendas.Any())
                return 0;

            var primeiroDia = virtualDatabase.Vendas.Min(v => v.Emissao);
            var ultimoDia = virtualDatabase.Vendas.Max(v => v.Emissao);

            var diasUteis = primeiroDia.DiasUteisAte(ultimoDia);

            return diasUteis;
        }

        /// <summary>
        /// Obtém a quantidade de dias de apontamento por dias úteis
        /// </summary>
        /// <param name="vendas">Vendas do arquivo original</param>
        private static int GetPeriodoDeVendasEmDiasUteis(IEnumerable<Venda> vendas)
        {
            // Min and Max throw on an empty sequence, so callers must pass at least one sale.
            var primeiroDia = vendas.Min(v => v.Emissao);
            var ultimoDia = vendas.Max(v => v.Emissao);

            var diasUteis = primeiroDia.DiasUteisAte(ultimoDia);

            return diasUteis;
        }

        /// <summary>
        /// Calcula o valor médio de faturamento por mês
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <returns>Valor médio de faturamento por mês</returns>
        public static decimal ValorMedioPorMes(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            // Min and Max need at least one sale in Vendas.
            var primeiroDia = virtualDatabase.Vendas.Min(v => v.Emissao);
            var ultimoDia = virtualDatabase.Vendas.Max(v => v.Emissao);

            // quantidade de dias do período de venda
            var quantidadeDias = primeiroDia.DiasAte(ultimoDia);

            if (quantidadeDias == 0)
                return decimal.Zero;

            var valorTotal = virtualDatabase.VendasProduto.Sum(vp => vp.Valor);

            // Normalises the total to a 30-day month. Spans of 30 days or less return the whole
            // total. For example, 9000 over 90 days gives 9000 * 30 / 90 = 3000.
            if (quantidadeDias > 30)
                return valorTotal * 30 / quantidadeDias;

            return valorTotal;
        }

        /// <summary>
        /// Calcula o valor médio de faturamento por mês
        /// </summary>
        /// <param name="valorTotal">Valor total de faturamento</param>
        /// <param name="dataInicial">Data inicial do faturamento</param>
        /// <param name="dataFinal">Data final do faturamento</param>
        /// <returns>Valor médio de faturamento</returns>
        public static decimal ValorMedioPorMes(decimal valorTotal, DateOnly dataInicial, DateOnly dataFinal)
        {
            if (valorTotal == decimal.Zero)
                return decimal.Zero;

            var quantidadeDias = dataInicial.DiasAte(dataFinal);

            if (quantidadeDias != 0)
                return quantidadeDias > 30
                    ? (valorTotal * 30) / quantidadeDias
                    : valorTotal;

            return 0;
        }

        /// <summary>
        /// Obtém a média de um valor de acordo com a quantidade de meses
        /// </summary>
        public static decimal MediaPorMes(decimal valorTotal, Database virtualDatabase)
            => Convert.ToDecimal(MediaPorMes(Convert.ToDouble(valorTotal), virtualDatabase));


        /// <summary>
        /// Obtém a média de um valor de acordo com a quantidade de meses
        /// </summary>
        public static double MediaPorMes(double valorTotal, Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var primeiroDia = virtualDatabase.Vendas.Min(v => v.Emissao);
            var ultimoDia = virtualDatabase.Vendas.Max(v => v.Emissao);

            return MediaPorMes(valorTotal, primeiroDia, ultimoDia);
        }

        /// <summary>
        /// Obtém a média de um valor de acordo com a quantidade de meses
        /// </summary>
        public static decimal MediaPorMes(decimal valorTotal, DateOnly dataPrimeiraVenda, DateOnly dataUltimaVenda)
            => Convert.ToDecimal(MediaPorMes(Convert.ToDouble(valorTotal), dataPrimeiraVenda, dataUltimaVenda));


        /// <summary>
        /// Obtém a média de um valor de acordo com a quantidade de meses
        /// </summary>
        public static double MediaPorMes(double valorTotal, DateOnly dataPrimeiraVenda, DateOnly dataUltimaVenda)
        {
            // quantidade de dias do período de venda
            var quantidadeDias = dataPrimeiraVenda.DiasAte(dataUltimaVenda);

            // Same 30-day normalisation, on double. A zero-day span returns 0, not the total.
            if (quantidadeDias != 0)
                return quantidadeDias > 30
                    ? valorTotal * 30 / quantidadeDias
                    : valorTotal;
            return 0;
        }

        /// <summary>
        /// Obtém a média de um valor de acordo com a quantidade de anos
        /// </summary>
        public static double MediaPorAno(double valorTotal, Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var primeiroDia = virtualDatabase.Vendas.Min(v => v.Emissao);
            var ultimoDia = virtualDatabase.Vendas.Max(v => v.Emissao);

            var quantidadeDias = primeiroDia.DiasAte(ultimoDia);
            // A zero-day span returns 0, while up to 365 days returns valorTotal unchanged.
            if (quantidadeDias != 0)
                return quantidadeDias > 365
                    ? valorTotal * 365 / quantidadeDias
                    : valorTotal;
            return 0;
        }

        /// <summary>
        /// Calcula o valor médio de faturamento por ano (todos os pedidos)
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <returns>Valor médio de faturamento por ano</returns>
        public static decimal ValorMedioPorAno(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var primeiroDia = virtualDatabase.Vendas.Min(v => v.Emissao);
            var ultimoDia = virtualDatabase.Vendas.Max(v => v.Emissao);

            // quantidade de dias do período de venda
            var quantidadeDias = primeiroDia.DiasAte(ultimoDia);

            if (quantidadeDias == 0)
                return decimal.Zero;

            var valorTotal = virtualDatabase.VendasProduto.Sum(vp => vp.Valor);

            // Normalises to a 365-day year, and spans up to 365 days return the whole total. For
            // example, 20000 over 730 days gives 10000.
            if (quantidadeDias > 365)
                return valorTotal * 365 / quantidadeDias;

            return valorTotal;
        }

        public static double PedidosPorAno(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var primeiroDia = virtualDatabase.Vendas.Min(v => v.Emissao);
            var ultimoDia = virtualDatabase.Vendas.Max(v => v.Emissao);

            // quantidade de dias do período de venda
            var quantidadeDias = primeiroDia.DiasAte(ultimoDia);

            if (quantidadeDias == 0)
                return 0;

            var pedidos = virtualDatabase.Vendas.Count();

            // Scales the order count to 365 days. For example, 1460 orders over 730 days gives
            // 730.
            if (quantidadeDias > 365)
                return pedidos * 365d / quantidadeDias;

            return pedidos;
        }

        /// <summary>
        /// Calcula o valor médio de pedidos por mês (todos os pedidos)
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <returns>Valor médio de faturamento por mês</returns>
        public static double PedidosPorMes(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var primeiroDia = virtualDatabase.Vendas.Min(v => v.Emissao);
            var ultimoDia = virtualDatabase.Vendas.Max(v => v.Emissao);

            // quantidade de dias do período de venda
            var quantidadeDias = primeiroDia.DiasAte(ultimoDia);

            if (quantidadeDias == 0)
                return 0;

            var pedidos = virtualDatabase.Vendas.Count();

            // For example, 120 orders over 90 days gives 40 per 30-day month.
            if (quantidadeDias > 30)
                return pedidos * 30d / quantidadeDias;

            return pedidos;
        }

        /// <summary>
        /// Calcula o valor médio de pedidos por mês
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="dataInicial">Data inicial do faturamento</param>
        /// <param name="dataFinal">Data final do faturamento</param>
        /// <param name="todasAsVendas">Flag para determinar se a query vai considerar as vendas
        /// do período filtrado ou todas as vendas</param>
        public static double PedidosPorMes(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

            var quantidadeDias = dataInicial.DiasAte(dataFinal);

            if (quantidadeDias == 0)
                return 0;

            // The order total, not the revenue value, is scaled to a 30-day month over the
            // selected span.
            var faturamento = new Pedido(virtualDatabase).GetTotal(dataInicial, dataFinal, todasAsVendas);

            if (quantidadeDias > 30)
                return faturamento * 30 / quantidadeDias;

            return faturamento;
        }

        /// <summary>
        /// Calcula o valor médio de pedidos por mês
        /// </summary>
        /// <param name="vendas">Vendas</param>
        public static double PedidosPorMes(IEnumerable<Venda> vendas)
        {
            ArgumentNullException.ThrowIfNull(vendas, nameof(vendas));

            var primeiroDia = vendas.Min(x => x.Emissao);
            var ultimoDia = vendas.Max(x => x.Emissao);

            // quantidade de dias do período de venda
            var quantidadeDias = primeiroDia.DiasAte(ultimoDia);

            if (quantidadeDias == 0)
                return 0;

            var pedidos = vendas.Count();

            // A zero count cannot occur here once Min has succeeded, since Min needs at least one
            // sale.
            if (pedidos == 0)
                return 0;

            if (quantidadeDias > 30)
                return pedidos * 30d / quantidadeDias;

            return pedidos;
        }

        /// <summary>
        /// Calcula o valor médio de clientes com compras por mês
        /// </summary>
        /// <param name="vendas">Vendas</param>
        public static int ClientesPorMes(IEnumerable<Venda> vendas)
        {
            ArgumentNullException.ThrowIfNull(vendas, nameof(vendas));

            var primeiroDia = vendas.Min(x => x.Emissao);
            var ultimoDia = vendas.Max(x => x.Emissao);

            // quantidade de dias do período de venda
            var quantidadeDias = primeiroDia.DiasAte(ultimoDia);

            if (quantidadeDias == 0)
                return 0;

            var clientes = vendas.Select(x => x.ClienteID).Distinct().Count();

            if (clientes == 0)
                return 0;

            // Integer division truncates. For example, 50 clients over 90 days gives 1500 / 90 =
            // 16.
            if (quantidadeDias > 30)
                return clientes * 30 / quantidadeDias;

            return clientes;
        }

        /// <summary>
        /// Obtém o valor médio de faturamento por mês
        /// </summary>
        /// <param name="vendasProdutos">Itens de venda</param>
        /// <param name="vendas">Vendas</param>
        public static decimal ValorMedioPorMes(IEnumerable<VendaProduto> vendasProdutos, IEnumerable<Venda> vendas)
        {
            if (vendasProdutos == null)
            {
                throw new ArgumentNullException("VendasProdutos obrigatório");
            }

            if (vendas == null)
            {
                throw new ArgumentNullException("Vendas obrigatórias");
            }

            if (!vendasProdutos.Any() || !vendas.Any())
                return 0;

            var primeiroDia = vendas.Min(v => v.Emissao);
            var ultimoDia = vendas.Max(v => v.Emissao);

            // quantidade de dias do período de venda
            var quantidadeDias = primeiroDia.DiasAte(ultimoDia);

            if (quantidadeDias == 0)
                return decimal.Zero;

            var valorTotal = vendasProdutos.Sum(vp => vp.Valor);

            if (quantidadeDias > 30)
                return valorTotal * 30 / quantidadeDias;

            return valorTotal;
        }

        public static float Margem(decimal valor, decimal rentabilidade)
        {
            // Margin as a fraction of sales value: rentabilidade 25 on valor 100 gives 0.25. A
            // zero value gives 0.
            return (float)(valor == decimal.Zero ? decimal.Zero : rentabilidade / valor);
        }

        /// <summary>
        /// Obtém a margem de lucro
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        public static float Margem(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var valor = virtualDatabase.VendasProduto.Sum(v => v.Valor);
            var rentabilidade = virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade);

            // Same fraction over every item of the database: total Rentabilidade divided by total
            // Valor.
            return Convert.ToSingle(valor == decimal.Zero ? 0 : rentabilidade / valor);
        }

        /// <summary>
        /// Obtém a margem de lucro
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="dataInicial">Data inicial das vendas que deve ser considerada</param>
        /// <param name="dataFinal">Data final das vendas que devem ser consideradas</param>
        public static float Margem(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal)
        {
            return Margem(virtualDatabase, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Obtém a quantidade de pedidos por dia da semana
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="diasComVendas">Quantidade de dias com vendas</param>
        public static double PedidosPorDiaDaSemana(Database virtualDatabase, int diasComVendas)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

            if (diasComVendas != 0)
            {
                // Divides by the days-with-sales count the caller passes in, not by working days.
                return Convert.ToDouble(virtualDatabase.Vendas.Count()) / diasComVendas;
            }

            return 0;
        }

        /// <summary>
        /// Obtém a quantidade de pedidos por dia da semana
        /// </summary>
        /// <param name="vendas">Vendas</param>
        public static double PedidosPorDiaDaSemana(IEnumerable<Venda> vendas)
        {
            // Orders are divided by working days between the first and last sale.
            var diasUteis = GetPeriodoDeVendasEmDiasUteis(vendas);

            if (diasUteis != 0)
                return Convert.ToDouble(vendas.Count()) / diasUteis;

            return 0;
        }

        /// <summary>
        /// Obtém a quantidade de pedidos por dia da semana
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        public static double PedidosPorDiaDaSemana(Database virtualDatabase)
        {
            var vendas = virtualDatabase.Vendas;

            var diasUteis = GetPeriodoDeVendasEmDiasUteis(vendas);

            if (diasUteis != 0)
                return Convert.ToDouble(vendas.Count()) / diasUteis;

            return 0;
        }

        /// <summary>
        /// Obtém a quantidade de pedidos por dia da semana
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="dataInicial">Data inicial das vendas que deve ser considerada</param>
        /// <param name="dataFinal">Data final das vendas que devem ser consideradas</param>
        public static double PedidosPorDiaDaSemana(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal)
        {
            return PedidosPorDiaDaSemana(virtualDatabase, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Obtém a quantidade de pedidos por dia da semana
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="dataInicial">Data inicial das vendas que deve ser considerada</param>
        /// <param name="dataFinal">Data final das vendas que devem ser consideradas</param>
        /// <param name="todasAsVendas">Flag para determinar se a query vai considerar as vendas
        /// do período filtrado ou todas as vendas</param>
        public static double PedidosPorDiaDaSemana(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal,
            bool todasAsVendas)
        {
            // false selects VendasForaPeriodo and true selects TodasVendas. Both are then limited
            // to emissions between the two dates inclusive.
            var vendasRecuperadas = todasAsVendas ? virtualDatabase.TodasVendas : virtualDatabase.VendasForaPeriodo;

            var vendasFiltradas = vendasRecuperadas.Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal);

            if (!vendasFiltradas.Any()) return 0;

            // The filtered sequence must hold at least one sale, because the working-day span
            // takes its Min and Max.
            var diasUteis = GetPeriodoDeVendasEmDiasUteis(vendasFiltradas);

            if (diasUteis != 0)
                return Convert.ToDouble(vendasFiltradas.Count()) / diasUteis;

            return 0;
        }

        /// <summary>
        /// Obtém a frequencia média de compra em dias
        /// </summary>
        /// <param name="vendas">Vendas</param>
        public static double FrequenciaCompraEmDias(IEnumerable<Venda> vendas)
        {
            if (vendas == null || !vendas.Any())
                return 0;

            var primeiraCompra = vendas.Min(v => v.Emissao);

            // Whole days between the first and last emission of any client.
            var quantidadeDias = vendas.Max(v => v.Emissao).Subtract(primeiraCompra).Days;

            if (quantidadeDias == 0)
                return 0;

            // Groups sales by client and emission day, so several orders from the same client on
            // one day count once. Subtracting 1 turns purchase days into gaps between them. For
            // example, a 30-day span with 4 client-days gives 3 gaps, so 30 / 3 = 10 days.
            var diasComCompras = vendas.GroupBy(v => new {v.ClienteID, v.Emissao}).Select(g => "").Count() - 1;

            if (diasComCompras != 0)
                return Convert.ToDouble(quantidadeDias) / diasComCompras;

            return 0;
        }

        /// <summary>
        /// Obtém a frequencia média de compra em dias com as vendas fora do período reduzido
        /// </summary>
        /// <param name="vendas">Vendas</param>
        /// <param name="primeiraVenda">Data da primeira venda</param>
        /// <param name="ultimaVenda">Data da última venda</param>
        public static double FrequenciaCompraEmDias(IEnumerable<Venda> vendas, DateOnly primeiraVenda,
            DateOnly ultimaVenda)
        {
            // The span comes from the given dates, not from the sales.
            var quantidadeDias = ultimaVenda.Subtract(primeiraVenda).Days;

            if (quantidadeDias == 0)
                return 0;

            var diasComCompras = vendas.GroupBy(v => new {v.ClienteID, v.Emissao}).Select(g => "").Count() - 1;

            if (diasComCompras != 0)
                return Convert.ToDouble(quantidadeDias) / diasComCompras;

            return 0;
        }

        /// <summary>
        /// Obtém a frequencia média de compra em dias com as vendas fora do período reduzido
        /// </summary>
        /// <param name="diasComCompras">Quantidade de dias compras</param>
        /// <param name="primeiraVenda">Data da primeira venda</param>
        /// <param name="ultimaVenda">Data da última venda</param>
        public static double FrequenciaCompraEmDias(int diasComCompras, DateOnly primeiraVenda,
            DateOnly ultimaVenda)
        {
            var quantidadeDias = ultimaVenda.Subtract(primeiraVenda).Days;

            if (quantidadeDias == 0)
                return 0;

            // N purchase days have N - 1 gaps between them, so a single purchase day returns 0
            // here instead of dividing by zero. For example, 5 purchase days across 40 days gives
            // 40 / 4 = 10.
            if (diasComCompras != 1)
                return Convert.ToDouble(quantidadeDias) / (diasComCompras - 1);

            return 0;
        }

        public static double FrequenciaCompraEmDias(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            return FrequenciaCompraEmDias(virtualDatabase.Vendas);
        }

        /// <summary>
        /// Obtém a média da frequencia média de compra em dias por Cliente
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        public static double FrequenciaCompraMediaClientesEmDias(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            // Gives one average gap per client, then averages those across clients. Clients whose
            // first and last sale fall on the same day are dropped by dias > 0, which also keeps
            // the divisor Count() - 1 above zero. For example, a client buying on day 0 and day 30
            // with 4 orders gives 30 / 3 = 10.
            var frequencias = virtualDatabase.Vendas
                .GroupBy(venda => new {venda.ClienteID})
                .Select(g => new {g, primeiraVenda = g.Min(v => v.Emissao)})
                .Select(a => new {a, ultimaVenda = a.g.Max(v => v.Emissao)})
                .Select(a => new {a, dias = a.ultimaVenda.Subtract(a.a.primeiraVenda).Days})
                .Where(a => a.dias > 0)
                .Select(a => Convert.ToDouble(a.dias) / (a.a.a.g.Count() - 1));

            if (frequencias.Any())
                return frequencias.Average();

            return 0;
        }

        /// <summary>
        /// Obtém a média da frequencia média de compra em dias por Cliente
        /// </summary>
        /// <param name="dataInicial">Data incial do período</param>
        /// <param name="dataFinal">Data final do período</param>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        public static double FrequenciaCompraMediaClientesEmDias(Database virtualDatabase, DateOnly dataInicial,
            DateOnly dataFinal)
        {
            return FrequenciaCompraMediaClientesEmDias(virtualDatabase, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Obtém a média da frequencia média de compra em dias por Cliente
        /// </summary>
        /// <param name="dataInicial">Data incial do período</param>
        /// <param name="dataFinal">Data final do período</param>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="todasAsVendas">Flag para determinar se a query vai considerar as vendas
        /// do período filtrado ou todas as vendas</param>
        public static double FrequenciaCompraMediaClientesEmDias(Database virtualDatabase, DateOnly dataInicial,
            DateOnly dataFinal,
            bool todasAsVendas)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var vendasRecuperadas = todasAsVendas ? virtualDatabase.TodasVendas : virtualDatabase.VendasForaPeriodo;

            // Same per-client gap average, restricted to sales with Emissao between both dates
            // inclusive. todasAsVendas picks TodasVendas; otherwise VendasForaPeriodo is used.
            var frequencias = vendasRecuperadas.Where(v => v.Emissao >= dataInicial && v.Emissao <= dataFinal)
                .GroupBy(venda => new {venda.ClienteID})
                .Select(g => new {g, primeiraVenda = g.Min(v => v.Emissao)})
                .Select(a => new {a, ultimaVenda = a.g.Max(v => v.Emissao)})
                .Select(a => new {a, dias = a.ultimaVenda.Subtract(a.a.primeiraVenda).Days})
                .Where(a => a.dias > 0)
                .Select(a => Convert.ToDouble(a.dias) / (a.a.a.g.Count() - 1));

            if (frequencias.Any())
                return frequencias.Average();

            return 0d;
        }

        /// <summary>
        /// Obtém a média da frequencia média de compra em dias por Cliente
        /// </summary>
        /// <param name="vendas">Vendas</param>
        public static double FrequenciaCompraMediaClientesEmDias(
            IEnumerable<Venda> vendas)
        {
            // Per-client gap average over the given sales only. An empty input or all single-day
            // clients yields 0.
            var frequencias = vendas.GroupBy(venda => new {venda.ClienteID})
                .Select(g => new {g, primeiraVenda = g.Min(v => v.Emissao)})
                .Select(a => new {a, ultimaVenda = a.g.Max(v => v.Emissao)})
                .Select(a => new {a, dias = a.ultimaVenda.Subtract(a.a.primeiraVenda).Days})
                .Where(a => a.dias > 0)
                .Select(a => Convert.ToDouble(a.dias) / (a.a.a.g.Count() - 1));

            if (frequencias.Any())
                return frequencias.Average();

            return 0d;
        }

        /// <summary>
        /// Obtém a frequência da compra desde a primeira compra
        /// </summary>
        /// <param name="database">Database do arquivo original</param>
        public static IEnumerable<(int id, double frequencia)> FrequenciaCompraClientesEmDias(Database database)
        {
            // The group elements are only emission dates, so Distinct().Count() counts distinct
            // purchase days rather than orders. Two orders on the same day add one interval, not
            // two.
            return database.Vendas
                .GroupBy(
                    venda => new {venda.ClienteID},
                    venda => venda.Emissao)
                .Select(g => new {g, primeiraVenda = g.Min()})
                .Select(a => new {a, ultimaVenda = a.g.Max()})
                .Select(a => new {a, dias = a.ultimaVenda.Subtract(a.a.primeiraVenda).Days})
                .Where(a => a.dias > 0)
                .Select(a => (a.a.a.g.Key.ClienteID, Convert.ToDouble(a.dias) / (a.a.a.g.Distinct().Count() - 1)));
        }

        /// <summary>
        /// Obtém a frequência da compra desde a primeira compra
        /// </summary>
        /// <param name="vendas">Vendas</param>
        public static IEnumerable<(int id, double frequencia)> FrequenciaCompraClientesEmDias(IEnumerable<Venda> vendas)
        {
            // Here the groups hold Venda items, so Distinct() works on those items rather than on
            // dates. The divisor is the number of distinct sales in the group minus 1.
            return vendas.GroupBy(
                    venda => new {venda.ClienteID})
                .Select(g => new {g, primeiraVenda = g.Min(v => v.Emissao)})
                .Select(a => new {a, ultimaVenda = a.g.Max(v => v.Emissao)})
                .Select(a => new {a, dias = a.ultimaVenda.Subtract(a.a.primeiraVenda).Days})
                .Where(a => a.dias > 0)
                .Select(a => (a.a.a.g.Key.ClienteID, Convert.ToDouble(a.dias) / (a.a.a.g.Distinct().Count() - 1)));
        }

        /// <summary>
        /// Obtém a evolução do valor atual com o valor anterior
        /// </summary>
        public static float Evolucao(object valorAtual, object valorAnterior)
        {
            // Both arguments must be convertible to decimal, or Convert throws.
            var anterior = Convert.ToDecimal(valorAnterior);
            var atual = Convert.ToDecimal(valorAtual);

            // Growth is a fraction: 120 against 100 gives 0.2, and 80 against 100 gives -0.2. A
            // previous value of zero yields 0 rather than infinity.
            if (anterior != decimal.Zero)
                return (float)((atual / anterior) - 1);
            return 0f;
        }

        /// <summary>
        /// Obtém a evolução do valor atual com o valor anterior
        /// </summary>
        public static float Evolucao(decimal valorAtual, decimal valorAnterior)
        {
            // The ratio is converted to float before subtracting 1.
            return valorAnterior != decimal.Zero ? Convert.ToSingle(valorAtual / valorAnterior) - 1 : 0;
        }

        /// <summary>
        /// Obtém a evolução do valor atual com o valor anterior
        /// </summary>
        public static float Evolucao(double valorAtual, double valorAnterior)
        {
            return valorAnterior != 0 ? (float)(valorAtual / valorAnterior - 1) : 0f;
        }

        /// <summary>
        /// Obtém a evolução do valor atual com o valor anterior
        /// </summary>
        public static float Evolucao(int valorAtual, int valorAnterior)
        {
            return valorAnterior != 0 ? (float)(Convert.ToDouble(valorAtual) / valorAnterior - 1) : 0f;
        }

        /// <summary>
        /// Obtém a média dos tempos de vida de cada cliente
        /// </summary>
        /// <param name="vendas">Vendas</param>
        public static double TempoDeVidaMedioPorCliente(IEnumerable<Venda> vendas)
        {
            // Gives one first-to-last span per client; a client with a single purchase day adds 0.
            // Average throws on an empty input.
            var tempoDeVidaPorCliente = vendas.GroupBy(venda => new {venda.ClienteID}, venda => venda.Emissao)
                .Select(g => new
                {
                    g.Key.ClienteID,
                    tempoDeVidaDoCliente = g.Min().DiasAte(g.Max())
                });

            return tempoDeVidaPorCliente.Average(x => x.tempoDeVidaDoCliente);
        }

        /// <summary>
        /// Obtém a média dos tempos de vida de cada cliente
        /// </summary>
        /// <param name="database">Database</param>
        /// <param name="dataInicial">Data de emissão desde a qual devem ser considerados as vendas</param>
        /// <param name="dataFinal">Data de emissão até a qual devem ser consideradas as vendas</param>
        public static double TempoDeVidaMedioPorCliente(Database database, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Uses only VendasForaPeriodo, limited to the inclusive date range.
            var tempoDeVidaPorCliente = database.VendasForaPeriodo.Where(venda => venda.Emissao >= dataInicial
                    && venda.Emissao <= dataFinal).GroupBy(venda => new {venda.ClienteID}, venda => venda.Emissao)
                .Select(g => new
                {
                    g.Key.ClienteID,
                    tempoDeVidaDoCliente = g.Min().DiasAte(g.Max())
                });

            if (!tempoDeVidaPorCliente.Any())
                return 0;

            return tempoDeVidaPorCliente.Average(x => x.tempoDeVidaDoCliente);
        }

        /// <summary>
        /// Obtém os PVs/clientes
        /// </summary>
        public static decimal PedidosPorCliente(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var pedidos = virtualDatabase.Vendas.Count();
            var clientes = virtualDatabase.Clientes.Count();

            return pedidos / (decimal)clientes;
        }

        /// <summary>
        /// Obtém os PVs/clientes por mês
        /// </summary>
        public static decimal PedidosPorCliente(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal)
        {
            return PedidosPorCliente(virtualDatabase, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Obtém os PVs/clientes por mês
        /// </summary>
        public static decimal PedidosPorCliente(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal,
            bool todasAsVendas)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

            // Orders and clients come from the same period and source, so the ratio is orders per
            // client.
            var totalPedidos = new Pedido(virtualDatabase).GetTotal(dataInicial, dataFinal, todasAsVendas);
            var totalClientes = new Cliente(virtualDatabase).GetTotal(dataInicial, dataFinal, todasAsVendas);

            if (totalClientes != 0)
                return (decimal)(totalPedidos / totalClientes);

            return decimal.Zero;
        }

        /// <summary>
        /// Obtém os PVs/clientes por mês
        /// </summary>
        public static double PedidosPorCliente(IEnumerable<Venda> vendas)
        {
            if (vendas == null)
                throw new ArgumentException("Vendas obrigatórias", nameof(vendas));

            if (!vendas.Any()) return 0;

            var pedidos = vendas.Count();

            // Counts distinct ClienteID values among the sales, not the client table.
            var clientes = vendas.Select(venda => venda.ClienteID).Distinct().Count();

            if (clientes != 0)
                return pedidos / (double)clientes;

            return 0;
        }

        /// <summary>
        /// Obtém os PVs/clientes
        /// </summary>
        public static decimal PedidosPorCliente(int quantidadePedidos, int quantidadeClientes)
        {
            // The division is done in decimal. For example, 7 orders and 2 clients give 3.5.
            return quantidadeClientes == 0 ? 0 : (decimal)quantidadePedidos / quantidadeClientes;
        }

        /// <summary>
        /// Obtém o valor do LTV
        /// </summary>
        public static decimal LTVValorTotalPorCliente(decimal valorTotal, int quantidadeClientes)
        {
            // A zero client count returns 0.
            if (quantidadeClientes != 0)
                return valorTotal / quantidadeClientes;
            return decimal.Zero;
        }

        /// <summary>
        /// Obtém o LTV
        /// </summary>
        public static decimal LTVValorTotalPorCliente(Database virtualDatabase)
        {
            if (virtualDatabase is null)
            {
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            }

            var valorTotal = virtualDatabase.VendasProduto.Sum(vendaProduto => vendaProduto.Valor);
            var quantidadeClientes = virtualDatabase.Clientes.Count();

            return valorTotal / quantidadeClientes;
        }

        /// <summary>
        /// Obtém o LTV ao longo de um período
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="dataInicial">Data inicial do período selecioinado</param>
        /// <param name="dataFinal">Data final do período selecionado</param>
        public static decimal LTVValorTotalPorCliente(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal)
        {
            return LTVValorTotalPorCliente(virtualDatabase, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Obtém o LTV ao longo de um período
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="dataInicial">Data inicial do período selecioinado</param>
        /// <param name="dataFinal">Data final do período selecionado</param>
        /// <param name="todasAsVendas">Flag para determinar se a query vai considerar as vendas
        /// do período filtrado ou todas as vendas</param>
        public static decimal LTVValorTotalPorCliente(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal,
            bool todasAsVendas)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

            // Value and clients come from the same period and source. For example, 10000 across 40
            // clients gives 250.
            var faturamento = new Valor(virtualDatabase).GetTotal(dataInicial, dataFinal, todasAsVendas);
            var totalClientes = new Cliente(virtualDatabase).GetTotal(dataInicial, dataFinal, todasAsVendas);

            if (totalClientes != 0)
                return (decimal)(faturamento / totalClientes);

            return decimal.Zero;
        }

        /// <summary>
        /// Obtém o LTV
        /// </summary>
        /// <param name="vendasProdutos">Itens de venda</param>
        /// <param name="vendas">Vendas</param>
        public static decimal LTVValorTotalPorCliente(IEnumerable<VendaProduto> vendasProdutos, IEnumerable<Venda> vendas)
        {
            if (vendas == null)
                throw new ArgumentException("Vendas obrigatórias", nameof(vendas));

            if (vendasProdutos == null)
                throw new ArgumentException("Vendas produtos obrigatórias", nameof(vendasProdutos));

            if (!vendas.Any() || !vendasProdutos.Any()) return decimal.Zero;

            var valorTotal = vendasProdutos.Sum(vendaProduto => vendaProduto.Valor);
            // Only clients with at least one sale in the given sequence count toward the divisor.
            var quantidadeClientes = vendas.Select(venda => venda.ClienteID).Distinct().Count();

            if (quantidadeClientes != 0)
                return valorTotal / quantidadeClientes;

            return decimal.Zero;
        }

        /// <summary>
        /// Obtém a Rentabilidade por cliente
        /// </summary>
        public static decimal RentabilidadePorCliente(decimal rentabilidadeTotal, int quantidadeClientes)
        {
            // A zero client count returns 0.
            if (quantidadeClientes != 0)
                return rentabilidadeTotal / quantidadeClientes;
            return decimal.Zero;
        }

        /// <summary>
        /// Obtém a rentabilidade por cliente
        /// </summary>
        public static decimal RentabilidadePorCliente(Database virtualDatabase)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

            var rentabilidadeTotal = virtualDatabase.VendasProduto.Sum(vendaProduto => vendaProduto.Rentabilidade);
            var quantidadeClientes = virtualDatabase.Clientes.Count();

            return rentabilidadeTotal / quantidadeClientes;
        }

        /// <summary>
        /// Obtém a rentabilidade por cliente
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="dataInicial">Data inicial do período selecioinado</param>
        /// <param name="dataFinal">Data final do período selecionado</param>
        public static decimal RentabilidadePorCliente(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal)
        {
            return RentabilidadePorCliente(virtualDatabase, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Obtém a rentabilidade por cliente
        /// </summary>
        /// <param name="virtualDatabase">Database gerada através do arquivo Cyreren</param>
        /// <param name="dataInicial">Data inicial do período selecioinado</param>
        /// <param name="dataFinal">Data final do período selecionado</param>
        /// <param name="todasVendas">Flag para determinar se a query vai considerar as vendas
        /// do período filtrado ou todas as vendas</param>
        public static decimal RentabilidadePorCliente(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal,
            bool todasVendas)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

            var rentabilidadeTotal = new Rentabilidade(virtualDatabase).GetTotal(dataInicial, dataFinal, todasVendas);
            var totalClientes = new Cliente(virtualDatabase).GetTotal(dataInicial, dataFinal, todasVendas);

            if (totalClientes != 0)
                return (decimal)(rentabilidadeTotal / totalClientes);

            return decimal.Zero;
        }

        /// <summary>
        /// Obtém a rentabilidade por cliente
        /// </summary>
        /// <param name="vendasProdutos">Itens de venda</param>
        /// <param name="vendas">Vendas</param>
        public static decimal RentabilidadePorCliente(IEnumerable<VendaProduto> vendasProdutos, IEnumerable<Venda> vendas)
        {
            Helpers.Extensions.ArgumentNullExceptionExtensions.ThrowIfNull(vendas, vendasProdutos);

            if (!vendas.Any() || !vendasProdutos.Any()) return decimal.Zero;

            var rentabilidadeTotal = vendasProdutos.Sum(vendaProduto => vendaProduto.Rentabilidade);
            // Counts only clients present in the given sales.
            var quantidadeClientes = vendas.Select(venda => venda.ClienteID).Distinct().Count();

            if (quantidadeClientes != 0)
                return rentabilidadeTotal / quantidadeClientes;

            return decimal.Zero;
        }

        /// <summary>
        /// Obtém o valor mensal por cliente
        /// </summary>
        public static decimal ValorMensalPorCliente(Database virtualDatabase)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

            // Each client's total is scaled to a 30-day month over that client's own first-to-last
            // span, then averaged across clients. A client with a single purchase day gives 0 in
            // this average.
            return
                // totaliza os valores mensais dos clientes
                (
                    // agrupa os valores dos clientes por data
                    (
                        from venda in virtualDatabase.Vendas
                        join vendaProduto in virtualDatabase.VendasProduto on venda.ID equals vendaProduto.VendaID
                        group new {venda, vendaProduto}
                            by new {venda.ClienteID}
                            into g
                        let valorTotal = g.Sum(x => x.vendaProduto.Valor)
                        // recupera as data de maior venda
                        // https://stackoverflow.com/questions/1346109/linq-to-sql-getting-max-value-from-multiple-sum-functions
                        let primeiraVenda = g.Min(x => x.venda.Emissao)
                        let ultimaVenda = g.Max(x => x.venda.Emissao)
                        // calcula o valor mensal a partir do valor total de vendas de cada cliente
                        select MediaPorMes(
                            valorTotal: valorTotal,
                            dataPrimeiraVenda: primeiraVenda,
                            dataUltimaVenda: ultimaVenda)
                    ).Average()); // faz a média dos totais mensais de vendas dos clientes
        }

        /// <summary>
        /// Obtém o valor mensal por cliente
        /// </summary>
        public static decimal ValorMensalPorCliente(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal)
        {
            return ValorMensalPorCliente(virtualDatabase, dataInicial, dataFinal, false);
        }

        /// <summary>
        /// Obtém o valor mensal por cliente
        /// </summary>
        public static decimal ValorMensalPorCliente(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal,
            bool todasVendas)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

            // todasVendas chooses both the sales and the items source, so the join uses matching
            // sets.
            var vendasRecuperadas = todasVendas ? virtualDatabase.TodasVendas : virtualDatabase.VendasForaPeriodo;

            var vendasProdutoRecuperadas = todasVendas
                ? virtualDatabase.TodasVendasProduto
                : virtualDatabase.VendasProdutoForaPeriodo;

            // The date filter applies to the sale's Emissao after the join, so every item of a
            // sale inside the range is kept.
            var query =
                // totaliza os valores mensais dos clientes
                (
                    // agrupa os valores dos clientes por data
                    (
                        from venda in vendasRecuperadas
                        join vendaProduto in vendasProdutoRecuperadas on venda.ID equals vendaProduto.VendaID
                        where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                        group new {venda, vendaProduto}
                            by new {venda.ClienteID}
                            into g
                        let valorTotal = g.Sum(x => x.vendaProduto.Valor)
                        // recupera as data de maior venda
                        // https://stackoverflow.com/questions/1346109/linq-to-sql-getting-max-value-from-multiple-sum-functions
                        let primeiraVenda = g.Min(x => x.venda.Emissao)
                        let ultimaVenda = g.Max(x => x.venda.Emissao)
                        // calcula o valor mensal a partir do valor total de vendas de cada cliente
                        select MediaPorMes(
                            valorTotal: valorTotal,
                            dataPrimeiraVenda: primeiraVenda,
                            dataUltimaVenda: ultimaVenda)
                    ) // faz a média dos totais mensais de vendas dos clientes
                );

            // Average throws on an empty sequence, so with no clients in range the result is 0.
            if (!query.Any())
                return decimal.Zero;

            return query.Average();
        }

        /// <summary>
        /// Obtém o valor mensal por cliente
        /// </summary>
        /// <param name="vendas">Vendas</param>
        /// <param name="vendasProdutos">Itens de venda</param>
        public static decimal ValorMensalPorCliente(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            Helpers.Extensions.ArgumentNullExceptionExtensions.ThrowIfNull(vendas, vendasProdutos);

            var query =
                // totaliza os valores mensais dos clientes
                (
                    // agrupa os valores dos clientes por data
                    (
                        from venda in vendas
                        join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                        group new {venda, vendaProduto}
                            by new {venda.ClienteID}
                            into g
                        let valorTotal = g.Sum(x => x.vendaProduto.Valor)
                        // recupera as data de maior venda
                        // https://stackoverflow.com/questions/1346109/linq-to-sql-getting-max-value-from-multiple-sum-functions
                        let primeiraVenda = g.Min(x => x.venda.Emissao)
                        let ultimaVenda = g.Max(x => x.venda.Emissao)
                        // calcula o valor mensal a partir do valor total de vendas de cada cliente
                        select MediaPorMes(
                            valorTotal: valorTotal,
                            dataPrimeiraVenda: primeiraVenda,
                            dataUltimaVenda: ultimaVenda)
                    ) // faz a média dos totais mensais de vendas dos clientes
                );

            // An empty join, such as no matching VendaID, returns 0 instead of calling Average.
            if (!query.Any())
                return decimal.Zero;

            return query.Average();
        }

        /// <summary>
        /// Obtém a média do elemento por cliente ao longo do período selecionado
        /// </summary>
        public static double GetMediaPorCliente(IElemento elemento, Database database)
        {
            // Categorias que retorna o valor total independente da entidade
            eCategoriaElemento[] categoriasTotais =
            {
                eCategoriaElemento.Valor, eCategoriaElemento.Pedido,
                eCategoriaElemento.ItemDePedido,
                eCategoriaElemento.Quantidade
            };

            // Tipos que pegam a média por dia da  semana mas retorna o mesmo valor, porém considerando
            // todos os dias da semana, em todos os meses
            eTipoSelecao[] tiposRecalculados =
            {
                eTipoSelecao.ValorMedioDiaSemana,
                eTipoSelecao.ValorMedioMes,
                eTipoSelecao.PedidosPorDiaDaSemana
            };

            // The pattern `is Qualidade or Marca` binds before &&. These categories therefore
            // return 0 only when their type is not in tiposRecalculados.
            if (elemento.CategoriaElemento is eCategoriaElemento.Qualidade or eCategoriaElemento.Marca && !tiposRecalculados.Contains(elemento.TipoElemento))
                return 0;

            // For whole-total categories, the single total is spread over all clients instead of
            // averaging per-client totals.
            if (categoriasTotais.Contains(elemento.CategoriaElemento))
            {
                var totalClientes = new Cliente(database).GetTotal();
                return (double)elemento.GetTotal() / totalClientes;
            }

            // Averages the per-client totals of the element, so only clients that appear in that
            // result weigh in.
            return elemento.GetTotalPorEntidade(new Cliente(database)).Average(x => (double)x.Value);
        }

        /// <summary>
        /// Obtém a média do elemento por mês ao longo do período selecionado
        /// </summary>
        public static double GetMediaPorMes(IElemento elemento, Database database)
        {
            // Tempo de vida, qualidade e marca não têm média por mês
            if(elemento.CategoriaElemento is eCategoriaElemento.TempoDeVida or eCategoriaElemento.Qualidade or eCategoriaElemento.Marca)
                return 0;
            
            // Whole-total categories use the span between the first and last sale, scaled to 30
            // days, instead of month buckets.
            if (new List<eCategoriaElemento>
            {
                eCategoriaElemento.Valor, eCategoriaElemento.Pedido,
                eCategoriaElemento.ItemDePedido, eCategoriaElemento.Quantidade
            }.Contains(elemento.CategoriaElemento))
            {
                return MediaPorMes(elemento.GetTotal(), database);
            }

            // Totals are bucketed by calendar month (month and year) of each date.
            var porMes = elemento.GetTotalPorPeriodo(data => new Cyreren.Helpers.Datas.Mes(data.Month, data.Year));

            if (porMes.Count == 0) return 0;

            var somaMeses = porMes.Values?.Sum(x => (double)x) ?? 0;

            var dataInicial = porMes.Min(x => x.Key.Inicial);
            var dataFinal = porMes.Max(x => x.Key.Final);

            // Counts every month between the first and the last month that has a value, including
            // months with no sales. Empty months therefore lower the average.
            var quantidadeMeses = Cyreren.Helpers.Datas.Mes.GetMeses(new Periodo(dataInicial, dataFinal)).Count();

            return somaMeses / quantidadeMeses;
        }

        /// <summary>
        /// Obtém a média do elemento por ano ao longo do período selecionado
        /// </summary>
        public static double GetMediaPorAno(IElemento elemento, Database database)
        {
            // Tempo de vida, qualidade e marca não têm média por ano
            if(elemento.CategoriaElemento is eCategoriaElemento.TempoDeVida or eCategoriaElemento.Qualidade or eCategoriaElemento.Marca)
                return 0;
            
            // Whole-total categories use the span between the first and last sale, scaled to 365
            // days, instead of calendar-year buckets.
            if (new List<eCategoriaElemento>
            {
                eCategoriaElemento.Valor, eCategoriaElemento.Pedido,
                eCategoriaElemento.ItemDePedido, eCategoriaElemento.Quantidade
            }.Contains(elemento.CategoriaElemento))
            {
                return MediaPorAno(elemento.GetTotal(), database);
            }

            var porAno = elemento.GetTotalPorPeriodo(data => new Cyreren.Helpers.Datas.Ano(data.Year));

            if (porAno.Count == 0) return 0;

            var totalAno = porAno.Values?.Sum(x => (double)x) ?? 0;

            var primeiroAno = porAno.Min(x => x.Key.Inicial);
            var ultimoAno = porAno.Max(x => x.Key.Final);

            // Counts calendar years inclusively: a first year Y and a last year Y + 2 give 3.
            // Years with no value in between still count.
            int quantidadeAnos = ultimoAno.Year - primeiroAno.Year + 1;

            return totalAno / quantidadeAnos;
        }
    }
}

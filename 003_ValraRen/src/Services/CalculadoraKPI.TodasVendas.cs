/*
 * Derives ratio KPIs for a date range from element totals. Each method builds fresh total objects
 * over the database and divides one total by another, returning zero when the denominator is zero.
 * The todasVendas flag is passed unchanged to both totals, so the numerator and denominator count
 * the same sales.
 */
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Services
{
    /// <summary>
    /// The KPI overloads over a period that also choose between the sales outside the selected
    /// period (todasVendas false) and all sales (true), like the element totals they are built on.
    /// </summary>
    public static partial class CalculadoraKPI
    {
        public static decimal TicketMedio(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase);

            var pedidos = new Pedido(virtualDatabase).GetTotal(dataInicial, dataFinal, todasVendas);
            // Zero orders returns zero instead of dividing by zero; otherwise it is value per
            // order, e.g. 1,000 over 4 orders gives 250.
            if (pedidos == 0) return decimal.Zero;

            return (decimal)new Valor(virtualDatabase).GetTotal(dataInicial, dataFinal, todasVendas) / (decimal)pedidos;
        }

        public static decimal PrecoMedio(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase);

            var quantidade = new Quantidade(virtualDatabase).GetTotal(dataInicial, dataFinal, todasVendas);
            // Zero quantity yields zero; otherwise it is value per unit, e.g. 900 over 300 units
            // gives 3.
            if (quantidade == 0) return decimal.Zero;

            return (decimal)new Valor(virtualDatabase).GetTotal(dataInicial, dataFinal, todasVendas) / (decimal)quantidade;
        }

        public static float Margem(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase);

            // Delegates to the decimal Margem overload with the period's value and profitability
            // totals.
            return Margem((decimal)new Valor(virtualDatabase).GetTotal(dataInicial, dataFinal, todasVendas),
                          (decimal)new Rentabilidade(virtualDatabase).GetTotal(dataInicial, dataFinal, todasVendas));
        }

        public static double SKUsPorPedido(Database virtualDatabase, DateOnly dataInicial, DateOnly dataFinal)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase);

            // Passes false for both totals, so it counts the same sales as the other overloads do
            // with todasVendas false.
            var pedidos = new Pedido(virtualDatabase).GetTotal(dataInicial, dataFinal, false);
            if (pedidos == 0) return 0;

            return new PedidoItem(virtualDatabase).GetTotal(dataInicial, dataFinal, false) / pedidos;
        }
    }
}

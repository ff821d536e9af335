/*
 * Exposes a Database's Coringa records as an Entidade kind and ties them to sales through each
 * sale's CoringaID. Lista and ListaTodos return the selected or the full Coringa set. The
 * sales-product methods join product lines to sales by VendaID and sales to coringas by CoringaID.
 * The other Lista overloads map sales back to distinct coringas.
 */
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel
{
    public class Coringa : Entidade
    {
        public override eTipo Tipo => eTipo.Coringa;
        /// <summary>
        /// The null-forgiving operator only silences the compiler warning and does not check
        /// Coringas at run time.
        /// </summary>
        public override IEnumerable<Entidade> Lista(Database virtualDatabase) =>
            virtualDatabase.Coringas!;
        public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase) =>
            virtualDatabase.TodosCoringas;

        /// <summary>
        /// This overload reads the current selection sets (VendasProduto, Vendas and Coringas) when
        /// apenasFiltrados is set, and the full sets otherwise.
        /// </summary>
        public async override Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(
            Database virtualDatabase,
            bool apenasFiltrados
        ) =>
            await Task.Run(
                () =>
                    from vendasProdutos in
                        apenasFiltrados
                            ? virtualDatabase.VendasProduto
                            : virtualDatabase.TodasVendasProduto
                    join vendas in
                        apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas
                        on vendasProdutos.VendaID equals vendas.ID
                    join coringas in
                        apenasFiltrados ? virtualDatabase.Coringas : virtualDatabase.TodosCoringas
                        on vendas.CoringaID equals coringas.ID
                    select new EntidadeVendaProduto
                    {
                        // Each row builds a new Coringa with only ID and Nome, so Visivel and
                        // VisivelForaDoPeriodo keep their defaults. The query is deferred, so the
                        // joins run when the result is enumerated, not inside Task.Run.
                        Entidade = new Coringa { ID = coringas.ID, Nome = coringas.Nome },
                        VendaProduto = vendasProdutos
                    }
            );

        /// <summary>
        /// Uses the same joins as the overload above and keeps only sales whose Emissao lies
        /// between inicio and fim inclusive, so equal bounds keep a single day.
        /// </summary>
        public async override Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(
            Database virtualDatabase,
            bool apenasFiltrados,
            DateOnly inicio,
            DateOnly fim
        ) =>
            await Task.Run(
                () =>
                    from vendasProdutos in
                        apenasFiltrados
                            ? virtualDatabase.VendasProduto
                            : virtualDatabase.TodasVendasProduto
                    join vendas in
                        apenasFiltrados ? virtualDatabase.Vendas : virtualDatabase.TodasVendas
                        on vendasProdutos.VendaID equals vendas.ID
                    join coringas in
                        apenasFiltrados ? virtualDatabase.Coringas : virtualDatabase.TodosCoringas
                        on vendas.CoringaID equals coringas.ID
                    where
                        vendas.Emissao >= inicio && vendas.Emissao <= fim
                    select new EntidadeVendaProduto
                    {
                        Entidade = new Coringa { ID = coringas.ID, Nome = coringas.Nome },
                        VendaProduto = vendasProdutos
                    }
            );

        /// <summary>
        /// Each entry reuses the Coringa instance from the chosen set rather than a new copy. Sales
        /// with no matching coringa and product lines with no matching sale are dropped.
        /// </summary>
        public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(
            Database virtualDatabase,
            List<Venda> vendas,
            List<VendaProduto> vendasProdutos,
            bool apenasFiltrados
        ) =>
            from item in
                from coringa in
                    apenasFiltrados ? virtualDatabase.Coringas : virtualDatabase.TodosCoringas
                join venda in vendas on coringa.ID equals venda.CoringaID
                select new { coringa, venda }
            join vendaProduto in vendasProdutos on item.venda.ID equals vendaProduto.VendaID
            select new EntidadeVendaProduto { Entidade = item.coringa, VendaProduto = vendaProduto };

        public override IEnumerable<Entidade>? Lista(
            Database virtualDatabase,
            IEnumerable<VendaProduto> vendasProduto
        ) =>
            (
                from vendaProduto in vendasProduto
                join venda in virtualDatabase.TodasVendas on vendaProduto.VendaID equals venda.ID
                join coringa in virtualDatabase.TodosCoringas
                    on venda.CoringaID equals coringa.ID
                select coringa
            ).Distinct();

        /// <summary>
        /// Copies only the inherited fields, because Coringa declares no state of its own.
        /// </summary>
        public override Entidade Clone() =>
            new Coringa
            {
                ID = ID,
                Nome = Nome,
                Visivel = Visivel,
                VisivelForaDoPeriodo = VisivelForaDoPeriodo
            };

        public override IEnumerable<Entidade>? Lista(
            Database virtualDatabase,
            List<VendaProduto> vendasProduto,
            List<Venda> vendas
        ) =>
            (
                from venda in vendas
                join coringa in virtualDatabase.TodosCoringas
                    on venda.CoringaID equals coringa.ID
                select coringa
            ).Distinct();
    }
}

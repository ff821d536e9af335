/*
 * Links sale lines to the region of their sale through in-memory LINQ inner joins over the
 * Database collections. Each query reaches the region through the Venda: it joins line to sale by
 * VendaID and sale to region by RegiaoID. Filtered or full collections are chosen by
 * apenasFiltrados, and the region is paired with the line in an EntidadeVendaProduto. The Lista
 * overloads return the distinct regions reached from lines or from sales, and Clone copies the
 * entity's own fields.
 */
using System;
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.DataModel;

public class Regiao : Entidade
{

    public override eTipo Tipo => eTipo.Regiao;

    public override IEnumerable<Entidade> Lista(Database virtualDatabase)
    {
        return virtualDatabase.Regioes;
    }

    public override IEnumerable<Entidade> ListaTodos(Database virtualDatabase)
    {
        return virtualDatabase.TodasRegioes;
    }

    /// <summary>
    /// The inner joins drop any line whose sale is missing, or whose sale's RegiaoID matches no
    /// region in the chosen set. Example: a line with VendaID 12, where sale 12 has RegiaoID 4,
    /// gives an entry whose Entidade is a new Regiao with ID 4 and that region's Nome. Other fields
    /// are not copied.
    /// </summary>
    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados)
    {
        return await Task.Run(() =>
        {
            var vendasProdutos = (apenasFiltrados) ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            var vendas = (apenasFiltrados) ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;

            var vendasProdutosVendas = vendasProdutos.Join(vendas, vendasProdutos => vendasProdutos.VendaID, vendas => vendas.ID, (vendasProdutos, vendas) => new { vendasProdutos, vendas });

            var regioes = (apenasFiltrados) ? virtualDatabase.Regioes : virtualDatabase.TodasRegioes;

            var resultado = vendasProdutosVendas.Join(
                regioes,
                a => a.vendas.RegiaoID,
                regioes => regioes.ID,
                (a, regioes) => new EntidadeVendaProduto
                {
                    Entidade = new Regiao
                    {
                        ID = regioes.ID,
                        Nome = regioes.Nome
                    },
                    VendaProduto = a.vendasProdutos
                }
           );

            return resultado;
        });
    }

    public override async Task<IEnumerable<EntidadeVendaProduto>> GetVendasProdutosAsync(Database virtualDatabase, bool apenasFiltrados, DateOnly inicio, DateOnly fim)
    {
        return await Task.Run(() =>
        {
            var vendasProdutos = (apenasFiltrados) ? virtualDatabase.VendasProduto : virtualDatabase.TodasVendasProduto;
            var vendas = (apenasFiltrados) ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;

            var vendasProdutosVendas = vendasProdutos.Join(vendas, vendasProdutos => vendasProdutos.VendaID, vendas => vendas.ID, (vendasProdutos, vendas) => new { vendasProdutos, vendas });

            var regioes = (apenasFiltrados) ? virtualDatabase.Regioes : virtualDatabase.TodasRegioes;

            var resultado = vendasProdutosVendas.Join(regioes, a => a.vendas.RegiaoID, regioes => regioes.ID, (a, regioes) => new { a, regioes })
                .Where(a => a.a.vendas.Emissao >= inicio && a.a.vendas.Emissao <= fim)
                .Select(a => new EntidadeVendaProduto
                {
                    Entidade = new Regiao
                    {
                        ID = a.regioes.ID,
                        Nome = a.regioes.Nome
                    },
                    VendaProduto = a.a.vendasProdutos
                }
           );

            return resultado;
        });
    }

    public override IEnumerable<EntidadeVendaProduto> GetVendasProdutos(Database virtualDatabase, List<Venda> vendas, List<VendaProduto> vendasProdutos, bool apenasFiltrados)
    {
        var regioes = (apenasFiltrados) ? virtualDatabase.Regioes : virtualDatabase.TodasRegioes;

        // Each region is paired with its supplied sales, then each sale with its supplied lines.
        // The output holds one entry per line whose sale and region both match, and Entidade is
        // the stored Regiao object, not a copy.
        var resultado = regioes
               .Join(vendas, regiao => regiao.ID, venda => venda.RegiaoID, (regiao, venda) => new { regiao, venda })
               .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new EntidadeVendaProduto { Entidade = a.regiao, VendaProduto = vendaProduto });

        return resultado;
    }

    public override IEnumerable<Entidade> Lista(Database virtualDatabase, IEnumerable<VendaProduto> vendasProduto)
    {
        // The full sale and region sets are read regardless of the filter, so a region is found
        // for every given line. Distinct removes repeats.
        var regioes = virtualDatabase.TodasRegioes;

        var resultado = vendasProduto.Join(virtualDatabase.TodasVendas, vp => vp.VendaID, v => v.ID, (vp, v) => new { vp, v })
               .Join(regioes, a => a.v.RegiaoID, r => r.ID, (a, r) => r)
               .Distinct();

        return resultado;
    }

    public override Entidade Clone()
    {
        var resultado = new Regiao
        {
            ID = this.ID,
            Nome = this.Nome,
            Visivel = this.Visivel,
            VisivelForaDoPeriodo = this.VisivelForaDoPeriodo
        };

        return resultado;
    }

    public override IEnumerable<Entidade> Lista(Database virtualDatabase, List<VendaProduto> vendasProduto, List<Venda> vendas)
    {
        // vendasProduto is not used. Regions come straight from the given sales, so a sale with no
        // lines still contributes its region.
        var regioes = virtualDatabase.TodasRegioes;

        var resultado = vendas
               .Join(regioes, v => v.RegiaoID, r => r.ID, (v, r) => r)
               .Distinct();

        return resultado;
    }
}

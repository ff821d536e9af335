/*
 * Ranks customers by a sales measure and gives each an ABC class. Both public overloads take the
 * same path. They size classes A and B from percentages of the full customer count, inner-join
 * customers to sales and sale items, and sum a chosen measure per customer. They then sort
 * descending and number customers in that order, with GetClasse turning the sequential number into
 * a class and GetPosicao giving tied values a shared rank. The overloads differ only in how the
 * per-item measure is chosen.
 */
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;

namespace ValraRen.Services
{
    public static class CurvaABCService
    {
        /// <summary>
        /// Sums, for each customer, what SelecaoHelpers.GetValor returns for every sale item under
        /// the chosen selection type. Customers with no sale items drop out of the inner joins, so
        /// the list can be shorter than the customer count.
        /// </summary>
        public static async Task<IEnumerable<ClienteClassificacaoABC>> GetClienteClassificacao(Database database, int percentualClasseA, int percentualClasseB, int percentualClasseC, Views.Controls.PopupSelecao.eTipoSelecao tipoClassificacao)
        {
            // Class sizes come from all customers, not only those with sales, and Convert.ToInt32
            // rounds half to even: with 5 customers and 50% for A, 2.5 becomes 2. Class C takes
            // whatever remains after A and B.
            var quantidadeTotal = Convert.ToDouble(database.Clientes.Count());
            var quantidadeClientesA = Convert.ToInt32(quantidadeTotal * percentualClasseA / 100);
            var quantidadeClientesB = Convert.ToInt32(quantidadeTotal * percentualClasseB / 100);
            var quantidadeClientesC = Convert.ToInt32(quantidadeTotal - quantidadeClientesB - quantidadeClientesA);

            // These counters are captured by the Select below, which is materialized once inside
            // Task.Run, so every enumeration of the result sees the same positions and classes.
            var posicaoAtual = 0;

            // posicao is the rank last handed out and ultimoValor the value that earned it;
            // GetPosicao updates both through ref.
            var posicao = 0;
            double ultimoValor = 0;

            return await Task.Run(() => database.Clientes
                .Join(database.Vendas, a => a.ID, b => b.ClienteID, (clientes, vendas) => new { clientes, vendas })
                .Join(database.VendasProduto, a => a.vendas.ID, vendasProduto => vendasProduto.VendaID, (a, vendasProduto) => new { a, vendasProduto })
                .GroupBy(a => a.a.clientes.ID, x => new { x.vendasProduto, x.a.vendas })
                .Select(g => new { g, valor = g.Sum(x => Convert.ToDouble(SelecaoHelpers.GetValor(tipoClassificacao, x.vendasProduto))) })
                .OrderByDescending(a => a.valor)
                .Select(a =>
                {
                    // This lambda runs once per customer after OrderByDescending, so posicaoAtual
                    // becomes the 1-based sequential rank by value.
                    var cliente = new ClienteClassificacaoABC
                    {
                        ClienteID = a.g.Key,
                    };

                    posicaoAtual++;

                    // The class follows the sequential rank rather than the tied rank, so
                    // customers with equal values can land in different classes at a boundary.
                    cliente.Classificacao = GetClasse(posicaoAtual, quantidadeClientesA, quantidadeClientesB, quantidadeClientesC);
                    cliente.Posicao = GetPosicao(ref ultimoValor, ref posicao, a.valor, posicaoAtual);

                    return cliente;
                })
                .ToList()
            );
        }

        /// <summary>
        /// Same ranking as the other overload, but the per-customer value comes from GetValor
        /// below, which sums one field of the grouped sale items chosen by tipoClassificacao.
        /// </summary>
        public static async Task<IEnumerable<ClienteClassificacaoABC>> GetClienteClassificacao(Database database, int percentualClasseA, int percentualClasseB, int percentualClasseC, Model.eTipoClassificacaoABC tipoClassificacao)
        {
            var quantidadeTotal = Convert.ToDouble(database.Clientes.Count());
            var quantidadeClientesA = Convert.ToInt32(quantidadeTotal * percentualClasseA / 100);
            var quantidadeClientesB = Convert.ToInt32(quantidadeTotal * percentualClasseB / 100);
            var quantidadeClientesC = Convert.ToInt32(quantidadeTotal - quantidadeClientesB - quantidadeClientesA);

            var posicaoAtual = 0;

            var posicao = 0;
            double ultimoValor = 0;

            return await Task.Run(() => database.Clientes
                .Join(database.Vendas, a => a.ID, b => b.ClienteID, (clientes, vendas) => new { clientes, vendas })
                .Join(database.VendasProduto, a => a.vendas.ID, vendasProduto => vendasProduto.VendaID, (a, vendasProduto) => new { a, vendasProduto })
                .GroupBy(a => a.a.clientes.ID, x => new { x.vendasProduto, x.a.vendas })
                .Select(g => new { g, valor = Convert.ToDouble(GetValor(g.Select(x => x.vendasProduto), tipoClassificacao)) })
                .OrderByDescending(a => a.valor)
                .Select(a =>
                {
                    var cliente = new ClienteClassificacaoABC
                    {
                        ClienteID = a.g.Key,
                    };

                    posicaoAtual++;

                    cliente.Classificacao = GetClasse(posicaoAtual, quantidadeClientesA, quantidadeClientesB, quantidadeClientesC);
                    cliente.Posicao = GetPosicao(ref ultimoValor, ref posicao, a.valor, posicaoAtual);

                    return cliente;
                })
                .ToList()
            );
        }

        /// <summary>
        /// Sums the field matching the chosen ABC type over the given sale items and returns it as
        /// double. Any value outside the listed cases throws ArgumentException.
        /// </summary>
        static double GetValor(IEnumerable<VendaProduto> vendasProduto, Model.eTipoClassificacaoABC tipoClassificacao)
        {
            switch (tipoClassificacao)
            {
                case Model.eTipoClassificacaoABC.Faturamento:
                    return Convert.ToDouble(vendasProduto.Sum(x => x.Valor));
                case Model.eTipoClassificacaoABC.Rentabilidade:
                    return Convert.ToDouble(vendasProduto.Sum(x => x.Rentabilidade));
                case Model.eTipoClassificacaoABC.Quantidade:
                    return vendasProduto.Sum(x => x.Quantidade);
                case Model.eTipoClassificacaoABC.Litros:
                    return vendasProduto.Sum(x => x.Litros);
                case Model.eTipoClassificacaoABC.Quilos:
                    return vendasProduto.Sum(x => x.Quilos);
                case Model.eTipoClassificacaoABC.Metros:
                    return vendasProduto.Sum(x => x.Metros);
                case Model.eTipoClassificacaoABC.Valor1:
                    return Convert.ToDouble(vendasProduto.Sum(x => x.Valor1));
                case Model.eTipoClassificacaoABC.Valor2:
                    return Convert.ToDouble(vendasProduto.Sum(x => x.Valor2));
                case Model.eTipoClassificacaoABC.Valor3:
                    return Convert.ToDouble(vendasProduto.Sum(x => x.Valor3));
                case Model.eTipoClassificacaoABC.Valor4:
                    return Convert.ToDouble(vendasProduto.Sum(x => x.Valor4));
                case Model.eTipoClassificacaoABC.Valor5:
                    return Convert.ToDouble(vendasProduto.Sum(x => x.Valor5));
            }

            throw new ArgumentException("Valor desconhecido", nameof(tipoClassificacao));
        }

        /// <summary>
        /// Gives competition-style ranks: a new value takes the current sequential index, and an
        /// equal value keeps the previous rank. For values 500, 300, 300, 100 at i = 1..4, the
        /// ranks are 1, 2, 2, 4.
        /// </summary>
        static int GetPosicao(ref double ultimoValor, ref int posicao, double valor, int i)
        {
            if (ultimoValor != valor)
            {
                posicao = i;
                ultimoValor = valor;
            }

            return posicao;
        }

        /// <summary>
        /// Positions 1..A are class A, the next B positions are class B, and the rest are class C.
        /// With 10 customers, A = 2 and B = 3: positions 1-2 are A, 3-5 are B, 6-10 are C.
        /// </summary>
        static Model.eClassificacaoABC GetClasse(int posicaoAtual, double quantidadeClientesA, double quantidadeClientesB, double quantidadeClientesC)
        {
            if (posicaoAtual <= quantidadeClientesA)
                return Model.eClassificacaoABC.ClasseA;
            else if (posicaoAtual > quantidadeClientesA && posicaoAtual <= quantidadeClientesB + quantidadeClientesA)
                return Model.eClassificacaoABC.ClasseB;
            else
                return Model.eClassificacaoABC.ClasseC;
        }
    }
}

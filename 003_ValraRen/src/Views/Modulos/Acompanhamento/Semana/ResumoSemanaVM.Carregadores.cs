/*
 * Loaders fill the week summary's blocks from the week's sale and product-line lists.
 * LoadSemanaAsync starts these loaders at the same time, so they write the view model's properties
 * from thread-pool threads. The current-period loader also fetches the comparison week's product
 * lines by itself, using SemanaAnterior. Novelties decide whether the achievements block is shown,
 * and the representative and indicator loaders only pass their lists on.
 */
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana
{
    /// <summary>
    /// The loaders LoadSemanaAsync runs: each fills its blocks through the existing Atualizar* and
    /// Calcular* methods.
    /// </summary>
    public partial class ResumoSemanaVM
    {
        private Task CarregarVendasPeriodoAtualAsync(Periodo semana, List<Venda> vendasDaSemana, List<VendaProduto> vendasProdutoDaSemana) => Task.Run(() =>
        {
            var semanaAnterior = SemanaAnterior;
            // This reads the current SemanaAnterior property, not the lists LoadSemanaAsync built.
            // With no comparison week the list is empty, so the previous total becomes 0.
            var vendasProdutoSemanaAnterior = semanaAnterior is null ? [] : _virtualDatabase.VendasProdutoForaPeriodo
                .Join(_virtualDatabase.VendasForaPeriodo.Where(venda => semanaAnterior.PossuiData(venda.Emissao)),
                      vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => vendaProduto)
                .ToList();

            if (ValorVisivel)
            {
                ValorTotal = vendasProdutoDaSemana.Sum(vp => vp.Valor);
                ValorSemanaAnterior = vendasProdutoSemanaAnterior.Sum(vp => vp.Valor);
                EvolucaoSemana = CalculadoraKPI.Evolucao(ValorTotal.Value, ValorSemanaAnterior.Value);
                var diferenca = ValorTotal.Value - ValorSemanaAnterior.Value;
                // Positive differences get an explicit "+" before the currency text, and a
                // difference of zero shows "-" instead of a percentage.
                EvolucaoSemanaFormatada = diferenca != 0 ? $"{EvolucaoSemana:P0} ({(diferenca > 0 ? "+" : "")}{diferenca:C})" : "-";
            }

            // Keeps the ten largest orders of the week.
            MaioresPedidos = PedidoItemRanking.GetMaioresPedidos(_virtualDatabase, vendasDaSemana, vendasProdutoDaSemana, 10);
            CalcularSeriesVendasSemana(semana, vendasDaSemana, vendasProdutoDaSemana);
            AtualizarRankingProdutos(vendasProdutoDaSemana);
            AtualizarRankingClientes(vendasDaSemana, vendasProdutoDaSemana);
            AtualizarRepresentantesValores(vendasProdutoDaSemana, vendasDaSemana);
            AtualizarRepresentantesAtendimentos(vendasDaSemana);
            // Set only after every block above is filled, so it marks the whole period block as
            // ready.
            VendasSemanaCarregadas = true;
        });

        private void CarregaNovidades(Periodo periodo, List<Venda> vendasPeriodo)
        {
            var novidades = NovidadesPeriodo.Calcula(_virtualDatabase, periodo, vendasPeriodo);
            ClientesNovos = novidades.ClientesNovos;
            ClientesRecuperados = novidades.ClientesRecuperados;
            ClientesInativos = novidades.ClientesInativos;
            CidadesNovas = novidades.CidadesNovas;
            EstadosNovos = novidades.EstadosNovos;
            RepresentantesNovos = novidades.RepresentantesNovos;
            // The achievements block shows if at least one of the six lists has an entry.
            ConquistasVisivel = ClientesNovos.Count > 0 || ClientesRecuperados.Count > 0 || ClientesInativos.Count > 0
                || CidadesNovas.Count > 0 || EstadosNovos.Count > 0 || RepresentantesNovos.Count > 0;
        }

        private void CarregaRepresentantes(Periodo semana, List<Venda> vendasDaSemana) =>
            CalcularRepresentantesSemAtendimento(semana, vendasDaSemana);

        private Task CarregarIndicadoresAsync(List<Venda> vendasSemana, List<VendaProduto> vendasProdutoSemana, List<Venda> vendasSemanaAnterior, List<VendaProduto> vendasProdutoSemanaAnterior) =>
            Task.Run(() => CalcularIndicadoresDaSemana(vendasSemana, vendasProdutoSemana, vendasSemanaAnterior, vendasProdutoSemanaAnterior));

        private static string DescreverClientesAtendidosPorMes(int? clientesAtendidosPorMes) =>
            AtendimentosPorMesTexto(clientesAtendidosPorMes);
    }
}

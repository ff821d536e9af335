/*
 * Drives loading and navigation for the month summary. The two commands move Mes to the
 * neighbouring month by stepping one day past its bounds and passing that date to GetMes with the
 * allowed period. LoadMesAsync filters sales and their product lines for the month and the
 * comparison month, refreshes the comparison labels, then runs chart, partner, comparison, novelty
 * and indicator loads concurrently, and builds map options only when the map is visible. A shared
 * CancellationTokenSource is replaced on each load, so an earlier run stops at its next token
 * check. _vendasDoMes keeps the latest month's sales for the parameterless LoadMapa().
 */
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Acompanhamento.Controls.MapaVendas;
using ValraRen.Views.Modulos.Acompanhamento.Mes.TipoComparacao;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;

namespace ValraRen.Views.Modulos.Acompanhamento.Mes;

public partial class ResumoMesVM : INotifyPropertyChanged
{
    public ICommand IrParaDataAnterior
    {
        get
        {
            // The day before Inicial falls in the preceding month: an Inicial of March 1 gives Feb
            // 28 or 29, which GetMes turns into a month within PeriodoPermitido.
            return new Command(delegate
            {
                if (Mes != null)
                {
                    Mes = Cyreren.Helpers.Datas.Mes.GetMes(Mes.Inicial.AddDays(-1), _virtualDatabase.PeriodoPermitido);
                }
            });
        }
    }

    public ICommand IrParaProximaData
    {
        get
        {
            return new Command(delegate
            {
                if (Mes != null)
                {
                    // Mirrors the previous command: the day after Final, e.g. March 31 gives April
                    // 1, selects the following month.
                    Mes = Cyreren.Helpers.Datas.Mes.GetMes(Mes.Final.AddDays(1), _virtualDatabase.PeriodoPermitido);
                }
            });
        }
    }

    private async Task LoadMesAsync(Periodo mes, Periodo mesAnterior)
    {
        // Either period missing returns at once, without setting Carregando or cancelling a
        // running load.
        if (mes == null || mesAnterior == null)
        {
            return;
        }

        Carregando = true;

        Log.Information("[Resumo do mês]: Iniciando...");

        // Cancelling before replacing the source makes an older run throw at its next
        // ThrowIfCancellationRequested; the tasks awaited below do not receive the token, so they
        // run to completion.
        _cts.Cancel();
        _cts = new CancellationTokenSource();
        var token = _cts.Token;

        try
        {
            // Kept in a field so LoadMapa() can rebuild the map later without filtering again.
            _vendasDoMes = _virtualDatabase.VendasForaPeriodo.Where(venda => mes.PossuiData(venda.Emissao)).ToList();
            token.ThrowIfCancellationRequested();

            // The Join keeps only product lines whose VendaID matches a sale of the month. A line
            // matching several sales with the same ID would appear once per match.
            var vendasProdutosDoMes = _virtualDatabase.VendasProdutoForaPeriodo
                .Join(_vendasDoMes,
                    vendaProduto => vendaProduto.VendaID,
                    venda => venda.ID,
                    (vendaProduto, venda) => vendaProduto)
                .ToList();

            token.ThrowIfCancellationRequested();

            var vendasMesAnterior = _virtualDatabase.VendasForaPeriodo.Where(venda => mesAnterior.PossuiData(venda.Emissao)).ToList();

            token.ThrowIfCancellationRequested();

            var vendasProdutosMesAnterior = _virtualDatabase.VendasProdutoForaPeriodo
                .Join(vendasMesAnterior,
                    vendaProduto => vendaProduto.VendaID,
                    venda => venda.ID,
                    (vendaProduto, venda) => vendaProduto)
                .ToList();

            token.ThrowIfCancellationRequested();

            // Runs before the concurrent work, using the mes parameter rather than the Mes
            // property.
            AtualizaDescricoesTiposComparacoes(mes);

            // AtualizaMesAnterior reads the Mes property, not the mes argument. An exception from
            // any of the five tasks surfaces here and reaches the catch blocks.
            await Task.WhenAll
            (
                LoadEvolucaoVendasAsync(mes, _vendasDoMes, vendasProdutosDoMes, vendasProdutosMesAnterior),
                LoadPartnersAsync(vendasProdutosDoMes, vendasProdutosMesAnterior),
                Task.Run(() => AtualizaMesAnterior()),
                Task.Run(() => CarregaNovidades(mes, _vendasDoMes)),
                Task.Run(() => AtualizarIndicadoresDoMes(_vendasDoMes, vendasProdutosDoMes, vendasMesAnterior, vendasProdutosMesAnterior))
            );

            token.ThrowIfCancellationRequested();

            if (MapaVisivel)
                LoadMapa(mes, _vendasDoMes);

            Log.Information("[Resumo do mês]: Carregado");
        }
        catch (OperationCanceledException)
        {
            // Cancellation is only logged and not rethrown, so a superseded load ends quietly.
            Log.Information("[Resumo do mês]: Operação cancelada");
        }
        catch (Exception exception)
        {
            Log.Error(exception, "[Resumo do mês]: Erro");
            // Other errors are logged and rethrown. The finally block still clears Carregando.
            throw;
        }
        finally
        {
            Carregando = false;
        }
    }

    private List<Indicador> GetIndicadores(List<Venda> vendas, List<VendaProduto> vendasProduto, List<Venda> vendasAnteriores, List<VendaProduto> vendasProdutoAnteriores)
    {
        // Selection types left out of the indicator list, together with the categories below.
        var naoExibir = new eTipoSelecao[]
        {
                eTipoSelecao.PedidosPorDiaDaSemana,
                eTipoSelecao.TempoDeVidaCliente,
                eTipoSelecao.FrequenciaCompraClienteDia,
                eTipoSelecao.TipoOperacao
        };

        var naoExibirCategorias = new eCategoriaElemento[]
        {
            eCategoriaElemento.KPIClientes,
            eCategoriaElemento.KPIPeriodo,
            eCategoriaElemento.Data
        };

        // Filtering runs sequentially, and the Indicator objects are then built in parallel.
        // OrderBy sorts them by GetOrder.
        var indicadores = ElementoFactory.GetElementos(_virtualDatabase)
            .Where(e => e.PossuiAcesso && !naoExibir.Contains(e.TipoElemento) && !naoExibirCategorias.Contains(e.CategoriaElemento))
            .AsParallel()
            .Select(elemento => new Indicador(elemento, _virtualDatabase, vendas, vendasProduto, vendasAnteriores, vendasProdutoAnteriores))
            .OrderBy(tipo => tipo.TipoSelecao.GetOrder())
            .ToList();

        return indicadores;
    }

    private Cyreren.Helpers.Datas.Mes GetUltimoMesVendas()
    {
        // Without an allowed period, no month is returned.
        if (PeriodoPermitido == null)
            return null;

        var ultimaDataVenda = _virtualDatabase.TodasVendas.Max(v => v.Emissao);
        return Cyreren.Helpers.Datas.Mes.GetMes(ultimaDataVenda, PeriodoPermitido);
    }

    private void AtualizaMesAnterior()
    {
        if (Mes is null)
            return;

        // The selected comparison type decides which period counts as the previous one for the
        // current Mes.
        MesAnterior = TipoComparacaoMesFactory.GetTipoComparacao(TipoComparacaoMes.TipoComparacao).GetMesAnterior(Mes, _virtualDatabase.PeriodoPermitido);
    }

    private static List<TipoComparacaoMesItem> GetTiposComparacoes() => TipoComparacaoMesFactory.GetTiposComparacao().ToList();

    private void SelecionaTipoComparacaoInicial()
    {
        var tipoComparacaoPreferencias = Preferencias.GetPreferencias().ResumoMes_TipoComparacao;
        // Falls back to the first type when the saved preference matches none. First throws if
        // TiposComparacoes is empty.
        TipoComparacaoMes = TiposComparacoes.FirstOrDefault(x => x.TipoComparacao == tipoComparacaoPreferencias) ?? TiposComparacoes.First();
    }

    private void AtualizaDescricoesTiposComparacoes(Periodo mes)
    {
        if (TiposComparacoes == null)
        {
            return;
        }

        foreach (var tipoComparacao in TiposComparacoes)
        {
            // Each comparison type computes its own period for the given month, so every option
            // shows the dates it would compare against.
            var tipoComparacaoPeriodo = TipoComparacaoMesFactory.GetTipoComparacao(tipoComparacao.TipoComparacao).GetMesAnterior(mes, _virtualDatabase.PeriodoPermitido);
            tipoComparacao.DataFormatada = GetDescricaoMesComparacao(tipoComparacaoPeriodo);
        }
    }

    public void LoadMapa()
    {
        if (Mes is null)
            return;

        // Reuses the sales stored by the last LoadMesAsync run.
        LoadMapa(Mes, _vendasDoMes);
    }

    public void LoadMapa(Periodo mes, List<Venda> vendasDoMes)
    {
        // Assigns a new options object instead of mutating the existing one.
        MapaVendasOptions = new MapaVendasOptions
        {
            Database = _virtualDatabase,
            Periodo = mes,
            Vendas = vendasDoMes
        };
    }

    internal static string GetDescricaoMesComparacao(Periodo mes)
    {
        if (mes is null)
        {
            // A null period yields an empty label rather than an exception.
            return "";
        }

        return GetDescricaoDiasMes(mes, true);
    }
}

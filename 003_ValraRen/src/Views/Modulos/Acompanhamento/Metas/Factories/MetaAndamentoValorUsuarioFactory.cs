/*
 * Builds the progress view of a sales goal that is set per user, where progress means how many
 * listed users have reached their own target. The public entry point checks the goal, then calls
 * local functions that all read the same captured goal, virtual database and reference date.
 * GetUsuarios pairs each user's target with sales worked out by GetRealizadoPorUsuario,
 * GetStatusMeta turns the counts into a status, and GetGrafico builds LiveCharts series and axes
 * from the sales evolution. The user list given to the constructor is used both to look up users
 * and to find each user's permission filters.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using LiveChartsCore;
using LiveChartsCore.Drawing;
using LiveChartsCore.Kernel;
using LiveChartsCore.Kernel.Sketches;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Drawing.Geometries;
using LiveChartsCore.SkiaSharpView.Painting;
using LiveChartsCore.SkiaSharpView.Painting.Effects;
using SkiaSharp;
using ValraRen.Helpers.Extensions;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Services.MetaServices;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Services;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Factories;

public class MetaAndamentoValorUsuarioFactory : MetaAndamentoFactory
{
    /// <summary>
    /// User list used for lookup and permission filters; it may be null, and the per-user totals
    /// then come back empty, so every listed user shows zero realized.
    /// </summary>
    private List<UsuarioClienteResponse> _usuarios;
    
    public MetaAndamentoValorUsuarioFactory(List<UsuarioClienteResponse> usuarios)
    {
        _usuarios = usuarios;
    }

    /// <summary>
    /// Uses today as the reference date for the overload below.
    /// </summary>
    public MetaAndamento GetFromMetaResponse(MetaResponse metaResponse, VirtualDatabase.DataModel.Database virtualDatabase)
    {
        return GetFromMetaResponse(metaResponse, virtualDatabase, DateTime.Today.ToDateOnly());
    }
    
    /// <summary>
    /// Validation runs first: a goal not segmented per user, or one with no user targets, throws
    /// before any sales are read.
    /// </summary>
    public MetaAndamento GetFromMetaResponse(MetaResponse metaResponse, VirtualDatabase.DataModel.Database virtualDatabase, DateOnly data)
    {
        ArgumentNullExceptionExtensions.ThrowIfNull(metaResponse, virtualDatabase);
        
        if (metaResponse.Segmentacao != eSegmentacaoMeta.PorUsuario)
            throw new Exception("Segmentação de meta incorreta");
            
        if (metaResponse.Usuarios == null)
            throw new Exception("Meta de usuários obrigatórias");

        // Sums product sale values from the goal's start through the earlier of the reference date
        // and the goal's end.
        decimal faturamento = GetFaturamentoUntilData();
        
        var grafico = GetGrafico();
        // The goal's size is the number of user targets, not a money amount, so ValorMeta,
        // ValorRealizado and ValorPendente below are user counts.
        int quantidadeUsuarios = metaResponse.Usuarios.Valores.Count;
        
        var usuarios = GetUsuarios();
        
        int quantidadeUsuariosMetaAtingida = usuarios.Count(x => x.MetaAtingida);

        // PercentualValorAtingido is a 0–1 fraction: for example 3 of 4 users reaching their
        // targets gives 0.75, and zero targets give 0 rather than dividing by zero.
        return new MetaAndamentoValorUsuario(_usuarios)
        {
            ID = metaResponse.ID,
            Nome = metaResponse.Nome,
            Status = GetStatusMeta(quantidadeUsuarios, quantidadeUsuariosMetaAtingida),
            PercentualValorAtingido = quantidadeUsuarios == 0 ? 0 : Convert.ToSingle(Convert.ToSingle(quantidadeUsuariosMetaAtingida) / quantidadeUsuarios),
            ValorMeta = quantidadeUsuarios,
            ValorRealizado = quantidadeUsuariosMetaAtingida,
            ValorPendente = quantidadeUsuarios - quantidadeUsuariosMetaAtingida,
            DataInicio = metaResponse.DataInicio,
            Prazo = metaResponse.DataFim,
            PercentualPrazoAtingido = MetaAndamentoFactory.GetPercentualPrazoAtingido(metaResponse, data),
            DiasParaPrazoFinal = data.DiasAte(metaResponse.DataFim),
            StatusPrazo = (data < metaResponse.DataInicio ? eStatusPrazo.NaoIniciado : 
                data <= metaResponse.DataFim ? eStatusPrazo.EmAndamento : eStatusPrazo.Finalizado),
            GraficoSeries = grafico.HasValue ? grafico.Value.Item1 : null,
            GraficoXAxes = grafico.HasValue ? grafico.Value.Item2 : null,
            GraficoYAxes = grafico.HasValue ? grafico.Value.Item3 : null,
            AcessoRestrito = metaResponse.Restrito,
            UsuarioClienteID = metaResponse.UsuarioClienteID,
            UsuarioClienteNome = metaResponse.UsuarioClienteNome,
            NomesPeriodos = grafico.HasValue ? grafico.Value.Item4.Select(x => x.ToString()).ToList() : null,
            Observacoes = metaResponse.Observacoes,
            Usuarios = usuarios
        };

        // Each target becomes one row. Realized is capped at the goal's end date, and a user
        // missing from the totals dictionary gets 0.
        List<MetaUsuarioRealizado> GetUsuarios()
        {
            // The end date is the smaller of the reference date and the goal end, so a finished
            // goal never counts sales made after its deadline.
            var realizadoPorUsuario = GetRealizadoPorUsuario(metaResponse.DataInicio, data < metaResponse.DataFim ? data : metaResponse.DataFim);
            
            if (metaResponse.Usuarios == null) return new List<MetaUsuarioRealizado>();
            
            return metaResponse.Usuarios.Valores.Select(usuario => new MetaUsuarioRealizado
            {
                Usuario = this._usuarios.FirstOrDefault(x => x.ID == usuario.UsuarioClienteID)!,
                Meta = usuario.Valor,
                Realizado = realizadoPorUsuario.ContainsKey(usuario.UsuarioClienteID) ? realizadoPorUsuario[usuario.UsuarioClienteID] : 0
            }).ToList();
        }

        // Works out each user's realized sales in parallel, keyed by user ID. Only users from the
        // constructor list that have a target in this goal are included, and ToDictionary throws
        // if that list holds the same ID twice.
        Dictionary<int, decimal> GetRealizadoPorUsuario(DateOnly dataInicial, DateOnly dataFinal)
        {
            if (_usuarios == null) return new Dictionary<int, decimal>();

            return _usuarios.Where(usuario => metaResponse.Usuarios.Valores.Any(x => x.UsuarioClienteID == usuario.ID)).AsParallel().Select(usuario =>
            {
                // A salesperson with no permission sets is credited with the total of all sales from
                // the goal's start up to the reference date.
                if (usuario.Permissoes == null)
                    return (usuario.ID, Convert.ToDecimal(new Valor(virtualDatabase).GetTotal(dataInicial,
                        dataFinal, true)));
                
                // Each permission set becomes one ConjuntoFiltro, and the sales query receives the
                // list of all of them. Inside a set, each permission becomes a Filtro of its type,
                // carrying the ID of the entity found by its value.
                var conjuntosFiltros = usuario.Permissoes.Select(conjuntoPermissoes =>
                {
                    var conjuntoFiltro = new ConjuntoFiltro();
                    conjuntoFiltro.AddRange(conjuntoPermissoes.Select(permissoes =>
                    {
                        // When no entity matches the permission value, the filter is built with ID
                        // 0 and still keeps the raw value.
                        int id = EntidadeFactory.GetNovaInstanciaDeEntidade(permissoes.Tipo)
                            .GetFirstOrDefault(virtualDatabase, permissoes.Valor)?.ID ?? 0;

                        return new Filtro(permissoes.Tipo, id, permissoes.Valor);
                    }));
                    return conjuntoFiltro;
                }).ToList();

                // Sums the value of the sale products that the filter sets return within the date
                // range.
                decimal realizado = virtualDatabase.GetVendasProdutoFromFiltrosTodasAsVendas(conjuntosFiltros, dataInicial, 
                    dataFinal).Sum(x => x.Valor);

                return (usuario.ID, realizado);
                
            }).ToDictionary(x => x.ID, x => x.Item2);
        }

        // Joins each sale to its product lines by sale ID and filters on the sale's emission date,
        // inclusive at both ends.
        decimal GetFaturamentoUntilData()
        {
            var dataFinal = data < metaResponse.DataFim ? data : metaResponse.DataFim;

            return virtualDatabase.TodasVendas.Join(virtualDatabase.TodasVendasProduto, venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                .Where(a => a.venda.Emissao >= metaResponse.DataInicio && a.venda.Emissao <= dataFinal).Sum(a => a.vendaProduto.Valor);
        }

        // Order matters here. A goal not yet started is NaoIniciada even if it has zero targets.
        // Once started, reaching at least as many users as there are targets is Atingida, even
        // after the deadline, so zero targets count as Atingida.
        eStatusMeta GetStatusMeta(int quantidadeUsuarios, int quantidadeUsuariosMetaAtingida)
        {
            if (data < metaResponse.DataInicio) return eStatusMeta.NaoIniciada;

            if (quantidadeUsuariosMetaAtingida >= quantidadeUsuarios) return eStatusMeta.Atingida;

            if (data <= metaResponse.DataFim) return eStatusMeta.EmAndamento;

            return eStatusMeta.NaoAlcancada;
        }
        
        (List<ISeries>, List<Axis>, List<Axis>, List<Periodo>)? GetGrafico()
        {
            // No chart before the goal starts, and none when the evolution has no periods.
            if (metaResponse.DataInicio > data) return null;
            
            var evolucao = GetEvolucao();

            if (evolucao == null || !evolucao.Any()) return null;
            
            // All three series are built from the same evolution, so they have one point per
            // period and line up on the X axis.
            var serieFaturamento = GetSerieFaturamento(evolucao);
            var serieValorMeta = GetSerieValorMeta(evolucao);
            var serieIncrementoIdeal = GetSerieIncrementoIdeal(evolucao);
            var xAxes = GetAxesXPeriodos();
            var yAxes = GetAxesYValores();
            
            // Series order is sales, expected increment, then flat target. The fourth item
            // supplies the period names shown in NomesPeriodos.
            return ([serieFaturamento, serieIncrementoIdeal, serieValorMeta], xAxes, yAxes, evolucao.Select(x => x.periodo).ToList());

            List<Axis> GetAxesXPeriodos()
            {
                // Colours and font come from application resources named TextoSecundario, Bold and
                // Borda, so this needs a running WPF Application that defines them.
                var colorLabelsPaint = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))!);
                var bold = Application.Current.FindResource("Bold").ToString();
                    
                return [
                    new Axis
                    {
                        // Labels are set even though the axis is hidden, one short period name per
                        // evolution point.
                        Labels = evolucao.Select(x => x.periodo.ToShortString()).ToArray(),
                        LabelsPaint = new SolidColorPaint
                        {
                            Color = colorLabelsPaint,
                            FontFamily = bold,
                            IsAntialias = false
                        },
                        TextSize = 11,
                        IsVisible = false,
                        SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))!))
                    }
                ];
            }
        }

        // Gets sales totals per period across the whole goal range, even past the reference date.
        // Inside the lambda, data is the lambda's own parameter, not the reference date, and each
        // period starts and ends on that single date.
        IEnumerable<(Periodo periodo, decimal total)> GetEvolucao()
        {
            var valorElemento = new Valor(virtualDatabase);
            
            return EvolucaoServices.GetEvolucao(virtualDatabase, metaResponse.DataInicio,
                metaResponse.DataFim, (data) => new Periodo(data, data), valorElemento,
                true, true);
        }

        // Y labels use the total format of the Valor element, so ticks are shown the same way as
        // sales totals elsewhere.
        List<Axis> GetAxesYValores()
        {
            return [
                new Axis
                {
                    Labeler = ElementoFactory.GetElemento(ValraRen.Views.Controls.PopupSelecao.eTipoSelecao.Valor, virtualDatabase).FormatoTotal,
                    TextSize = 11,
                    SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))!))
                }
            ];
        }

        // Only periods ending on or before the reference date are plotted, so the sales line stops
        // at that date while the other two series span the full range.
        LineSeries<decimal> GetSerieFaturamento(IEnumerable<(Periodo periodo, decimal total)> faturamentos)
        {
            return new LineSeries<decimal>
            {
                Name = "Vendas",
                Values = faturamentos.Where(x => x.periodo.Final <= data).Select(x => x.total).ToArray(),
                Stroke = new SolidColorPaint
                {
                    StrokeThickness = 3,
                    Color = SKColor.Parse(Application.Current.FindResource("CorPadrao").ToString())
                },
                GeometryFill = null,
                Fill = new LinearGradientPaint(new SKColor(1, 186, 239, 150), new SKColor(1, 211, 239, 20),
                    new SKPoint(0, 0), new SKPoint(0, 1)),
                GeometrySize = 0,
                LineSmoothness = 0,
                ZIndex = 2,
                YToolTipLabelFormatter = value => "Vendas",
                DataLabelsFormatter =
                    value => value.Coordinate.PrimaryValue.ToString("C")
            };
        }
                
        // Straight line climbing evenly to the goal value.
        LineSeries<decimal> GetSerieIncrementoIdeal(IEnumerable<(Periodo periodo, decimal total)> faturamentos)
        {
            int thickness = 2;
            
            // With thickness 2 the dash pattern is 6 units drawn and 6 units skipped.
            var dashEffect =
                new DashEffect([3 *
                                thickness, 3 * thickness], 0);

            var periodos = faturamentos.Count();
            // The period count is never zero here because GetGrafico returns early on an empty
            // evolution. For example, a value of 1000 over 4 periods gives 250 per period.
            decimal metaIncrementoPorPeriodo = metaResponse.Valor / periodos;

            return new LineSeries<decimal>
            {
                Name = "Esperado",
                Values = Enumerable.Range(0, periodos).Select(x => (metaIncrementoPorPeriodo * (x + 1))).ToList(),
                Stroke = new SolidColorPaint
                {
                    Color = SKColor.Parse("#F2BD45"),
                    StrokeCap = SKStrokeCap.Round,
                    StrokeThickness = thickness,
                    PathEffect = dashEffect
                },
                GeometryStroke = null,
                GeometrySize = 0,
                GeometryFill = null,
                Fill = null,
                ZIndex = -999,
                DataPadding = new LiveChartsCore.Drawing.LvcPoint(0, 0),
                YToolTipLabelFormatter = value => "Esperado",
                DataLabelsFormatter =
                    value => value.Coordinate.PrimaryValue.ToString("C")
            };
        }

        // Horizontal dashed line at the goal value, repeated once per period so it covers the same
        // points as the other series.
        LineSeries<decimal> GetSerieValorMeta(IEnumerable<(Periodo periodo, decimal total)> faturamentos)
        {
            int thickness = 2;
            
            var dashEffect =
                new DashEffect([3 *
                                thickness, 3 * thickness], 0);

            return new LineSeries<decimal>
            {
                Name = "Meta",
                Values = Enumerable.Repeat(metaResponse.Valor, faturamentos.Count()).ToList(),
                Stroke = new SolidColorPaint
                {
                    Color = SKColor.Parse("#15CB9A"),
                    StrokeCap = SKStrokeCap.Round,
                    StrokeThickness = thickness,
                    PathEffect = dashEffect
                },
                GeometryStroke = null,
                GeometrySize = 0,
                GeometryFill = null,
                Fill = null,
                ZIndex = 1,
                DataPadding = new LiveChartsCore.Drawing.LvcPoint(0, 0),
                YToolTipLabelFormatter = value => "Meta",
                DataLabelsFormatter =
                    value => value.Coordinate.PrimaryValue.ToString("C")
            };
        }
    }
}

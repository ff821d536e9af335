/*
 * Builds one row per entry in a list of day values. Each row holds the day's value, the previous
 * calendar day's value, both formatted by the caller's formatter, and the evolution between them
 * from CalculadoraKPI.Evolucao. GetEvolucao is lazy, so rows are produced only while they are
 * enumerated.
 */
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs.TipoHistorico;

public class DiaEvolucao : TabelaEvolucao
{

    public DiaEvolucao(DateOnly dia, object valor, string valorFormatado, object valorDiaAnterior, string valorDiaAnteriorFormatado, float evolucaoDiaAnterior)
    {
        Dia = dia;
        Valor = valor;
        ValorFormatado = valorFormatado;
        ValorDiaAnterior = valorDiaAnterior;
        ValorDiaAnteriorFormatado = valorDiaAnteriorFormatado;
        EvolucaoDiaAnterior = evolucaoDiaAnterior;
    }

    public DateOnly Dia { get; set; }
    public object Valor { get; set; }
    public string ValorFormatado { get; set; }
    public object ValorDiaAnterior { get; set; }
    public string ValorDiaAnteriorFormatado { get; set; }
    public float EvolucaoDiaAnterior { get; set; }

    public static IEnumerable<DiaEvolucao> GetEvolucao(IList<DiaValor> diasValores, Func<double, string> stringFormatter)
    {
        foreach (var diaValor in diasValores)
        {
            var diaValorAnterior = GetValorDiaAnterior(diaValor, diasValores);
            // When no entry has the prior date, 0 stands in. For example, with only days 3 and 5,
            // day 5 is compared with 0.
            var valorDiaAnterior = diaValorAnterior?.Valor ?? 0;
            var evolucaoDiaAnterior = CalculadoraKPI.Evolucao(diaValor.Valor, valorDiaAnterior);

            yield return new DiaEvolucao(diaValor.Dia, diaValor.Valor, stringFormatter(Convert.ToDouble(diaValor.Valor)), valorDiaAnterior, stringFormatter(Convert.ToDouble(valorDiaAnterior)), evolucaoDiaAnterior);
        }
    }

    private static DiaValor? GetValorDiaAnterior(DiaValor diaValor, IList<DiaValor> diasValores)
    {
        var diaAnterior = diaValor.Dia.AddDays(-1);
        // The previous day is found by date, not by position, so list order doesn't matter. Each
        // lookup scans the whole list, and with duplicate dates the first match wins.
        return diasValores.FirstOrDefault(x => x.Dia.Equals(diaAnterior));
    }
}

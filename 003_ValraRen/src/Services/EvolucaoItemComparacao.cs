/*
 * Pairs two periods with their values and an evolution figure supplied by the caller, which
 * nothing here computes from or checks against the values.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Services;

public class EvolucaoItemComparacao
{
    public EvolucaoItemComparacao(Periodo periodo1, object valor1, Periodo periodo2, object valor2, float evolucao)
    {
        Periodo1 = periodo1;
        Valor1 = valor1;
        Periodo2 = periodo2;
        Valor2 = valor2;
        Evolucao = evolucao;
    }
    
    public Periodo Periodo1 { get; set; }
    
    /// <summary>
    /// Typed as object, so the constructor accepts any value, including null, without conversion.
    /// </summary>
    public object Valor1 { get; set; }

    public Periodo Periodo2 { get; set; }

    public object Valor2 { get; set; }

    public float Evolucao { get; set; }
}

using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana;

/// <summary>A rep with no sale in the week: clients served per month and days since the last sale.</summary>
public class RepresentanteSemAtendimento
{
    public Representante Representante { get; init; } = null!;
    public int? ClientesAtendidosPorMes { get; init; }
    public string ClientesAtendidosPorMesDescricao { get; init; } = "";
    public int DiasSemAtendimento { get; init; }
    public string DiasSemAtendimentoDescricao { get; init; } = "";
}

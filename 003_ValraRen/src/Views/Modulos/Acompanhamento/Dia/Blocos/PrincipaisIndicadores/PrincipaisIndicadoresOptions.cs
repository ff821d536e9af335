using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.PrincipaisIndicadores;

/// <summary>What the day's main-indicators block shows: the indicators, the day and the database.</summary>
public class PrincipaisIndicadoresOptions
{
    public List<Indicador> Indicadores { get; init; } = [];
    public DateOnly Dia { get; init; }
    public Database Database { get; init; } = null!;
}

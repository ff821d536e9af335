using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas;

/// <summary>One user's goal and what the user achieved (as <see cref="MetaFiltroRealizado"/> per filter).</summary>
public class MetaUsuarioRealizado
{
    public UsuarioClienteResponse Usuario { get; init; } = null!;
    public decimal Meta { get; init; }
    public decimal Realizado { get; init; }
    public float PercentualRealizado => Meta == 0 ? 0 : Convert.ToSingle(Realizado / Meta);
    public bool MetaAtingida => Realizado >= Meta;
}

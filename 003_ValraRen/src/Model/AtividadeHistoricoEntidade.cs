namespace ValraRen.Model;

/// <summary>
/// One dated change of an entity's activity state (it became new, almost inactive, inactive or
/// recovered on Data).
/// </summary>
public record AtividadeHistoricoEntidade(int EntidadeID, DateOnly Data, eTipoAtividade TipoAtividade);

using ValraRen.Services;

namespace ValraRen.Model;

/// <summary>
/// Months without a purchase after which a customer is almost inactive or inactive, and months
/// since the first purchase during which a customer is new. The preferences keep the
/// almost-inactive value as months before inactivity; here it is months without a purchase.
/// </summary>
public class ConfiguracoesAtividade
{
    public int MesesParaSeTornarInativo { get; init; }
    public int MesesParaSeTornarQuaseInativo { get; init; }
    public int MesesConsideradoNovo { get; init; }

    public static ConfiguracoesAtividade GetFromPreferences()
    {
        var preferencias = Preferencias.GetPreferencias();
        return new ConfiguracoesAtividade
        {
            MesesParaSeTornarInativo = preferencias.Atividade_MesesInativo,
            MesesParaSeTornarQuaseInativo = preferencias.Atividade_MesesInativo - preferencias.Atividade_MesesQuaseInativo,
            MesesConsideradoNovo = preferencias.Atividade_MesesNovo
        };
    }
}

/*
 * Holds one customer's record as plain settable properties: identity and registration data,
 * license key and status, plan, user limits, flags for analyses, maps and database permissions,
 * geolocation counters and administrator password. It has no logic of its own; every value comes
 * from whoever fills it.
 */
namespace Cyreren.Services.Model;

public class ClienteCRM
{
    public int ID { get; set; }

    public String? NomeFantasia { get; set; }

    public String? RazaoSocial { get; set; }

    public String? Site { get; set; }

    public String? ChaveLicenca { get; set; }

    public eStatusCliente Status { get; set; }

    public String? CNPJ { get; set; }

    public int RestricaoUsuarios { get; set; }

    public bool LicencaAnalisesHabilitada { get; set; }

    public bool LicencaMapasHabilitada { get; set; }

    public ePlano Plano { get; set; }

    public int GeolocalizacaoInicial { get; set; }
    public int GeolocalizacaoInicialUtilizada { get; set; }
    public int GeolocalizacaoDiaria { get; set; }

    public int Usuarios { get; set; }

    public bool PermiteLogins { get; set; }

    public String? SenhaAdministrador { get; set; }

    public bool PossuiLoginNaNuvem { get; set; }

    public bool PermissaoBancoHabilitada { get; set; }
}

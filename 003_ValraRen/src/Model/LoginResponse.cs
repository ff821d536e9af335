using Cyreren.Services.Model;
using ValraRen.VirtualDatabase.Model;

namespace ValraRen.Model;

/// <summary>
/// Outcome of a sign-in; the other fields are filled only when StatusRetorno is Sucesso.
/// </summary>
public class LoginResponse
{
    public eLoginResponse StatusRetorno { get; set; }
    public Usuario Usuario { get; set; }
    public List<ConjuntoPermissao> Permissoes { get; set; }
    public string Token { get; set; }
    public ClienteCRM Cliente { get; set; }
}

/// <summary>
/// The company API's answer to a sign-in: the user's own fields, the token and the customer
/// (licence holder) the user belongs to.
/// </summary>
public class CrmLoginResponse : UsuarioClienteResponse
{
    public string Login { get; set; }
    public string Token { get; set; }
    public ClienteCRM Cliente { get; set; }

    public static Usuario ConvertToUsuario(CrmLoginResponse resposta) => new()
    {
        Id = resposta.ID,
        Nome = resposta.Nome ?? "",
        Login = resposta.Login ?? resposta.Email ?? "",
        Senha = resposta.Senha ?? "",
        Cargo = resposta.Cargo ?? "",
        Email = resposta.Email ?? "",
        Administrador = resposta.Administrador,
        PermiteExportar = resposta.PermiteExportar,
        PermiteVisualizarValor = resposta.AcessaValor,
        PermiteVisualizarRentabilidade = resposta.AcessaRentabilidade,
        PermiteVisualizarValor1 = resposta.AcessaValorAdicional1,
        PermiteVisualizarValor2 = resposta.AcessaValorAdicional2,
        PermiteVisualizarValor3 = resposta.AcessaValorAdicional3,
        PermiteVisualizarValor4 = resposta.AcessaValorAdicional4,
        PermiteVisualizarValor5 = resposta.AcessaValorAdicional5,
        Perfil = resposta.Perfil
    };
}

using Cyreren.Services.Model;
using ValraRen.VirtualDatabase.Model;

namespace ValraRen.Storages;

/// <summary>
/// What the start learns about the session (the signed-in user, the token and permissions the sign-in
/// returned, the customer, demo or not, and the database file opened), for the screens to read.
/// </summary>
public static class SessionSettings
{
    public static Usuario? Usuario { get; set; }
    public static string? Token { get; set; }
    public static List<ConjuntoPermissao>? Permissoes { get; set; }
    public static ClienteCRM? Cliente { get; set; }
    public static bool EhDemonstracao { get; set; }
    public static string? BancoCaminho { get; set; }
}

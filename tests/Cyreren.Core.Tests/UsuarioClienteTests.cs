/*
 * Walks an administrator through login and user management against the server. The customer record
 * and its users file are set up first. A login then yields the token that every later call takes,
 * and a user is created, listed, read and deleted.
 */
using Cyreren.Core.API;
using Cyreren.Core.Model;
using Xunit;

namespace Cyreren.Core.Tests;

public class UsuarioClienteTests
{
    [Fact]
    public async Task AdministratorSignsInAndManagesTheUsersOfItsCustomer()
    {
        using var servidor = new ServidorCrm();
        // The customer record: ID 7, 5 allowed users, logins permitted; the Usuarios value is read
        // back at the end.
        servidor.Cliente("CHAVE-USUARIOS", "{\"ID\": 7, \"Usuarios\": 5, \"PermiteLogins\": true}");
        File.WriteAllText(Path.Combine(servidor.Dados, "clientes", "CHAVE-USUARIOS", "usuarios.json"),
            "[{\"ID\":1,\"Login\":\"adm\",\"Email\":\"adm@empresa.example\",\"Senha\":\"123\",\"Nome\":\"Adm\",\"Administrador\":true,\"Perfil\":3," +
            "\"Permissoes\":[[{\"Tipo\":2,\"Valor\":\"SP\"}]]}]");

        // A wrong password comes back as a status on the response, not as an exception.
        Assert.Equal(eLoginResponse.SenhaInvalida, (await UsuarioCliente.LoginAsync("adm@empresa.example", "errada")).StatusRetorno);
        var login = await UsuarioCliente.LoginAsync("adm@empresa.example", "123");
        Assert.True(login.Usuario.Administrador);
        Assert.Equal("CHAVE-USUARIOS", login.Cliente.ChaveLicenca);
        // The one stored permission, Tipo 2 with value SP, comes back as eTipoColuna.Estado.
        Assert.Equal(eTipoColuna.Estado, Assert.Single(login.Permissoes).Tipo);

        var novo = await UsuarioCliente.CreateAsync(new UsuarioClienteRequest
        {
            Email = "vendas@empresa.example", Senha = "abc", Nome = "Vendas", Perfil = eUsuarioClientePerfil.Supervisor, Equipe = new[] { 1 }
        }, login.Token);
        Assert.Equal(2, (await UsuarioCliente.GetAll(login.Token)).Count());
        // The new user's team holds ID 1, which resolves to the administrator named Adm.
        Assert.Equal("Adm", Assert.Single((await UsuarioCliente.Get(novo.ID, login.Token)).Equipe).Nome);
        Assert.Equal("SP", (await UsuarioCliente.GetAllWithPermissions(login.Token)).Single(u => u.ID == 1).Permissoes.Single().Single().Valor);
        // Usuarios comes from the customer record set up above, 5.
        Assert.Equal(5, (await Cliente.GetClienteAsync("CHAVE-USUARIOS", login.Token)).Usuarios);

        await UsuarioCliente.DeleteAsync(novo.ID, login.Token);
        // After deletion, Get returns null rather than throwing.
        Assert.Null(await UsuarioCliente.Get(novo.ID, login.Token));
    }
}

/*
 * Customer-tab contract that refreshes asynchronously from a virtual Database and a Cliente, and
 * can raise AdicionarAba.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos;

namespace Views.Modulos.Clientes.Clientes
{
    public interface IAbaCliente
    {
        Task AtualizaAsync(Database virtualDatabase, Cliente cliente);
        event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
    }

}

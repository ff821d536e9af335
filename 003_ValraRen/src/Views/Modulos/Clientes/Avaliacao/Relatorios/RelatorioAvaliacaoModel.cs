/*
 * Carries the customer selection for report events and the settings needed to open an evaluation
 * report.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Clientes.Avaliacao.Relatorios;

public class ClientesSelecionadosEventArgs : EventArgs
{
    /// <summary>
    /// The constructor replaces this empty default with whatever array it receives.
    /// </summary>
    public Cliente[] Clientes { get; private set; } = [];

    public ClientesSelecionadosEventArgs(Cliente[] clientes)
    {
        Clientes = clientes;
    }
}

public class RelatorioAvaliacaoParams
{
    public required Database VirtualDatabase { get; init; }
    public required bool PermiteCompartilhar { get; init; }
}

namespace ValraRen.Model;

/// <summary>
/// Settings that open the client screen (eModulo.Clientes) on one client; the name is the one its
/// callers use.
/// </summary>
public class ConfiguracoesRepresentanteView : IConfiguracoesModulo
{
    public int ClienteID { get; init; }

    public ConfiguracoesRepresentanteView(int clienteID)
    {
        ClienteID = clienteID;
    }
}

/*
 * Holds one customer's row in an RFV report: the entity, an overall grade and three component
 * grades (activity, frequency, average ticket), each with its own description text.
 */
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Clientes.Avaliacao.Relatorios.RFV;

public struct ItemListaRFV
{
    public required Entidade Entidade { get; init; }
    public required Nota NotaGeral { get; init; }
    public required string DescricaoGeral { get; init; }
    public required Nota NotaAtividade { get; init; }
    public required string DescricaoAtividade { get; init; }
    public required Nota NotaFrequencia { get; init; }
    public required string DescricaoFrequencia { get; init; }
    public required Nota NotaTicketMedio { get; init; }
    public required string DescricaoTicketMedio { get; init; }

    /// <summary>
    /// Adds the integer values of the three component grades; NotaGeral is not part of this sum.
    /// </summary>
    public int SomaNotas => (int)NotaAtividade + (int)NotaFrequencia + (int)NotaTicketMedio;
}

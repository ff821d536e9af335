using ValraRen.Model;

namespace ValraRen.Services;

/// <summary>
/// RFV rating of a customer: the overall grade and the grades of recency (last purchase),
/// frequency and average ticket, each with the text that explains it.
/// </summary>
public record Avaliacao(Nota NotaGeral,
                        string DescricaoGeral,
                        Nota NotaAtividade,
                        string DescricaoAtividade,
                        Nota NotaFrequencia,
                        string DescricaoFrequencia,
                        Nota NotaTicketMedio,
                        string DescricaoTicketMedio);

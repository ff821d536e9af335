/*
 * Nests the eModulo enumeration of analysis modules; the class has no other members.
 */
using Cyreren.Analises.Model;

namespace Cyreren.Analises.Model
{
    public class Modulo
    {
        public enum eModulo
        {
            Evolucao,
            Comparação,
            Participação,
            Movimentos,
            Tendências,
            Ranking,
            Inatividade,
            Fotografe
        }
    }
}

/*
 * Pairs an integration progress value with its current status; both can be changed after
 * construction.
 */
namespace Cyreren.Integrador.Model
{
    public class ProgressoIntegracao
    {
        public double Progresso { get; set; }

        public eStatusIntegracao StatusIntegracao { get; set; }

        public ProgressoIntegracao(double progresso, eStatusIntegracao statusIntegracao)
        {
            this.Progresso = progresso;
            this.StatusIntegracao = statusIntegracao;
        }
    }
}

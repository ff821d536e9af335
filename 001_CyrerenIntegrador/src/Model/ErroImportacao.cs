/*
 * Records one import error: the line number, the error type and the offending content. Descricao
 * is not stored; it is read from the error type's description on each access.
 */
using Cyreren.Core.Extensions;

namespace Cyreren.Integrador.Model
{
    public class ErroImportacao
    {
        public eTipoErro TipoErro { get; set; }

        public int NumeroLinha { get; set; }

        public string Conteudo { get; set; }

        public string Descricao
        {
            get
            {
                return this.TipoErro.GetDescription();
            }
        }

        public ErroImportacao(int numeroLinha, eTipoErro tipoErro, string conteudo)
        {
            this.NumeroLinha = numeroLinha;
            this.TipoErro = tipoErro;
            this.Conteudo = conteudo;
        }
    }
}

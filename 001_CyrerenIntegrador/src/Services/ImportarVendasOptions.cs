/*
 * Holds the flags that control a sales import. Because it is a struct, it is copied when passed,
 * and a default value has every bool false and the separator at its enum's zero value.
 */
using Cyreren.Integrador.Model;

namespace Cyreren.Integrador.Services
{
    public struct ImportarVendasOptions
    {
        public bool ApagarVendasExistentes { get; set; }
        public bool EnviarParaANuvem { get; set; }
        public bool EnviarParaMobile { get; set; }
        public bool AdicionaDataExistente { get; set; }
        public bool PossuiCabecalho { get; set; }
        public eSeparadorDecimal SeparadorDecimal { get; set; }
        public bool Normaliza { get; set; }
        public bool Automatico { get; set; }
    }
}

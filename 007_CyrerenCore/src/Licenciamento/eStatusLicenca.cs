/*
 * Lists the license states, each with display text in its Description attribute; Validado is value
 * 0.
 */
using System.ComponentModel;

namespace Cyreren.Core.Licenciamento {
    public enum eStatusLicenca {
        [Description("Completa")]
        Validado,
        [Description("Demonstração")]
        Demonstracao,
        [Description("Não habilitada")]
        LicencaBloqueada
    }
}

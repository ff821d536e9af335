/*
 * ABC classes A, B and C, each carrying a Description text.
 */
using System.ComponentModel;

namespace ValraRen.Model;

public enum eClassificacaoABC
{
    [Description("Classe A")] ClasseA,
    [Description("Classe B")] ClasseB,
    [Description("Classe C")] ClasseC
}

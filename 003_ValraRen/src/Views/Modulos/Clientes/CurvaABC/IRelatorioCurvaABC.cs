/*
 * Extends IRelatorio with a settable percentages flag, an eTipoSelecao ranking choice and three
 * integer class settings, ClasseA to ClasseC.
 */
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Views.Modulos.Clientes.CurvaABC
{
    public interface IRelatorioCurvaABC : IRelatorio
    {
        bool ExibirPercentuais { get; set; }

        eTipoSelecao ClassificarPor { get; set; }

        int ClasseA { get; set; }
        int ClasseB { get; set; }
        int ClasseC { get; set; }
    }
}

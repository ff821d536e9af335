/*
 * Extends IRelatorio with one settable flag for showing percentage columns.
 */
using ValraRen.Views.Pagina;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas
{
    public interface IRelatorioVendas : IRelatorio
    {
        bool ExibeColunasPercentual { get; set; }
    }
}

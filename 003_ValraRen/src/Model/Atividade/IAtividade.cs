/*
 * Activity kind with its eTipoAtividade value, singular and plural labels, and background and
 * foreground brushes.
 */
using System.Windows.Media;

namespace ValraRen.Model.Atividade;

public interface IAtividade
{
    eTipoAtividade TipoAtividade { get; }
    string DescricaoSingular { get; }
    string DescricaoPlural { get; }
    SolidColorBrush BackgroundColor { get; }
    SolidColorBrush ForegroundColor { get; }
}

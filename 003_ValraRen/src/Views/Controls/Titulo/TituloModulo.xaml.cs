/*
 * Code-behind for a module heading that shows a title, subtitle and description, with a button
 * that opens a manual link in the default browser only when a link is set.
 */
#nullable enable

using System.ComponentModel;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Controls.Titulo;

/// <summary>
/// Título versão texto dos módulos.
/// </summary>
public partial class TituloModulo : UserControl, INotifyPropertyChanged
{
    public string Titulo { set; get; } = string.Empty;

    public string Subtitulo { set; get; } = string.Empty;

    public string Descricao { set; get; } = string.Empty;
    public string DescricaoTratada => Descricao.Replace("\\n", Environment.NewLine);

    public string? LinkManual { set; get; } = string.Empty;
    public bool PossuiLink => string.IsNullOrEmpty(LinkManual) == false;

    public TituloModulo()
    {
        InitializeComponent();
    }

    public event PropertyChangedEventHandler? PropertyChanged;

    private void Botao_Click(object sender, RoutedEventArgs e)
    {
        if (PossuiLink == false)
            return;

        // Shell execution lets the operating system open the URL with its default handler, and the
        // fixed query string is appended directly to the link text.
        Process.Start(new ProcessStartInfo(LinkManual + "?utm_source=aplicativo-titulo-modulo")
        {
            UseShellExecute = true
        });
    }
}

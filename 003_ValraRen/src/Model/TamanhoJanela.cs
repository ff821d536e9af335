/*
 * Value type holding two doubles, Altura and Largura, both required, so each must be set when an
 * instance is initialized.
 */
using System.Runtime.CompilerServices;
using System.Text.Json.Serialization;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Model;

public struct TamanhoJanela
{
    public required double Altura { get; set; }
    public required double Largura { get; set; }
}

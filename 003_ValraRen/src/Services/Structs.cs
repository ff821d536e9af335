/*
 * Two positional records pair a selection type with a weight or a start time.
 */
using ValraRen.Views.Controls.PopupSelecao;
namespace ValraRen.Services;

public record TipoPeso( Views.Controls.PopupSelecao.eTipoSelecao Tipo, double Peso );
public record TipoAtual( Views.Controls.PopupSelecao.eTipoSelecao Tipo, DateTime Inicio );

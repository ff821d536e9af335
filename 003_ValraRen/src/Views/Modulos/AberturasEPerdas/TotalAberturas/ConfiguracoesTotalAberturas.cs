/*
 * Carries the selection element type for a module's settings, fixed once at construction or
 * initialization.
 */
using ValraRen.Model;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Views.Modulos.AberturasEPerdas.TotalAberturas;

public class ConfiguracoesTotalAberturas : IConfiguracoesModulo
{
		public ConfiguracoesTotalAberturas(eTipoSelecao elemento)
		{
				this.Elemento = elemento;
		}

		public eTipoSelecao Elemento { get; init; }
}

/*
 * Event data that passes a clicked order's numeric ID and its note string to handlers.
 */
using System;

namespace ValraRen.Views.Modulos.Acompanhamento.Controls.MaioresPedidos;

public class PedidoClicadoEventArgs : EventArgs
{
		public PedidoClicadoEventArgs(int id, string nota)
		{
				this.ID = id;
				this.Nota = nota;
		}

		/// <summary>
		/// Private setters keep both values fixed after construction.
		/// </summary>
		public int ID { get; private set; }
		public string Nota { get; private set; }
}

/*
 * Groups the database, period and sales list for a sales map; `required` makes every initializer
 * set all three.
 */
using System.Collections.Generic;
using Cyreren.Helpers.Datas;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Acompanhamento.Controls.MapaVendas;

public class MapaVendasOptions
{
		public required Database Database { get; init; }
		public required Periodo Periodo { get; init; }
		public required List<Venda> Vendas { get; init; }
}

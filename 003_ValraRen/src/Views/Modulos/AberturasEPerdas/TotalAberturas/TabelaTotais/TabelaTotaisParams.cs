/*
 * Bundles the inputs for a totals table: client first- and last-sale records per entity, an
 * optional filter, and a month count.
 */
using System.Collections.Generic;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using global::Views.Modulos.AberturasEPerdas.TotalAberturas;

namespace ValraRen.Views.Modulos.AberturasEPerdas.TotalAberturas.TabelaTotais;

public class TabelaTotaisParams
{
		public Dictionary<Entidade, ClientePrimeiraUltimaVenda[]>? EntidadesAberturas { get; init; }
		public IElementoFiltro? Elemento { get; init; }
		/// <summary>
		/// Defaults to 0 when an initializer leaves it unset.
		/// </summary>
		public int MesesFidelizacao { get; init; }
}

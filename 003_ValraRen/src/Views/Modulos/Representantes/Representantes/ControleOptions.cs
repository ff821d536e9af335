/*
 * Groups the database, a representative ID and that representative's sales and sale items; every
 * property is required, so an object initializer must set all four.
 */
using ValraRen.VirtualDatabase.DataModel;
using System.Collections.Generic;

namespace ValraRen.Views.Modulos.Representantes.Representantes;

public class ControleOptions
{
    public required Database Database { get; init; }
    public required int RepresentanteID { get; init; }
    public required List<Venda> VendasDoRepresentante { get; init; }
    public required List<VendaProduto> VendasProdutosDoRepresentante { get; init; }
}

using Cyreren.Services.Model;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Services;

namespace ValraRen.Services;

/// <summary>
/// A named set of filters saved in the preferences: each value is the filter's type and the name
/// of the entity it selects.
/// </summary>
public class ConjuntoFiltros(Guid id, string nome, List<(eTipo, string?)> valores)
{
    public Guid ID { get; set; } = id;
    public string Nome { get; set; } = nome;
    public List<(eTipo, string?)> Valores { get; set; } = valores;

    /// <summary>
    /// The filters of this set that exist in the database: for each value, the entities of its
    /// type that carry that name.
    /// </summary>
    public IEnumerable<Filtro> GetFiltros(Database database) =>
        Valores.SelectMany(valor => EntidadeFactory.GetTabelas(valor.Item1, database).TabelaTodosElementos
                                                   .Where(entidade => entidade.Nome == valor.Item2)
                                                   .Select(entidade => new Filtro(valor.Item1, entidade.ID, entidade.Nome)))
               .ToList();
}

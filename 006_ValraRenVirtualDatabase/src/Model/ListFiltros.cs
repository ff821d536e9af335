/*
 * Keeps a list of Filtro values and raises FiltrosAlterados after changes made through its own add
 * and remove methods. AdicionarFiltros first drops every existing filter whose Tipo appears among
 * the incoming ones, so each incoming Tipo ends up holding only the new filters. Changes made
 * through the inherited List methods raise no event.
 */
using System.Collections;

using Cyreren.Services.Model;

namespace ValraRen.VirtualDatabase.Model
{
    public class ListFiltros : List<Filtro>, ICloneable
    {
        public event EventHandler? FiltrosAlterados;

        public ListFiltros()
        {
        }

        public void AdicionarFiltro(Filtro filtro)
        {
            Add(filtro);
            FiltrosAlterados?.Invoke(this, EventArgs.Empty);
        }

        public void AdicionarFiltros(IEnumerable<Filtro> filtros)
        {
            // Example: with two Cliente filters and one Marca filter present, adding one Cliente
            // filter leaves the Marca filter plus the new one.
            RemoveTipoFiltro(filtros.Select(f => f.Tipo).Distinct());
            AddRange(filtros);
            FiltrosAlterados?.Invoke(this, EventArgs.Empty);
        }

        public void RemoveFiltro(Filtro filtro)
        {
            Remove(filtro);
            FiltrosAlterados?.Invoke(this, EventArgs.Empty);
        }

        public void RemoveTipoFiltro(eTipo tipo)
        {
            RemoveAll(f => f.Tipo == tipo);
            FiltrosAlterados?.Invoke(this, EventArgs.Empty);
        }

        public void RemoveTipoFiltro(IEnumerable<eTipo> tipos)
        {
            // Raises no event of its own; AdicionarFiltros raises one after its AddRange.
            RemoveAll(f => tipos.Contains(f.Tipo));
        }

        public bool ExisteFiltro(eTipo tipo)
        {
            return this.Any(f => f.Tipo == tipo);
        }

        public object Clone()
        {
            ListFiltros result = new();
            // Builds a new Filtro for each entry; subscribers of FiltrosAlterados are not carried
            // over to the copy.
            result.AddRange(this.Select(f => new Filtro(f.Tipo, f.Id.Value, f.Valor)));
            return result;
        }
    }
}

/*
 * Reads, adds and removes filter sets held in the injected preferences object. Each change is
 * written back through the Filtros_Conjuntos property and then persisted with Salvar.
 */
using ValraRen.Model;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Services
{
    public class ConjuntoFiltrosServices
    {
        private readonly IPreferencias _preferencias;
        public ConjuntoFiltrosServices(IPreferencias preferencias)
        {
            _preferencias = preferencias ?? throw new ArgumentNullException(nameof(preferencias));
        }

        public IEnumerable<ConjuntoFiltros> GetAll()
        {
            return _preferencias.Filtros_Conjuntos;
        }

        public ConjuntoFiltros Get(Guid id)
        {
            // Returns null when no set has this ID.
            return _preferencias.Filtros_Conjuntos.FirstOrDefault(x => x.ID == id);
        }

        public void Create(ConjuntoFiltros conjuntoFiltros)
        {
            var conjuntos = _preferencias.Filtros_Conjuntos;
            // The ID is not checked, so a set whose ID already exists is added again. Get and
            // Delete then act only on the first match.
            conjuntos.Add(conjuntoFiltros);
            // The list is assigned back before Salvar, so the change goes through the property
            // setter even if the getter hands out a copy.
            _preferencias.Filtros_Conjuntos = conjuntos;
            _preferencias.Salvar();
        }

        public void Delete(Guid id)
        {
            var conjuntos = _preferencias.Filtros_Conjuntos;
            // An unknown ID throws a plain Exception before anything is removed or saved.
            var entityToRemove = conjuntos.FirstOrDefault(conjunto => conjunto.ID == id)
                                 ?? throw new Exception("Conjunto de filtros não encontrado");
            
            conjuntos.Remove(entityToRemove);
            _preferencias.Filtros_Conjuntos = conjuntos;
            _preferencias.Salvar();
        }
    }
}

/*
 * Carries the report filters a user selected, storing the caller's list reference itself.
 */
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Collections.Generic;
using System.Security.Claims;

namespace ValraRen.Views.Modulos {
    public class FiltrosSelecionadosRelatorioEventArgs {
        public List<Filtro> Filtros { get; set; }
        public FiltrosSelecionadosRelatorioEventArgs(List<Filtro> filtros) {
            this.Filtros = filtros;
        }
        /// <summary>
        /// The parameterless form leaves Filtros null rather than empty, so readers must check for
        /// null before iterating.
        /// </summary>
        public FiltrosSelecionadosRelatorioEventArgs() {
            this.Filtros = null;
        }
    }
}

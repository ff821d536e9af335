/*
 * Carries a report's selected date as display text together with a Periodo. Both values come from
 * the constructor but stay publicly settable.
 */
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Security.Claims;

namespace ValraRen.Views.Modulos {
    public class DataSelecionadaRelatorioEventArgs {
        public string Texto { get; set; }
        public Periodo Periodo { get; set; }

        /// <summary>
        /// Values are stored as given, with no checks.
        /// </summary>
        public DataSelecionadaRelatorioEventArgs(string texto, Periodo periodo) {
            Texto = texto;
            Periodo = periodo;
        }
    }
}

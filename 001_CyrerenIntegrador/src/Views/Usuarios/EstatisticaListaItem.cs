using System;
using Cyreren.Integrador.Helpers.Extensions;

namespace Cyreren.Integrador.Views.Usuarios
{
    /// <summary>
    /// One row of the usage report (v2/clientes/usuarios/relatoriousabilidade), one column each in
    /// the grid of EstatisticasView.
    /// </summary>
    public class EstatisticaListaItem
    {
        public string Nome { get; set; }

        public string Email { get; set; }

        public string Cargo { get; set; }

        public DateTime UltimoAcesso { get; set; }

        public string DescricaoUltimoAcesso => UltimoAcesso == DateTime.MinValue ? "" : UltimoAcesso.GetEllapsedTimeDescription();

        public int Acessos { get; set; }

        public bool AcessouComputador { get; set; }

        public bool AcessouCelular { get; set; }
    }
}

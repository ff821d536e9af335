using System;
using Cyreren.Integrador.Helpers.Extensions;

namespace Cyreren.Integrador.Views.Usuarios
{
    /// <summary>
    /// One row of the usage report (v2/clientes/usuarios/relatoriousabilidade). The grid of
    /// EstatisticasView shows the properties in this order; the Excel export leaves out the fifth,
    /// the description of the last access.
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

/*
 * TagFiltroParams carries init-only settings for a filter tag: a Titulo, a Tipo from the services
 * model, and a list of string Valores.
 */
using System.Windows;
using System.Windows.Controls;
using Cyreren.Services.Model;

namespace ValraRen.Controls.Filtros
{
    public class TagFiltroParams
    {
        public required string Titulo { get; init; }
        public required Tipo Tipo { get; init; }
        public required List<string> Valores { get; init; }
    }
}

/*
 * Holds one user account whose values are set only through object initializers. Every Permite flag
 * defaults to true, so an initializer that omits a flag grants that permission.
 */
using Cyreren.Services.Model;
namespace ValraRen.VirtualDatabase.Model
{
    public class Usuario
    {
        public int Id { get; init; }
        /// <summary>
        /// Text fields start as empty strings rather than null.
        /// </summary>
        public string Nome { get; init; } = "";
        public string Login { get; init; } = "";
        public string Senha { get; init; } = "";
        public string Cargo { get; init; } = "";
        public string Email { get; init; } = "";
        /// <summary>
        /// Defaults to false, unlike the Permite flags below.
        /// </summary>
        public bool Administrador { get; init; }
        public bool PermiteExportar { get; init; } = true;
        public bool PermiteVisualizarValor { get; init; } = true;
        public bool PermiteVisualizarRentabilidade { get; init; } = true;
        public bool PermiteVisualizarValor1 { get; init; } = true;
        public bool PermiteVisualizarValor2 { get; init; } = true;
        public bool PermiteVisualizarValor3 { get; init; } = true;
        public bool PermiteVisualizarValor4 { get; init; } = true;
        public bool PermiteVisualizarValor5 { get; init; } = true;
        public eUsuarioClientePerfil Perfil { get; init; }
    }
}

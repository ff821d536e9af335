namespace Cyreren.Core.Model {
    /// <summary>
    /// Starts at 1, so a default 0 matches no profile.
    /// </summary>
    public enum eUsuarioClientePerfil {
        Usuario = 1,
        Supervisor = 2,
        Administrador = 3,
        /// <summary>The name the Integrador uses for the plain user profile.</summary>
        Comum = Usuario,
        /// <summary>Profiles not restricted by sales permissions.</summary>
        OutrosPerfis = 4
    }
}

/*
 * Pairs a UsuarioCliente with a selection flag so a user can be listed with its own check state;
 * both values can be given together through the two-argument constructor or set separately later.
 */
using Cyreren.Core.API;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Cyreren.Integrador.Views.Usuarios
{
    public class EquipeUsuario : INotifyPropertyChanged
    {
        #region Propriedades

        private UsuarioCliente _usuario;
        public UsuarioCliente Usuario
        {
            get { return _usuario; }
            set
            {
                // Equals uses the type's own equality, so assigning an equal instance keeps the
                // current reference instead of replacing it.
                if (Equals(_usuario, value))
                    return;
                _usuario = value;
            }
        }

        private bool _selecionado;
        public bool Selecionado
        {
            get { return _selecionado; }
            set
            {
                if (_selecionado == value)
                    return;
                _selecionado = value;
            }
        }
        #endregion

        public EquipeUsuario()
        {
        }

        public EquipeUsuario(UsuarioCliente usuario, bool selecionado)
        {
            Usuario = usuario;
            Selecionado = selecionado;
        }

        public event PropertyChangedEventHandler PropertyChanged;
    }
}

/*
 * Pairs a Tipo with the permission names granted for it. PossuiPermissao is computed on each read
 * from the current collection, so adding or removing names changes it without any reassignment.
 * The collection passed in is stored directly and not copied.
 */
using Cyreren.Core.Model;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;

namespace Cyreren.Integrador.Views.Usuarios
{
    public class TipoPermissao : INotifyPropertyChanged
    {
        public TipoPermissao(Tipo tipo, ObservableCollection<string> permissoes)
        {
            Tipo = tipo;
            Permissoes = permissoes;
        }

        private Tipo _tipo;
        public Tipo Tipo
        {
            get { return _tipo; }
            set
            {
                if (Equals(_tipo, value))
                    return;
                _tipo = value;
            }
        }

        private ObservableCollection<string> _permissoes;
        public ObservableCollection<string> Permissoes
        {
            get { return _permissoes; }
            set
            {
                if (Equals(_permissoes, value))
                    return;
                _permissoes = value;
            }
        }

        /// <summary>
        /// True when at least one permission name is present. Any throws if Permissoes was set to
        /// null.
        /// </summary>
        public bool PossuiPermissao
        {
            get { return Permissoes.Any(); }
        }

        public event PropertyChangedEventHandler PropertyChanged;
    }
}

using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace Cyreren.Integrador.Views.Usuarios
{
    /// <summary>
    /// One value of a dimension in frmEditarPermissoes, checked when the user may see it.
    /// </summary>
    public class PermissaoItemLista : INotifyPropertyChanged
    {
        public string Valor { get; set; }

        public bool Selecionado { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// One item per value of the dimension, in the order given, checked when the value is
        /// among itensSelecionados.
        /// </summary>
        public static List<PermissaoItemLista> GetItems(Dictionary<int, string> lista, string[] itensSelecionados)
        {
            var selecionados = new HashSet<string>(itensSelecionados ?? new string[0]);

            return lista.Values
                .Select(valor => new PermissaoItemLista { Valor = valor, Selecionado = selecionados.Contains(valor) })
                .ToList();
        }
    }
}

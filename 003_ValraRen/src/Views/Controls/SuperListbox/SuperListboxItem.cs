/*
 * A list entry that holds display text, a grouping category, an icon, either an element or a
 * filter-set ID, and a collection of string values. Every property notifies through Notify, and
 * the values collection is watched so PossuiValores is announced again whenever strings are added
 * or removed. Text, category and icon can only be set during construction or object
 * initialization, while the element, the filter-set ID and the values stay writable.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Windows.Media;
using ValraRen.Helpers;
using ValraRen.Model.Elemento;

namespace ValraRen.Views.Controls.SuperListbox
{
    /// <summary>
    /// Item para inclusão ao <see cref="SuperListboxControl" />.
    /// </summary>
    public class SuperListboxItem : NotifyBase
    {
        /// <summary>
        /// Even the empty constructor assigns Valores through its setter, and that setter is what
        /// hooks the collection-change handler; the field initializer's collection is never
        /// subscribed on its own.
        /// </summary>
        public SuperListboxItem()
        {
            Valores = new ObservableCollection<string>();
        }

        /// <summary>
        /// Delegates with an empty list, so Valores starts empty and PossuiValores is false.
        /// </summary>
        public SuperListboxItem(string texto, string categoria, IElemento elemento, ImageSource icone) : this(texto, categoria, elemento, icone, new List<string>())
        {
            
        }

        public SuperListboxItem(string texto, string categoria, IElemento elemento, ImageSource icone, IEnumerable<string> valores)
        {
            Texto = texto;
            Categoria = categoria;
            Elemento = elemento;
            Icone = icone;

            // Copies the given strings into a new collection, so later changes to the caller's
            // sequence do not show up here.
            Valores = new ObservableCollection<string>(valores);
        }

        /// <summary>
        /// The alternative to the element constructor: it sets ConjuntoFiltroID and leaves Elemento
        /// null.
        /// </summary>
        public SuperListboxItem(string texto, string categoria, Guid conjuntoFiltroID, ImageSource icone, IEnumerable<string> valores)
        {
            Texto = texto;
            Categoria = categoria;
            ConjuntoFiltroID = conjuntoFiltroID;
            Icone = icone;

            Valores = new ObservableCollection<string>(valores);
        }
        
        private readonly string categoria;
        /// <summary>
        /// Categoria utilizada para agrupar os itens no <see cref="SuperListboxControl" />.
        /// </summary>
        public string Categoria
        {
            get => categoria;
            // An init accessor may assign the readonly field, so the category is fixed once
            // construction ends; an equal value skips the notification.
            init
            {
                if (string.Equals(categoria, value, StringComparison.Ordinal))
                    return;

                categoria = value;

                Notify(nameof(Categoria));
            }
        }

        private readonly string texto;
        /// <summary>
        /// Texto exibido no <see cref="SuperListboxControl" />.
        /// </summary>
        public string Texto
        {
            get => texto;
            init
            {
                if (string.Equals(texto, value, StringComparison.Ordinal))
                    return;

                texto = value;

                Notify(nameof(Texto));
            }
        }

        private readonly ImageSource icone;
        /// <summary>
        /// Ícone exibido no <see cref="SuperListboxControl" />.
        /// </summary>
        public ImageSource Icone
        {
            get => icone;
            init
            {
                if (Equals(icone, value))
                    return;

                icone = value;

                Notify(nameof(Icone));
            }
        }

        private IElemento elemento;
        /// <summary>
        /// Elemento associado ao <see cref="SuperListboxItem" />.
        /// </summary>
        public IElemento Elemento
        {
            get => elemento;
            set
            {
                if (Equals(elemento, value))
                    return;

                elemento = value;

                Notify(nameof(Elemento));
            }
        }

        private ObservableCollection<string> valores = new();

        public ObservableCollection<string> Valores
        {
            get => valores;
            set
            {
                // Collections are compared by reference. Assigning the same instance does nothing,
                // while a different instance with the same contents still swaps the subscription.
                if (Equals(valores, value))
                    return;

                // Unhooks the old collection first, so after being replaced it no longer raises
                // PossuiValores for this item.
                if (valores != null)
                    valores.CollectionChanged -= OnValoresCollectionChanged;

                valores = value;

                if (valores != null)
                    valores.CollectionChanged += OnValoresCollectionChanged;

                // PossuiValores depends on the new collection's count, so it is announced again
                // together with Valores.
                Notify(nameof(PossuiValores));
                Notify(nameof(Valores));
            }
        }

        /// <summary>
        /// Example: adding one string to an empty collection fires CollectionChanged, the handler
        /// notifies, and this then reads 1 &gt; 0, which is true.
        /// </summary>
        public bool PossuiValores => Valores.Count > 0;

        private void OnValoresCollectionChanged(object sender, NotifyCollectionChangedEventArgs e) => Notify(nameof(PossuiValores));

        private Guid? conjuntoFiltroID;
        /// <summary>
        /// ID do conjunto de filtros associado ao <see cref="SuperListboxItem" />.
        /// </summary>
        public Guid? ConjuntoFiltroID
        {
            get => conjuntoFiltroID;
            set
            {
                if (Equals(conjuntoFiltroID, value))
                    return;

                conjuntoFiltroID = value;

                Notify(nameof(ConjuntoFiltroID));
            }
        }

        #region INotifyPropertyChanged

        public new event PropertyChangedEventHandler PropertyChanged;

        #endregion
    }
}

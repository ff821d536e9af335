/*
 * Binds slot 3 of the VendaCampo family. It reports eTipo.VendaCampo3 and
 * eTipoSelecao.VendaCampo3, resolves icon and colour from resource keys ending in 3, and returns
 * the three VendasCampos3 collections of the Database it is given. Construction just passes the
 * database to VendaCampo.
 */
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using Cyreren.Services.Model;
using System.Collections.Generic;
using System.Windows.Media;

namespace ValraRen.Model.Elemento
{
    public class VendaCampo3 : VendaCampo
    {
        public VendaCampo3(Database virtualDatabase) : base(virtualDatabase)
        {
        }

        public override eTipo? TipoBanco
        {
            get { return eTipo.VendaCampo3; }
        }

        public override eTipoSelecao TipoElemento
        {
            get { return eTipoSelecao.VendaCampo3; }
        }

        /// <summary>
        /// Resolved through FindResource on each access. This throws when the key is not defined,
        /// and the cast throws when the resource has another type.
        /// </summary>
        public override ImageSource Icone
        {
            get { return (ImageSource)App.Current.FindResource("IconePedidoAdicional3"); }
        }

        public override SolidColorBrush Cor
        {
            get { return (SolidColorBrush)App.Current.FindResource("CorIconePedidoAdicional3"); }
        }

        /// <summary>
        /// Depends only on the argument, not on the database passed to the constructor.
        /// </summary>
        public override IEnumerable<Entidade> GetTabela(Database database)
        {
            return database.VendasCampos3;
        }

        /// <summary>
        /// Returns the Todas-prefixed collection, the companion of GetTabela. Their contents are
        /// defined by Database, not here.
        /// </summary>
        public override IEnumerable<Entidade> GetTabelaTotal(Database database)
        {
            return database.TodasVendasCampos3;
        }
        public override IEnumerable<Entidade> GetTabelaForaPeriodo(Database database)
        {
            return database.VendasCampos3ForaPeriodo;
        }
    }
}

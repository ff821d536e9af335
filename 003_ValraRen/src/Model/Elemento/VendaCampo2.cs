/*
 * Binds slot 2 of the VendaCampo family to its tags, resources and data. It returns
 * eTipo.VendaCampo2 and eTipoSelecao.VendaCampo2, looks up icon and colour resources with keys
 * ending in 2, and exposes three VendasCampos2 collections of a Database. The base class receives
 * the constructor's database.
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
    public class VendaCampo2 : VendaCampo
    {
        public VendaCampo2(Database virtualDatabase) : base(virtualDatabase)
        {
        }

        public override eTipo? TipoBanco
        {
            get { return eTipo.VendaCampo2; }
        }

        public override eTipoSelecao TipoElemento
        {
            get { return eTipoSelecao.VendaCampo2; }
        }

        /// <summary>
        /// The resource is fetched from App.Current on every read. An absent key makes FindResource
        /// throw, and a resource of another type makes the cast throw.
        /// </summary>
        public override ImageSource Icone
        {
            get { return (ImageSource)App.Current.FindResource("IconePedidoAdicional2"); }
        }

        public override SolidColorBrush Cor
        {
            get { return (SolidColorBrush)App.Current.FindResource("CorIconePedidoAdicional2"); }
        }

        /// <summary>
        /// Uses the argument's collections rather than the database handed to the constructor.
        /// </summary>
        public override IEnumerable<Entidade> GetTabela(Database database)
        {
            return database.VendasCampos2;
        }

        /// <summary>
        /// Returns the Todas-prefixed counterpart of GetTabela. Which rows each collection contains
        /// is decided inside Database.
        /// </summary>
        public override IEnumerable<Entidade> GetTabelaTotal(Database database)
        {
            return database.TodasVendasCampos2;
        }
        public override IEnumerable<Entidade> GetTabelaForaPeriodo(Database database)
        {
            return database.VendasCampos2ForaPeriodo;
        }
    }
}

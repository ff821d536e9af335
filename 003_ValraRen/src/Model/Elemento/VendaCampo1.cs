/*
 * Binds slot 1 of the VendaCampo family to its tags, resources and data. It reports
 * eTipo.VendaCampo1 and eTipoSelecao.VendaCampo1, takes its icon and colour from keys ending in 1,
 * and reads three VendasCampos1 collections from a Database. The constructor only forwards the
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
    public class VendaCampo1 : VendaCampo
    {
        public VendaCampo1(Database virtualDatabase) : base(virtualDatabase)
        {
        }

        public override eTipo? TipoBanco
        {
            get { return eTipo.VendaCampo1; }
        }

        public override eTipoSelecao TipoElemento
        {
            get { return eTipoSelecao.VendaCampo1; }
        }

        /// <summary>
        /// FindResource looks the key up in the running application's resources on each read. It
        /// throws if the key is missing, and the cast throws if the resource has another type.
        /// </summary>
        public override ImageSource Icone
        {
            get { return (ImageSource)App.Current.FindResource("IconePedidoAdicional1"); }
        }

        public override SolidColorBrush Cor
        {
            get { return (SolidColorBrush)App.Current.FindResource("CorIconePedidoAdicional1"); }
        }

        /// <summary>
        /// Reads from the Database passed as the argument, not from the one given to the
        /// constructor.
        /// </summary>
        public override IEnumerable<Entidade> GetTabela(Database database)
        {
            return database.VendasCampos1;
        }

        /// <summary>
        /// This is the counterpart of GetTabela that returns the Todas-prefixed collection.
        /// Database decides which records each collection holds.
        /// </summary>
        public override IEnumerable<Entidade> GetTabelaTotal(Database database)
        {
            return database.TodasVendasCampos1;
        }
        public override IEnumerable<Entidade> GetTabelaForaPeriodo(Database database)
        {
            return database.VendasCampos1ForaPeriodo;
        }
    }
}

namespace ValraRen.Services
{
    public static class TipoServices
    {
        /// <summary>
        /// Maps each type to the name of an application resource holding its icon. Types without an
        /// entry yield null rather than throwing.
        /// </summary>
        public static System.Windows.Media.ImageSource? GetIconeFromTipo(Cyreren.Services.Model.eTipo tipo)
        {
            // The map is rebuilt on every call; an entry must be added here for a new type to show
            // an icon.
            Dictionary<Cyreren.Services.Model.eTipo, string> tiposIcone = new()
            {
                { Cyreren.Services.Model.eTipo.eCanal, "IconeCanais" },
                { Cyreren.Services.Model.eTipo.eCliente, "IconeClientes" },
                { Cyreren.Services.Model.eTipo.eCidade, "IconeCidades" },
                { Cyreren.Services.Model.eTipo.eEstado, "IconeEstados" },
                { Cyreren.Services.Model.eTipo.eCampoCliente1, "IconeCampoCliente1" },
                { Cyreren.Services.Model.eTipo.eCampoCliente2, "IconeCampoCliente2" },
                { Cyreren.Services.Model.eTipo.eCampoCliente3, "IconeCampoCliente3" },
                { Cyreren.Services.Model.eTipo.eCampoCliente4, "IconeCampoCliente4" },
                { Cyreren.Services.Model.eTipo.eCampoCliente5, "IconeCampoCliente5" },
                { Cyreren.Services.Model.eTipo.ePedido, "IconePedidos" },
                { Cyreren.Services.Model.eTipo.eFilial, "IconeFiliais" },
                { Cyreren.Services.Model.eTipo.eRegiao, "IconeRegioes" },
                { Cyreren.Services.Model.eTipo.eGerente, "IconeGerentes" },
                { Cyreren.Services.Model.eTipo.eRepresentante, "IconeRepresentantes" },
                { Cyreren.Services.Model.eTipo.eSegmento, "IconeSegmentos" },
                { Cyreren.Services.Model.eTipo.eCoringa, "IconeCoringas" },
                { Cyreren.Services.Model.eTipo.eCampoPedido1, "IconePedidoAdicional1" },
                { Cyreren.Services.Model.eTipo.eCampoPedido2, "IconePedidoAdicional2" },
                { Cyreren.Services.Model.eTipo.eCampoPedido3, "IconePedidoAdicional3" },
                { Cyreren.Services.Model.eTipo.eCampoPedido4, "IconePedidoAdicional4" },
                { Cyreren.Services.Model.eTipo.eCampoPedido5, "IconePedidoAdicional5" },
                { Cyreren.Services.Model.eTipo.eProduto, "IconeProdutos" },
                { Cyreren.Services.Model.eTipo.eMarca, "IconeMarcas" },
                { Cyreren.Services.Model.eTipo.eLinha, "IconeLinhas" },
                { Cyreren.Services.Model.eTipo.eGrupo, "IconeGrupos" },
                { Cyreren.Services.Model.eTipo.eSubgrupo, "IconeSubgrupos" },
                { Cyreren.Services.Model.eTipo.eCampoProduto1, "IconeProdutoCampo1" },
                { Cyreren.Services.Model.eTipo.eCampoProduto2, "IconeProdutoCampo2" },
                { Cyreren.Services.Model.eTipo.eCampoProduto3, "IconeProdutoCampo3" },
                { Cyreren.Services.Model.eTipo.eCampoProduto4, "IconeProdutoCampo4" },
                { Cyreren.Services.Model.eTipo.eCampoProduto5, "IconeProdutoCampo5" },
                { Cyreren.Services.Model.eTipo.eQuantidade, "IconeQuantidade" },
                { Cyreren.Services.Model.eTipo.ePeso, "IconeQuilos" },
                { Cyreren.Services.Model.eTipo.eVolume, "IconeLitros" },
                { Cyreren.Services.Model.eTipo.eMetragem, "IconeMetros" },
            };

            if (!tiposIcone.ContainsKey(tipo))
            {
                return null;
            }
            return GetIcone(tiposIcone[tipo]);
        }

        /// <summary>
        /// FindResource throws when no resource has this name, so each name in the map must be
        /// defined in the application resources, and the resource must be an ImageSource or the
        /// cast throws.
        /// </summary>
        private static System.Windows.Media.ImageSource? GetIcone(string nomeIcone)
        {
            return (System.Windows.Media.ImageSource?)System.Windows.Application.Current.FindResource(nomeIcone);
        }
    }
}

/*
 * Maps a type enum from the Cyreren services model to an icon image, looked up by key in the
 * running WPF application's resources. GetIconeFromTipo picks the resource key from a fixed table
 * and GetIcone does the lookup. Types without an entry yield null instead of an icon.
 */
namespace ValraRen.Services
{
    public static class TipoServices
    {
        /// <summary>
        /// Reads Application.Current, so it needs a running WPF application.
        /// </summary>
        public static System.Windows.Media.ImageSource? GetIconeFromTipo(Cyreren.Services.Model.eTipo tipo)
        {
            // The table is rebuilt on every call. Giving a new enum value an icon means adding a
            // pair here and a resource with the same key in the application.
            Dictionary<Cyreren.Services.Model.eTipo, string> tiposIcone = new()
            {
                { Cyreren.Services.Model.eTipo.Canal, "IconeCanais" },
                { Cyreren.Services.Model.eTipo.Cliente, "IconeClientes" },
                { Cyreren.Services.Model.eTipo.Cidade, "IconeCidades" },
                { Cyreren.Services.Model.eTipo.Estado, "IconeEstados" },
                { Cyreren.Services.Model.eTipo.ClienteCampo1, "IconeCampoCliente1" },
                { Cyreren.Services.Model.eTipo.ClienteCampo2, "IconeCampoCliente2" },
                { Cyreren.Services.Model.eTipo.ClienteCampo3, "IconeCampoCliente3" },
                { Cyreren.Services.Model.eTipo.ClienteCampo4, "IconeCampoCliente4" },
                { Cyreren.Services.Model.eTipo.ClienteCampo5, "IconeCampoCliente5" },
                { Cyreren.Services.Model.eTipo.NF, "IconePedidos" },
                { Cyreren.Services.Model.eTipo.Filial, "IconeFiliais" },
                { Cyreren.Services.Model.eTipo.Regiao, "IconeRegioes" },
                { Cyreren.Services.Model.eTipo.Gerente, "IconeGerentes" },
                { Cyreren.Services.Model.eTipo.Representante, "IconeRepresentantes" },
                { Cyreren.Services.Model.eTipo.Segmento, "IconeSegmentos" },
                { Cyreren.Services.Model.eTipo.Coringa, "IconeCoringas" },
                { Cyreren.Services.Model.eTipo.VendaCampo1, "IconePedidoAdicional1" },
                { Cyreren.Services.Model.eTipo.VendaCampo2, "IconePedidoAdicional2" },
                { Cyreren.Services.Model.eTipo.VendaCampo3, "IconePedidoAdicional3" },
                { Cyreren.Services.Model.eTipo.VendaCampo4, "IconePedidoAdicional4" },
                { Cyreren.Services.Model.eTipo.VendaCampo5, "IconePedidoAdicional5" },
                { Cyreren.Services.Model.eTipo.Produto, "IconeProdutos" },
                { Cyreren.Services.Model.eTipo.Marca, "IconeMarcas" },
                { Cyreren.Services.Model.eTipo.Linha, "IconeLinhas" },
                { Cyreren.Services.Model.eTipo.Grupo, "IconeGrupos" },
                { Cyreren.Services.Model.eTipo.Subgrupo, "IconeSubgrupos" },
                { Cyreren.Services.Model.eTipo.ProdutoCampo1, "IconeProdutoCampo1" },
                { Cyreren.Services.Model.eTipo.ProdutoCampo2, "IconeProdutoCampo2" },
                { Cyreren.Services.Model.eTipo.ProdutoCampo3, "IconeProdutoCampo3" },
                { Cyreren.Services.Model.eTipo.ProdutoCampo4, "IconeProdutoCampo4" },
                { Cyreren.Services.Model.eTipo.ProdutoCampo5, "IconeProdutoCampo5" },
                { Cyreren.Services.Model.eTipo.Quantidade, "IconeQuantidade" },
                { Cyreren.Services.Model.eTipo.Quilos, "IconeQuilos" },
                { Cyreren.Services.Model.eTipo.Litros, "IconeLitros" },
                { Cyreren.Services.Model.eTipo.Metros, "IconeMetros" },
            };

            // Unmapped types return null before any resource lookup, so callers must handle a
            // missing icon.
            if (!tiposIcone.ContainsKey(tipo))
            {
                return null;
            }
            // For example, eTipo.Marca maps to the key IconeMarcas, which is then searched for in
            // the application resources.
            return GetIcone(tiposIcone[tipo]);
        }

        private static System.Windows.Media.ImageSource? GetIcone(string nomeIcone)
        {
            // FindResource throws when no resource has the key, and the cast throws if the
            // resource found is not an ImageSource. Neither case is caught here, unlike the null
            // returned for unmapped types.
            return (System.Windows.Media.ImageSource?)System.Windows.Application.Current.FindResource(nomeIcone);
        }
    }
}

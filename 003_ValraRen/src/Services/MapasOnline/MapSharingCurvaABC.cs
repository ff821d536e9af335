/*
 * ABC-curve variant of MapSharingBase that keeps the item loader and eight display names, one per
 * quantity and value type. GetUrl checks the map code and all eight names, then builds the viewer
 * address with the names as query parameters. PostUrl uses only the client code and checks
 * nothing. Both addresses go through Settings.Endereco.
 */
using ValraRen.Configuration;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ValraRen.Services.MapasOnline
{
    public class MapSharingCurvaABC : MapSharingBase
    {
        /// <summary>
        /// Returned unchanged by GetItems; this class never calls it.
        /// </summary>
        private readonly Func<Task<IEnumerable<Model.ILocalizavel>>> _getItems;
        private readonly string _nomeQuilos;
        private readonly string _nomeLitros;
        private readonly string _nomeMetros;
        private readonly string _nomeValor1;
        private readonly string _nomeValor2;
        private readonly string _nomeValor3;
        private readonly string _nomeValor4;
        private readonly string _nomeValor5;

        public override Func<Task<IEnumerable<Model.ILocalizavel>>> GetItems => _getItems;

        /// <summary>
        /// Stores every argument without checking; blank names are only caught later, when GetUrl
        /// runs.
        /// </summary>
        public MapSharingCurvaABC(
            Func<Task<IEnumerable<Model.ILocalizavel>>> GetItems, 
            string nomeQuilos, 
            string nomeLitros, 
            string nomeMetros, 
            string nomeValor1, 
            string nomeValor2, 
            string nomeValor3, 
            string nomeValor4, 
            string nomeValor5)
        {
            _getItems = GetItems;
            _nomeQuilos = nomeQuilos;
            _nomeLitros = nomeLitros;
            _nomeMetros = nomeMetros;
            _nomeValor1 = nomeValor1;
            _nomeValor2 = nomeValor2;
            _nomeValor3 = nomeValor3;
            _nomeValor4 = nomeValor4;
            _nomeValor5 = nomeValor5;
        }

        public override string GetUrl(string guidMap)
        {
            // Checks run in a fixed order and the first failure throws. With a blank map code and
            // blank names, only the map code error is reported. Null, empty and whitespace-only
            // strings are all rejected.
            void Valida()
            {
                if (string.IsNullOrWhiteSpace(guidMap))
                {
                    throw new ArgumentException("Código do mapa obrigatório", nameof(guidMap));
                }

                // For the name checks, the exception's parameter name is the private field name,
                // such as _nomeQuilos, not a constructor argument name.
                if (string.IsNullOrWhiteSpace(_nomeQuilos))
                {
                    throw new ArgumentException("Nome do campo de Quilos obrigatório", nameof(_nomeQuilos));
                }

                if (string.IsNullOrWhiteSpace(_nomeLitros))
                {
                    throw new ArgumentException("Nome do campo de Litros obrigatório", nameof(_nomeLitros));
                }

                if (string.IsNullOrWhiteSpace(_nomeMetros))
                {
                    throw new ArgumentException("Nome do campo de Metros obrigatório", nameof(_nomeMetros));
                }

                if (string.IsNullOrWhiteSpace(_nomeValor1))
                {
                    throw new ArgumentException("Nome do campo de Valor 1 obrigatório", nameof(_nomeValor1));
                }

                if (string.IsNullOrWhiteSpace(_nomeValor2))
                {
                    throw new ArgumentException("Nome do campo de Valor 2 obrigatório", nameof(_nomeValor2));
                }

                if (string.IsNullOrWhiteSpace(_nomeValor3))
                {
                    throw new ArgumentException("Nome do campo de Valor 3 obrigatório", nameof(_nomeValor3));
                }

                if (string.IsNullOrWhiteSpace(_nomeValor4))
                {
                    throw new ArgumentException("Nome do campo de Valor 4 obrigatório", nameof(_nomeValor4));
                }

                if (string.IsNullOrWhiteSpace(_nomeValor5))
                {
                    throw new ArgumentException("Nome do campo de Valor 5 obrigatório", nameof(_nomeValor5));
                }
            }
            
            Valida();
            // Settings.Endereco is applied to the base address before it is parsed as a Uri and
            // UrlFactory appends the parameters.
            UrlFactory url = new UrlFactory(new Uri(Settings.Endereco($"https://online-maps.example/curvaabc/{guidMap}")));
            url.AddParameter("nomeQuilos", _nomeQuilos);
            url.AddParameter("nomeLitros", _nomeLitros);
            url.AddParameter("nomeMetros", _nomeMetros);
            url.AddParameter("nomeValor1", _nomeValor1);
            url.AddParameter("nomeValor2", _nomeValor2);
            url.AddParameter("nomeValor3", _nomeValor3);
            url.AddParameter("nomeValor4", _nomeValor4);
            url.AddParameter("nomeValor5", _nomeValor5);
            return url.GetFullUrl().ToString();
        }

        public override string PostUrl(string guidCliente)
        {
            // Unlike GetUrl, this method validates nothing and sends none of the eight names.
            return Settings.Endereco($"https://online-maps.example/curvaabc/{guidCliente}");
        }
    }


   
}

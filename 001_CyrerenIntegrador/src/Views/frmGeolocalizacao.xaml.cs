/*
 * Implements a WPF window where the user geocodes customers by hand. It loads every customer from
 * the database and filters the list by located or not located and by a name search. For the
 * selected customer it shows the stored location, can query Google geocoding for a new one, and
 * saves the result back. Window_Loaded must first fetch the Google key and the remaining geocoding
 * quota from the license service before the list is loaded. OnClienteChanged fills the editable
 * address fields (CarregaCliente) and then the located fields (CarregaGeolocalizacaoLocal), and a
 * geocode call overwrites only the located fields. The _handleSelection flag stops the selection
 * handler from prompting while code changes the selection itself.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using Cyreren.Integrador.Controls;
using Cyreren.Integrador.DataModel;
using System.Collections.Generic;
using Cyreren.Integrador.Services;
using Cyreren.Integrador.Services.GoogleGeocoding;
using Serilog;

namespace Cyreren.Integrador.Views
{
    /// <summary>
    /// Interaction logic for frmGeolocalizacao.xaml
    /// </summary>
    public partial class frmGeolocalizacao : Window, INotifyPropertyChanged
    {
        #region Variáveis de banco e licença

        /// <summary>
        /// Google API key that CarregaChaves fills and CarregaCamposLocalizacaoAsync passes to the
        /// geocoding call.
        /// </summary>
        string _googleKey;
        #endregion

        #region Propriedades

        /// <summary>
        /// While false, ListBox_SelectionChanged returns at once, so selection changes made by code
        /// neither prompt the user nor load a customer.
        /// </summary>
        bool _handleSelection = true;

        public string _connectionString { get; set; }
        public string _chaveLicenca { get; set; }

        /// <summary>
        /// Default view over Clientes; BuscaBox_BuscaAtualizada sets its name filter, and it stays
        /// null until OnClientesChanged runs.
        /// </summary>
        public ICollectionView ClientesView { get; set; }

        public IEnumerable<Cliente> Clientes { get; set; }
        public void OnClientesChanged()
        {
            ClientesView = CollectionViewSource.GetDefaultView(Clientes);
        }

        public Cliente Cliente { get; set; }
        /// <summary>
        /// Fills the address fields before the located fields, because the located-field step reads
        /// the same Cliente.
        /// </summary>
        public void OnClienteChanged()
        {
            CarregaCliente();
            CarregaGeolocalizacaoLocal();
        }

        public string NomeCliente { get; set; }
        public string Endereco { get; set; }
        public string NomeCidade { get; set; }
        public string NomeEstado { get; set; }

        /// <summary>
        /// These two flags are set as a pair for the UI; BotaoGeolocalizar_Click sets both to false
        /// while a lookup runs.
        /// </summary>
        public bool ClienteLocalizado { get; set; }
        public bool ClienteNaoLocalizado { get; set; }
        public bool CarregandoLocalizacao { get; set; }

        public bool LocalizacaoAproximada { get; set; }
        public bool LocalizacaoExata { get; set; }

        /// <summary>
        /// Refreshed on load and again before each geocoding request.
        /// </summary>
        public int GeolocalizacoesRestantes { get; set; }

        public string EnderecoLocalizadoFormatado { get; set; }
        public string EnderecoLocalizado { get; set; }
        public string NumeroLocalizado { get; set; }
        public string BairroLocalizado { get; set; }
        public string NomeCidadeLocalizada { get; set; }
        public string NomeEstadoLocalizado { get; set; }
        public string Latitude { get; set; }
        public string Longitude { get; set; }
        public ePrecisaoLocalizacao PrecisaoLocalizacao { get; set; }
        public DateTime DataUltimaLocalizacao { get; set; }
        public DateTime DataUltimaTentativa { get; set; }
        public eStatusLocalizacao StatusUltimaTentativa { get; set; }

        public string UrlMapaLonge { get; set; }
        public string UrlMapaPerto { get; set; }

        /// <summary>
        /// Set together in CarregaClientes from complementary conditions, so the two counts add up
        /// to the number of customers.
        /// </summary>
        public int QuantidadeNaoLocalizados { get; set; }
        public int QuantidadeLocalizados { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        public frmGeolocalizacao(string stringConnection, string chaveLicenca)
        {
            InitializeComponent();

            _connectionString = stringConnection;
            _chaveLicenca = chaveLicenca;

            // The window is its own binding source, so the XAML binds straight to the properties
            // above.
            this.DataContext = this;
        }

        private async void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Must finish first, because it throws when the license key is empty and sets the
            // Google key that geocoding needs; if it throws, the customer list is never loaded.
            await CarregaChaves();
            CarregaClientes();
            // Starts with the filter that shows only customers not yet located.
            CarregaListaClientes(false);
            GeolocalizacoesRestantes = await LicencaServices.GetGeolocalizacoesDisponiveis(_chaveLicenca);
        }

        private void CarregaClientes()
        {
            // OrderBy is deferred, so each Count below and each later enumeration sorts the
            // sequence again.
            Clientes = new Cliente().GetAll(_connectionString).OrderBy(c => c.Nome);

            QuantidadeNaoLocalizados = Clientes.Count(c => c.PrecisaoLocalizacaoID == ePrecisaoLocalizacao.NaoLocalizada);
            QuantidadeLocalizados = Clientes.Count(c => c.PrecisaoLocalizacaoID != ePrecisaoLocalizacao.NaoLocalizada);
        }

        /// <summary>
        /// Asks before discarding unsaved edits, then loads the newly selected customer, or clears
        /// the form when nothing is selected.
        /// </summary>
        private void ListBox_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!_handleSelection) return;

            try
            {
                if (!UsuarioConfirmaSelecao())
                {
                    // Restoring the old item raises this event again, so the flag is lowered
                    // around the assignment to skip that nested call; RemovedItems always has an
                    // item here, because the prompt only runs when something was removed.
                    _handleSelection = false;
                    ListClientes.SelectedItem = e.RemovedItems[0];
                    _handleSelection = true;
                    return;
                }

                if (e.AddedItems.Count == 0)
                {
                    LimpaCliente();
                    return;
                }

                // Cliente holds the result of Clone(), not the list item itself; the form fields
                // are compared against it later.
                Cliente = ((Cliente)e.AddedItems[0]).Clone();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Geolocalização manual]: Erro ao selecionar cliente");
                MessageBox.Show("Desculpe, ocorreu um erro ao selecionar o cliente.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
                // Any failure while selecting closes the window after logging.
                Close();
            }

            // Returns true without asking when there was no previous customer, nothing was
            // deselected, or the address, coordinates and precision still match Cliente.
            bool UsuarioConfirmaSelecao()
            {
                // Na primeira vez em que o evento é chamado, o Cliente ainda é nulo
                if (Cliente == null) return true;

                // Se não houve mudança no cliente selecionado, está tudo certo
                if (e.RemovedItems.Count == 0) return true;

                // Verifica se o cliente selecionado foi alterado
                if (Endereco == Cliente.Endereco && Latitude == Cliente.Latitude && Longitude == Cliente.Longitude && PrecisaoLocalizacao == Cliente.PrecisaoLocalizacaoID) return true;

                return MessageBox.Show(this, "Selecionar outro cliente sem salvar irá descartar as alterações realizadas.\nDeseja realmente continuar?", "Cancelar alterações", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes;
            }
        }

        private void LimpaCliente()
        {
            // Clearing the map URLs also releases the map images bound to them.
            Cliente = null;

            // Limpa as imagens (estava dando pau de memória)
            UrlMapaLonge = null;
            UrlMapaPerto = null;
        }

        /// <summary>
        /// Calls the geocoding service for the address in the edit fields and loads the best result
        /// into the located fields. Results that are neither found nor not-found fall back to the
        /// stored location.
        /// </summary>
        private async Task CarregaCamposLocalizacaoAsync()
        {
            if (Cliente == null) return;

            CarregandoLocalizacao = true;
            // The remaining count is read before this request uses up a unit, so the number shown
            // is the balance before the lookup.
            GeolocalizacoesRestantes = await LicencaServices.GetGeolocalizacoesDisponiveis(_chaveLicenca);

            var localizacoes = await GeocodingServices.GetGeolocalizacaoAsync(Endereco, NomeCidade, NomeEstado, _googleKey);
            // One unit is consumed for every request that returns, whatever its status.
            await LicencaServices.ConsomeGeolocalizacoesAsync(1, _chaveLicenca);

            var status = localizacoes.GetStatusLocalizacao();

            // Any status other than Geolocalizado or NaoEncontrado reloads the stored values, so
            // the screen shows what is saved.
            if (status != eStatusLocalizacao.Geolocalizado && status != eStatusLocalizacao.NaoEncontrado)
            {
                CarregaGeolocalizacaoLocal();
            }
            else
            {
                if (status == eStatusLocalizacao.NaoEncontrado)
                {
                    ClienteLocalizado = false;
                    ClienteNaoLocalizado = true;
                    ExibeAvisoNaoLocalizado();
                }
                else
                {
                    // These stored values stay in place when the response has no usable result.
                    DataUltimaTentativa = Cliente.DataUltimaTentativa;
                    StatusUltimaTentativa = Cliente.StatusLocalizacaoID;

                    var resultadoMaisPreciso = GeocodingServices.GetResultadoMaisPreciso(localizacoes.results);

                    // With a null result the located fields keep their previous values, and both
                    // flags stay false as BotaoGeolocalizar_Click set them.
                    if (resultadoMaisPreciso != null)
                    {
                        DataUltimaTentativa = DateTime.Now;
                        // Here this is always Geolocalizado; SalvaCliente later writes it to both
                        // status fields of the customer.
                        StatusUltimaTentativa = localizacoes.GetStatusLocalizacao();

                        EnderecoLocalizado = resultadoMaisPreciso.Rua;
                        NumeroLocalizado = resultadoMaisPreciso.Numero;
                        BairroLocalizado = resultadoMaisPreciso.Bairro;
                        NomeCidadeLocalizada = resultadoMaisPreciso.Cidade;
                        NomeEstadoLocalizado = resultadoMaisPreciso.Estado;

                        Latitude = resultadoMaisPreciso.geometry.location.lat;
                        Longitude = resultadoMaisPreciso.geometry.location.lng;
                        PrecisaoLocalizacao = resultadoMaisPreciso.GetPrecisao();

                        ClienteLocalizado = true;
                        ClienteNaoLocalizado = false;

                        ExibeAvisoPrecisao();
                        // Map URLs are filled in the background, so the text fields update before
                        // the images do.
                        CarregaImagensMapas();
                        CarregaEnderecoLocalizadoFormatado();
                    }
                }
            }

            CarregandoLocalizacao = false;
        }

        /// <summary>
        /// Loads the located fields from what is stored on Cliente, with no network call, so the
        /// screen shows the last saved result.
        /// </summary>
        private void CarregaGeolocalizacaoLocal()
        {
            if (Cliente == null) return;

            // A customer stored as not found keeps whatever located fields were already on screen;
            // only the flags and notice change.
            if (Cliente.StatusLocalizacaoID == eStatusLocalizacao.NaoEncontrado)
            {
                ClienteLocalizado = false;
                ClienteNaoLocalizado = true;
                ExibeAvisoNaoLocalizado();
            }
            else
            {
                DataUltimaTentativa = Cliente.DataUltimaTentativa;
                StatusUltimaTentativa = Cliente.StatusUltimaTentativaID;

                EnderecoLocalizado = Cliente.RuaLocalizada;
                NumeroLocalizado = Cliente.NumeroLocalizado;
                BairroLocalizado = Cliente.BairroLocalizado;
                // Each name helper does its own database lookup by CidadeLocalizadaID.
                NomeCidadeLocalizada = GetNomeCidade();
                NomeEstadoLocalizado = GetNomeEstado();

                Latitude = Cliente.Latitude;
                Longitude = Cliente.Longitude;
                PrecisaoLocalizacao = Cliente.PrecisaoLocalizacaoID;

                ClienteLocalizado = true;
                ClienteNaoLocalizado = false;

                ExibeAvisoPrecisao();
                CarregaImagensMapas();
                CarregaEnderecoLocalizadoFormatado();
            }

            // Retorna o nome da cidade localizada do cliente.
            // ! Se nenhuma cidade for localizada, retorna uma string vazia.
            string GetNomeCidade()
            {
                // A customer with no located city gets empty city and state names.
                if (!Cliente.CidadeLocalizadaID.HasValue) return "";

                var cidade = new Cidade().Get(Cliente.CidadeLocalizadaID.Value, _connectionString);

                if (cidade == null) return "";

                return cidade.Nome;
            }

            // Retorna o nome do estado da cidade localizada do cliente.
            // ! Se nenhum estado for localizado, retorna uma string vazia.
            string GetNomeEstado()
            {
                if (!Cliente.CidadeLocalizadaID.HasValue) return "";

                var cidade = new Cidade().Get(Cliente.CidadeLocalizadaID.Value, _connectionString);

                if (cidade == null) return "";

                // A city whose state record is missing still returns an empty state name.
                var estado = new Estado().Get(cidade.EstadoID, _connectionString);

                if (estado == null) return "";

                return estado.Nome;
            }
        }

        /// <summary>
        /// Maps PrecisaoLocalizacao to the two notice flags. NaoLocalizada also turns
        /// ClienteNaoLocalizado on but leaves ClienteLocalizado as the caller set it.
        /// </summary>
        private void ExibeAvisoPrecisao()
        {
            switch (PrecisaoLocalizacao)
            {
                case ePrecisaoLocalizacao.NaoLocalizada:
                    LocalizacaoAproximada = false;
                    LocalizacaoExata = false;
                    ClienteNaoLocalizado = true;
                    break;

                case ePrecisaoLocalizacao.Aproximada:
                    LocalizacaoAproximada = true;
                    LocalizacaoExata = false;
                    ClienteNaoLocalizado = false;
                    break;

                case ePrecisaoLocalizacao.Exata:
                    LocalizacaoAproximada = false;
                    LocalizacaoExata = true;
                    ClienteNaoLocalizado = false;
                    break;

                default:
                    // Any precision value outside the three handled cases throws.
                    throw new Exception();
            }
        }

        /// <summary>
        /// Hides both precision notices; callers set the located flags themselves.
        /// </summary>
        private void ExibeAvisoNaoLocalizado()
        {
            LocalizacaoAproximada = false;
            LocalizacaoExata = false;
        }

        /// <summary>
        /// Builds two 600 by 150 map URLs for the same point, one at state level and one at street
        /// level. Each runs on a thread-pool task that is not awaited, and a null URL becomes an
        /// empty string.
        /// </summary>
        private void CarregaImagensMapas()
        {
            Task.Run(() => UrlMapaLonge = MapsServices.GetMapUrlFromCoordinates(Latitude, Longitude, 600, 150, MapsServices.eDistanciaMapa.Estado) ?? "");
            Task.Run(() => UrlMapaPerto = MapsServices.GetMapUrlFromCoordinates(Latitude, Longitude, 600, 150, MapsServices.eDistanciaMapa.Rua) ?? "");
        }

        /// <summary>
        /// Joins the located parts into one line, putting ", " only between parts that are present.
        /// For example, Rua A, 10, Centro, Campinas and SP give "Rua A, 10, Centro. Campinas - SP."
        /// </summary>
        private void CarregaEnderecoLocalizadoFormatado()
        {
            var enderecoCompleto = EnderecoLocalizado;

            if (!string.IsNullOrWhiteSpace(NumeroLocalizado))
            {
                if (!string.IsNullOrWhiteSpace(enderecoCompleto))
                {
                    enderecoCompleto += ", ";
                }

                enderecoCompleto += NumeroLocalizado;
            }

            if (!string.IsNullOrWhiteSpace(BairroLocalizado))
            {
                if (!string.IsNullOrWhiteSpace(enderecoCompleto))
                {
                    enderecoCompleto += ", ";
                }

                enderecoCompleto += BairroLocalizado;
            }

            // The period is always added, so a result with no street, number or district still
            // starts with ". ".
            enderecoCompleto += ". ";

            if (!string.IsNullOrWhiteSpace(NomeCidadeLocalizada))
            {
                enderecoCompleto += NomeCidadeLocalizada;
            }

            // The " - " separator only appears when both city and state are present; a state alone
            // becomes "SP.".
            if (!string.IsNullOrWhiteSpace(NomeEstadoLocalizado))
            {
                if (!string.IsNullOrWhiteSpace(NomeCidadeLocalizada))
                {
                    enderecoCompleto += " - ";
                }

                enderecoCompleto += $"{NomeEstadoLocalizado}.";
            }

            EnderecoLocalizadoFormatado = enderecoCompleto;
        }

        /// <summary>
        /// Reuses the current radio choice; IsChecked.Value throws if the radio holds no value.
        /// </summary>
        private void CarregaListaClientes() => CarregaListaClientes(RadioLocalizados.IsChecked.Value);
        private void CarregaListaClientes(bool localizados)
        {
            // Each call replaces any earlier filter on the default view of the list's items
            // source.
            var view = CollectionViewSource.GetDefaultView(ListClientes.ItemsSource);
            var filtraCliente = GetFiltroCliente(localizados);

            view.Filter = o => filtraCliente((Cliente)o);
        }

        /// <summary>
        /// The two filters are complements, so each customer appears under exactly one radio
        /// option.
        /// </summary>
        private Func<Cliente, bool> GetFiltroCliente(bool localizados)
        {
            if (localizados)
                return cliente => cliente.PrecisaoLocalizacaoID != ePrecisaoLocalizacao.NaoLocalizada;
            else
                return cliente => cliente.PrecisaoLocalizacaoID == ePrecisaoLocalizacao.NaoLocalizada;
        }

        /// <summary>
        /// A failure while filtering closes the window.
        /// </summary>
        private void RadioNaoLocalizados_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                CarregaListaClientes(false);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Desculpe, ocorreu um erro ao carregar a lista de clientes.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
                Log.Error(ex, "[Geolocalização manual]: Erro ao carregar lista de clientes não localizados.");

                Close();
            }
        }

        private void RadioLocalizados_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                CarregaListaClientes(true);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Desculpe, ocorreu um erro ao carregar a lista de clientes.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
                Log.Error(ex, "[Geolocalização manual]: Erro ao carregar lista de clientes localizados.");

                Close();
            }
        }

        /// <summary>
        /// Saves the form into Cliente and then reloads the list and filter, keeping selection
        /// handling off meanwhile so the reload does not ask about unsaved changes.
        /// </summary>
        private void ButtonSalvar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                _handleSelection = false;

                SalvaCliente();
                MessageBox.Show(this, "Cliente salvo com sucesso!", "Cliente salvo", MessageBoxButton.OK, MessageBoxImage.Asterisk);

                // Reloads from the database so the new status moves the customer to the right tab
                // and updates the counts.
                CarregaClientes();            // Recarrega  a lista de clientes
                CarregaListaClientes();     // Atualiza os filtros atuais

                // Only reached on success; on failure the window closes, so the flag stays
                // lowered.
                _handleSelection = true;
            }
            catch (Exception ex)
            {
                MessageBox.Show("Desculpe, ocorreu um erro ao salvar o cliente.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
                Log.Error(ex, "[Geolocalização manual]: Erro ao salvar cliente.");

                Close();
            }
        }

        /// <summary>
        /// Needs a selected Cliente: without one, the first assignment throws and the caller's
        /// catch closes the window.
        /// </summary>
        private void SalvaCliente()
        {
            Cliente.Endereco = Endereco;
            var cidadeID = GetCidadeID(NomeCidade, NomeEstado);
            // A blank city or state leaves the customer's city unchanged.
            if (cidadeID.HasValue)
                Cliente.CidadeID = cidadeID.Value;

            Cliente.PrecisaoLocalizacaoID = PrecisaoLocalizacao;

            Cliente.Latitude = Latitude;
            Cliente.Longitude = Longitude;

            Cliente.RuaLocalizada = EnderecoLocalizado;
            Cliente.NumeroLocalizado = NumeroLocalizado;
            Cliente.BairroLocalizado = BairroLocalizado;
            // Unlike the main city, the located city is set to null when its name or state is
            // blank.
            Cliente.CidadeLocalizadaID = GetCidadeID(NomeCidadeLocalizada, NomeEstadoLocalizado);

            // Both dates are set to now on every save, even without a new lookup.
            Cliente.DataUltimaTentativa = DateTime.Now;
            Cliente.DataUltimaLocalizacao = DateTime.Now;

            // The status comes from the last lookup or from the stored customer, and it is written
            // to both status fields.
            Cliente.StatusUltimaTentativaID = StatusUltimaTentativa;
            Cliente.StatusLocalizacaoID = StatusUltimaTentativa;

            Cliente.Save(_connectionString);
        }

        /// <summary>
        /// Busca o ID da cidade pelo nome da cidade e do estado ou, caso eles não existam, os cria.
        /// </summary>
        private int? GetCidadeID(string nomeCidade, string nomeEstado)
        {
            // Both names are required; a blank one returns null and creates nothing.
            if (string.IsNullOrWhiteSpace(nomeCidade) || string.IsNullOrWhiteSpace(nomeEstado))
                return null;

            // The state must come first, because the city lookup and any new city both use its ID.
            var estado = GetEstado();
            var cidade = GetCidade(estado);

            return cidade?.ID;

            Estado GetEstado()
            {
                var _estado = new Estado().Get(nomeEstado, _connectionString);

                // A state not found by name is created, so a save can add new records.
                if (_estado == null)
                {
                    _estado = new Estado(nomeEstado);
                    _estado.Save(_connectionString);
                }

                return _estado;
            }

            Cidade GetCidade(Estado _estado)
            {
                // Loads every city and compares names with ==, so a name that differs only in
                // letter case gets a new city.
                var _cidade = new Cidade().GetAll(_connectionString).FirstOrDefault(x => x.EstadoID == _estado.ID && x.Nome == nomeCidade);

                if (_cidade == null)
                {
                    // Relies on the state having an ID after Save; ID.Value throws otherwise.
                    _cidade = new Cidade(nomeCidade, _estado.ID.Value);
                    _cidade.Save(_connectionString);
                }

                return _cidade;
            }
        }

        /// <summary>
        /// Fills the editable fields from Cliente; CarregaGeolocalizacaoLocal fills the located
        /// ones.
        /// </summary>
        private void CarregaCliente()
        {
            if (Cliente == null) return;

            NomeCliente = Cliente.Nome;
            Endereco = Cliente.Endereco;
            // City and state names each do their own lookup, and a missing record gives an empty
            // string instead of an error.
            NomeCidade = GetNomeCidade(Cliente.CidadeID);
            NomeEstado = GetNomeEstado(Cliente.CidadeID);

            DataUltimaLocalizacao = Cliente.DataUltimaLocalizacao;
            DataUltimaTentativa = Cliente.DataUltimaTentativa;
            StatusUltimaTentativa = Cliente.StatusUltimaTentativaID;

            // Retorna o nome da cidade que pertence ao cliente.
            // ! Se nenhuma cidade for localizada, retorna uma string vazia.
            string GetNomeCidade(int cidadeID) => new Cidade().Get(cidadeID, _connectionString)?.Nome ?? "";

            // Retorna o nome do estado que pertence ao cliente.
            // ! Se nenhum estado for localizado, retorna uma string vazia.
            string GetNomeEstado(int cidadeID)
            {
                var cidade = new Cidade().Get(cidadeID, _connectionString);

                if (cidade == null) return "";

                return new Estado().Get(cidade.EstadoID, _connectionString)?.Nome ?? "";
            }
        }

        /// <summary>
        /// Runs a geocoding lookup for the selected customer; errors are logged as warnings and the
        /// window stays open for another try.
        /// </summary>
        private async void BotaoGeolocalizar_Click(object sender, RoutedEventArgs e)
        {
            if (Cliente == null) return;

            try
            {
                // Both flags go false so neither located nor not-located state shows while the
                // request runs.
                ClienteLocalizado = false;
                ClienteNaoLocalizado = false;

                await CarregaCamposLocalizacaoAsync();

                Log.Information($"[Geolocalização manual]: Cliente '{NomeCliente}' geolocalizado");
            }
            catch (Exception ex)
            {
                MessageBox.Show($"Desculpe, houve um problema ao geolocalizar esse cliente.\n\nTente corrigir o endereço e geolocalizar novamente.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
                Log.Warning(ex, "[Geolocalização manual]: Erro");
            }
        }

        /// <summary>
        /// Filters the view by a case-insensitive match on the name; empty text matches every
        /// customer, since Contains("") is true.
        /// </summary>
        private void BuscaBox_BuscaAtualizada(object sender, BuscaAtualizadaEventArgs e)
        {
            try
            {
                // Dá um refresh na Collection
                
                if (ClientesView == null) return;
                var valorDigitado = e.Texto.ToLower();

                // The new predicate replaces the view's previous filter, and items that are not
                // Cliente are hidden.
                ClientesView.Filter = o =>
                {
                    if (o is Cliente cliente)
                        return cliente.Nome.ToLowerInvariant().Contains(valorDigitado);

                    return false;
                };
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Geolocalização manual]: Erro ao carregar lista de clientes não localizados.");
            }
        }

        /// <summary>
        /// Requires the license key, then fetches the Google key tied to it.
        /// </summary>
        private async Task CarregaChaves()
        {
            // Chave de acesso à API Google Maps
            if (string.IsNullOrEmpty(_chaveLicenca)) throw new ArgumentException("Chave de usuário obrigatória", nameof(_chaveLicenca));

            var chaveGoogle = await LicencaServices.GetChaveGoogle(_chaveLicenca);
            _googleKey = chaveGoogle;
        }

        private enum ePrecisao
        {
            NaoLocalizado = 0,
            Aproximado = 1,
            Preciso = 2,
        }
    }
}

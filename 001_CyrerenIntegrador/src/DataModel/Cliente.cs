/*
 * Holds one client record that maps to the "Cliente" table through the generic Entidade base, plus
 * its geocoding state. Constructors and SetLocalizacao fill the properties, the base class
 * persists them using the NomeCampos column list, and GetAll loads a batch of rows by full CNPJ
 * through Dapper over SQLite. Identity is CnpjTotal alone: Equals, GetHashCode and
 * NomeCamposUnicos all key on it. GetCidade and GetEstado fetch related rows on demand through the
 * same connection string.
 */
using Dapper;
using Newtonsoft.Json;
using PropertyChanged;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SQLite;
using System.Linq;

namespace Cyreren.Integrador.DataModel
{
    public class Cliente : Entidade<Cliente>, IEquatable<Cliente>, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        public string CnpjInicio { get; set; }

        public string CnpjTotal { get; set; }

        public int CidadeID { get; set; }

        public string Endereco { get; set; }

        public string CEP { get; set; }

        public string Telefone { get; set; }

        public string Email { get; set; }

        public string Observacoes { get; set; }

        public int Campo1ID { get; set; }

        public int Campo2ID { get; set; }

        public int Campo3ID { get; set; }

        public int Campo4ID { get; set; }

        public int Campo5ID { get; set; }

        public string Latitude { get; set; }

        public string Longitude { get; set; }

        /// <summary>
        /// Overall result of the last successful geocoding, whereas StatusUltimaTentativaID records
        /// the latest attempt even when it found nothing.
        /// </summary>
        public eStatusLocalizacao StatusLocalizacaoID { get; set; }

        public ePrecisaoLocalizacao PrecisaoLocalizacaoID { get; set; }

        public DateTime DataUltimaLocalizacao { get; set; }

        public DateTime DataUltimaTentativa { get; set; }

        public eStatusLocalizacao StatusUltimaTentativaID { get; set; }

        public string GooglePlaceID { get; set; }

        public string RuaLocalizada { get; set; }

        public string BairroLocalizado { get; set; }

        public string NumeroLocalizado { get; set; }

        public string CepLocalizado { get; set; }

        /// <summary>
        /// The only nullable ID here, and no SetLocalizacao overload assigns it, so it changes only
        /// through the full constructor or loading from the table.
        /// </summary>
        public int? CidadeLocalizadaID { get; set; }

        protected override string NomeTabela => "Cliente";

        /// <summary>
        /// Column names and count must match the table; the entry count must stay equal to the
        /// array size. Each name is also the parameter name, so it must match its property's case.
        /// </summary>
        protected override string[] NomeCampos => new string[28]
        {
      "ID",
      "Nome",
      "CnpjInicio",
      "CnpjTotal",
      "CidadeID",
      "Endereco",
      "CEP",
      "Telefone",
      "Email",
      "Observacoes",
      "Campo1ID",
      "Campo2ID",
      "Campo3ID",
      "Campo4ID",
      "Campo5ID",
      "Latitude",
      "Longitude",
      "StatusLocalizacaoID",
      "PrecisaoLocalizacaoID",
      "DataUltimaLocalizacao",
      "DataUltimaTentativa",
      "StatusUltimaTentativaID",
      "GooglePlaceID",
      "RuaLocalizada",
      "BairroLocalizado",
      "NumeroLocalizado",
      "CepLocalizado",
      "CidadeLocalizadaID"
        };

        /// <summary>
        /// CnpjTotal is the sole unique column, the same key that Equals and GetHashCode compare.
        /// </summary>
        protected override string[] NomeCamposUnicos => new string[1]
        {
      "CnpjTotal"
        };

        /// <summary>
        /// GetAll's Dapper query builds rows through this constructor and the property setters.
        /// </summary>
        public Cliente()
        {
        }

        /// <summary>
        /// Parameters follow the NomeCampos order minus ID, which is left at its default. Note that
        /// bairroLocalizado comes before numeroLocalizado here, the reverse of the SetLocalizacao
        /// overloads.
        /// </summary>
        public Cliente(
          string nome,
          string cnpjInicio,
          string cnpjTotal,
          int cidadeID,
          string endereco,
          string cep,
          string telefone,
          string email,
          string observacoes,
          int campo1ID,
          int campo2ID,
          int campo3ID,
          int campo4ID,
          int campo5ID,
          string latitude,
          string longitude,
          eStatusLocalizacao statusLocalizacao,
          ePrecisaoLocalizacao precisaoLocalizacao,
          DateTime dataUltimaLocalizacao,
          DateTime dataUltimaTentativa,
          eStatusLocalizacao statusUltimaTentativa,
          string googlePlaceID,
          string ruaLocalizada,
          string bairroLocalizado,
          string numeroLocalizado,
          string cepLocalizado,
          int? cidadeLocalizadaID)
          : this()
        {
            this.Nome = nome;
            this.CnpjInicio = cnpjInicio;
            this.CnpjTotal = cnpjTotal;
            this.CidadeID = cidadeID;
            this.Endereco = endereco;
            this.CEP = cep;
            this.Telefone = telefone;
            this.Email = email;
            this.Observacoes = observacoes;
            this.Campo1ID = campo1ID;
            this.Campo2ID = campo2ID;
            this.Campo3ID = campo3ID;
            this.Campo4ID = campo4ID;
            this.Campo5ID = campo5ID;
            this.Latitude = latitude;
            this.Longitude = longitude;
            this.StatusLocalizacaoID = statusLocalizacao;
            this.PrecisaoLocalizacaoID = precisaoLocalizacao;
            this.DataUltimaLocalizacao = dataUltimaLocalizacao;
            this.DataUltimaTentativa = dataUltimaTentativa;
            this.StatusUltimaTentativaID = statusUltimaTentativa;
            this.GooglePlaceID = googlePlaceID;
            this.RuaLocalizada = ruaLocalizada;
            this.BairroLocalizado = bairroLocalizado;
            this.NumeroLocalizado = numeroLocalizado;
            this.CepLocalizado = cepLocalizado;
            this.CidadeLocalizadaID = cidadeLocalizadaID;
        }

        /// <summary>
        /// Shallow copy: every field is copied, including the PropertyChanged delegate, so the
        /// clone shares the original's event subscribers.
        /// </summary>
        public Cliente Clone() => (Cliente)this.MemberwiseClone();

        public Cidade GetCidade(string stringConnection)
        {
            // A CidadeID of 0 means no city is linked, so the lookup is refused instead of
            // querying ID 0.
            if (this.CidadeID == 0)
                throw new Exception("Cliente sem cidade");
            return new Cidade().Get(this.CidadeID, stringConnection);
        }

        public Estado GetEstado(string stringConnection)
        {
            if (this.CidadeID == 0)
                throw new Exception("Cliente sem cidade");
            // Two separate lookups: the city is loaded only to read its EstadoID, then the state
            // is loaded by that ID.
            int estadoId = new Cidade().Get(this.CidadeID, stringConnection).EstadoID;
            return new Estado().Get(estadoId, stringConnection);
        }

        /// <summary>
        /// Overwrites every location field except CidadeID and CidadeLocalizadaID; the parameter
        /// order puts numero before bairro.
        /// </summary>
        public void SetLocalizacao(
          string latitude,
          string longitude,
          eStatusLocalizacao statusLocalizacao,
          ePrecisaoLocalizacao precisaoLocalizacao,
          DateTime dataUltimaLocalizacao,
          DateTime dataUltimaTentativa,
          eStatusLocalizacao statusUltimaTentativa,
          string googlePlaceID,
          string ruaLocalizada,
          string numeroLocalizado,
          string bairroLocalizado,
          string cepLocalizado)
        {
            this.Latitude = latitude;
            this.Longitude = longitude;
            this.StatusLocalizacaoID = statusLocalizacao;
            this.PrecisaoLocalizacaoID = precisaoLocalizacao;
            this.DataUltimaLocalizacao = dataUltimaLocalizacao;
            this.DataUltimaTentativa = dataUltimaTentativa;
            this.StatusUltimaTentativaID = statusUltimaTentativa;
            this.GooglePlaceID = googlePlaceID;
            this.RuaLocalizada = ruaLocalizada;
            this.NumeroLocalizado = numeroLocalizado;
            this.BairroLocalizado = bairroLocalizado;
            this.CepLocalizado = cepLocalizado;
        }

        /// <summary>
        /// Same as the previous overload, but the last argument replaces the client's own CidadeID,
        /// not CidadeLocalizadaID.
        /// </summary>
        public void SetLocalizacao(
          string latitude,
          string longitude,
          eStatusLocalizacao statusLocalizacao,
          ePrecisaoLocalizacao precisaoLocalizacao,
          DateTime dataUltimaLocalizacao,
          DateTime dataUltimaTentativa,
          eStatusLocalizacao statusUltimaTentativa,
          string googlePlaceID,
          string ruaLocalizada,
          string numeroLocalizado,
          string bairroLocalizado,
          string cepLocalizado,
          int cidadeID)
        {
            this.Latitude = latitude;
            this.Longitude = longitude;
            this.StatusLocalizacaoID = statusLocalizacao;
            this.PrecisaoLocalizacaoID = precisaoLocalizacao;
            this.DataUltimaLocalizacao = dataUltimaLocalizacao;
            this.DataUltimaTentativa = dataUltimaTentativa;
            this.StatusUltimaTentativaID = statusUltimaTentativa;
            this.GooglePlaceID = googlePlaceID;
            this.RuaLocalizada = ruaLocalizada;
            this.NumeroLocalizado = numeroLocalizado;
            this.BairroLocalizado = bairroLocalizado;
            this.CepLocalizado = cepLocalizado;
            this.CidadeID = cidadeID;
        }

        public void SetLocalizacao(Services.GoogleGeocoding.GoogleGeoCodeResponse geoCodeResponse)
        {
            // Picks one result from the list; a null pick leaves only the attempt fields updated
            // below.
            Services.GoogleGeocoding.Result geocodingResult = Services.GeocodingServices.GetResultadoMaisPreciso(geoCodeResponse.results);
            // The attempt date and status are written before the null check, so a failed lookup is
            // still recorded while the previous coordinates stay intact.
            this.DataUltimaTentativa = DateTime.Now;
            this.StatusUltimaTentativaID = geoCodeResponse.GetStatusLocalizacao();
            if (geocodingResult == null)
                return;
            // Past this point a result exists, so StatusLocalizacaoID receives the same status as
            // the attempt, and both dates get the current local time from separate DateTime.Now
            // reads. CEP and CidadeLocalizadaID are not touched.
            this.Latitude = geocodingResult.geometry.location.lat;
            this.Longitude = geocodingResult.geometry.location.lng;
            this.StatusLocalizacaoID = geoCodeResponse.GetStatusLocalizacao();
            this.PrecisaoLocalizacaoID = geocodingResult.GetPrecisao();
            this.DataUltimaLocalizacao = DateTime.Now;
            this.GooglePlaceID = geocodingResult.place_id;
            this.RuaLocalizada = geocodingResult.Rua;
            this.NumeroLocalizado = geocodingResult.Numero;
            this.BairroLocalizado = geocodingResult.Bairro;
            this.CepLocalizado = geocodingResult.CEP;
        }

        /// <summary>
        /// Records only an attempt, leaving the last known position and address unchanged.
        /// </summary>
        public void SetLocalizacao(DateTime dataUltimaTentativa, eStatusLocalizacao statusUltimaTentativa)
        {
            this.DataUltimaTentativa = dataUltimaTentativa;
            this.StatusUltimaTentativaID = statusUltimaTentativa;
        }

        /// <summary>
        /// Two clients with the same CnpjTotal are equal even if every other field differs, and two
        /// null CnpjTotal values also count as equal. other must not be null, since its CnpjTotal
        /// is read directly.
        /// </summary>
        public bool Equals(Cliente other) => this.CnpjTotal == other.CnpjTotal;

        /// <summary>
        /// Hashes only CnpjTotal, so it stays consistent with Equals; a null CnpjTotal hashes
        /// through the default comparer like any other value.
        /// </summary>
        public override int GetHashCode() => -379404772 + EqualityComparer<string>.Default.GetHashCode(this.CnpjTotal);

        public IEnumerable<Cliente> GetAll(string[] cnpjs, string stringConnection)
        {
            // Dapper expands the array bound to @cnpjs into one parameter per element, so the IN
            // list grows with cnpjs.Length.
            string sql = "Select * From " + this.NomeTabela + " Where CnpjTotal IN @cnpjs";
            // The query is buffered, so all rows are read before the connection is disposed at the
            // end of the using block.
            using (SQLiteConnection connection = new SQLiteConnection(stringConnection))
                return connection.Query<Cliente>(sql, new
                {
                    cnpjs = cnpjs
                }, null, true, new int?(), new CommandType?()).Select<Cliente, Cliente>(entidade =>
                {
                    entidade.SalvoNoBanco = true;
                    return entidade;
                });
        }
    }
}

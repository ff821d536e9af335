/*
 * Copies a stored customer's geolocation fields into a plain object. GetFromCliente takes the
 * coordinates, both statuses, the precision, the dates of the last location and the last attempt,
 * the Google place ID and the address parts that were located. The class holds only these copied
 * values and has no other behaviour.
 */
using System;
using Cyreren.Integrador.DataModel;

namespace Cyreren.Integrador.Model
{
    /// <summary>
    /// Location data of a stored customer, kept across an import that rewrites the customer.
    /// </summary>
    public class CacheLocalizacao
    {
        /// <summary>
        /// Latitude and Longitude are strings, copied exactly as the customer holds them with no
        /// parsing.
        /// </summary>
        public string Latitude { get; set; }
        public string Longitude { get; set; }
        /// <summary>
        /// This status comes from StatusLocalizacaoID, while StatusUltimaTentativa comes from
        /// StatusUltimaTentativaID, and the copy keeps the two apart.
        /// </summary>
        public eStatusLocalizacao StatusLocalizacao { get; set; }
        public ePrecisaoLocalizacao PrecisaoLocalizacao { get; set; }
        public DateTime DataUltimaLocalizacao { get; set; }
        public DateTime DataUltimaTentativa { get; set; }
        public eStatusLocalizacao StatusUltimaTentativa { get; set; }
        public string GooglePlaceID { get; set; }
        public string RuaLocalizada { get; set; }
        public string BairroLocalizado { get; set; }
        public string NumeroLocalizado { get; set; }
        public string CEPLocalizado { get; set; }
        public int? CidadeIDLocalizada { get; set; }

        /// <summary>
        /// Copies field by field with no null check, so a null cliente throws
        /// NullReferenceException.
        /// </summary>
        public static CacheLocalizacao GetFromCliente(Cliente cliente)
        {
            return new CacheLocalizacao
            {
                Latitude = cliente.Latitude,
                Longitude = cliente.Longitude,
                StatusLocalizacao = cliente.StatusLocalizacaoID,
                PrecisaoLocalizacao = cliente.PrecisaoLocalizacaoID,
                DataUltimaLocalizacao = cliente.DataUltimaLocalizacao,
                DataUltimaTentativa = cliente.DataUltimaTentativa,
                StatusUltimaTentativa = cliente.StatusUltimaTentativaID,
                GooglePlaceID = cliente.GooglePlaceID,
                RuaLocalizada = cliente.RuaLocalizada,
                BairroLocalizado = cliente.BairroLocalizado,
                NumeroLocalizado = cliente.NumeroLocalizado,
                CEPLocalizado = cliente.CepLocalizado,
                CidadeIDLocalizada = cliente.CidadeLocalizadaID
            };
        }
    }
}

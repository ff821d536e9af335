/*
 * Holds one customer record as plain settable properties with no logic, so every value, including
 * the license key and administrator password, is stored as given and no field constrains another.
 */
using System;

namespace Cyreren.Core.Model
{
    public class ClienteCRM
    {
        public int ID { get; set; }

        public string NomeFantasia { get; set; }

        public string RazaoSocial { get; set; }

        public string Site { get; set; }

        public string ChaveLicenca { get; set; }

        public Model.eStatusCliente Status { get; set; }

        public string CNPJ { get; set; }

        public int RestricaoUsuarios { get; set; }

        public bool LicencaAnalisesHabilitada { get; set; }

        public bool LicencaMapasHabilitada { get; set; }

        public Model.ePlano Plano { get; set; }

        public int GeolocalizacaoInicial { get; set; }

        public int GeolocalizacaoInicialUtilizada { get; set; }

        public int GeolocalizacaoDiaria { get; set; }

        public int Usuarios { get; set; }

        public bool PermiteLogins { get; set; }

        public string SenhaAdministrador { get; set; }

        public bool PossuiLoginNaNuvem { get; set; }

        public bool PermissaoBancoHabilitada { get; set; }

        /// <summary>
        /// Nullable, so a record can carry no timestamp at all; the cloud and mobile timestamps are
        /// set independently of each other.
        /// </summary>
        public DateTime? UltimaAtualizacaoCloud { get; set; }

        public DateTime? UltimaAtualizacaoMobile { get; set; }
    }
}

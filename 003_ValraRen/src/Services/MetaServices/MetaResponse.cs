/*
 * Data shapes that Newtonsoft.Json fills from a meta response. A MetaResponse carries scalar
 * fields and two DateOnly dates read through DateOnlyJsonConverter. It also nests a
 * MetaResponseFiltro, which holds a TipoFiltro and its list of MetaResponseFiltroValor entries,
 * and a UsuarioValor, which wraps per-user MetaUsuarioResponse values. The types hold no logic.
 */
using Newtonsoft.Json;
using ValraRen.Helpers;
using ValraRen.Views.Modulos.Acompanhamento.Metas;
using Cyreren.Services.Model;

namespace ValraRen.Services.MetaServices
{
    public class MetaResponse
    {
        public int ID { get; set; }
        public int ClienteID { get; set; }
        public string Nome { get; set; } = string.Empty;
        public decimal Valor { get; set; }
        public int Aberturas { get; set; }
        public bool Restrito { get; set; }
        [JsonConverter(typeof(DateOnlyJsonConverter))]
        public DateOnly DataInicio { get; set; }
        [JsonConverter(typeof(DateOnlyJsonConverter))]
        public DateOnly DataFim { get; set; }
        public int UsuarioClienteID { get; set; }
        public string UsuarioClienteNome { get; set; } = string.Empty;
        public eTipoMeta MetaTipoID { get; set; }
        public eSegmentacaoMeta Segmentacao { get; set; }
        public string Observacoes { get; set; } = string.Empty;
        /// <summary>
        /// Filtros and Usuarios have no initializer, so they stay null when the JSON omits them,
        /// unlike the string and list members, which start empty.
        /// </summary>
        public MetaResponseFiltro Filtros { get; set; }
        public UsuarioValor Usuarios { get; set; }

        public MetaResponse() { }
    }

    public class MetaResponseFiltro
    {
        public eTipo TipoFiltro { get; set; }
        /// <summary>
        /// Starts as an empty list, so a missing Filtros key still leaves a usable list with zero
        /// items.
        /// </summary>
        public List<MetaResponseFiltroValor> Filtros { get; set; } = [];

        public MetaResponseFiltro() { }
    }

    public class MetaResponseFiltroValor
    {
        public int ID { get; set; }
        public string Filtro { get; set; } = "";
        public decimal Valor { get; set; }
    }

    public class UsuarioValor
    {
        public List<MetaUsuarioResponse> Valores { get; set; } = [];
        public UsuarioValor() { }
    }

    public class MetaUsuarioResponse
    {
        public int UsuarioClienteID { get; set; }
        public decimal Valor { get; set; }
    }
}

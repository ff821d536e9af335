/*
 * Defines the request records for creating a goal, plus a factory that builds one from an existing
 * in-progress goal. The factory copies the goal's fields and puts its target amount into either
 * Valor or Aberturas, depending on the goal type. Filter entries and per-user entries become the
 * two child lists, and each list is empty when its source collection is null.
 */
using ValraRen.Views.Modulos.Acompanhamento.Metas;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;
using Cyreren.Services.Model;

namespace ValraRen.Services.MetaServices
{
    public record MetaCreateRequest
    {
        public string Nome
        {
            get; set;
        }
        public int Aberturas
        {
            get; set;
        }
        public decimal Valor
        {
            get; set;
        }
        public bool Restrito
        {
            get; set;
        }
        public DateOnly DataInicio
        {
            get; set;
        }
        public DateOnly DataFim
        {
            get; set;
        }
        public eTipoMeta Tipo
        {
            get; set;
        }
        public eSegmentacaoMeta Segmentacao
        {
            get; set;
        }
        public string Observacoes
        {
            get; set;
        }
        public eTipo TipoFiltro
        {
            get; set;
        }
        /// <summary>
        /// Both lists start empty, so a request built without the factory never has null lists.
        /// </summary>
        public List<MetaFiltroItemCreateRequest> Valores { get; set; } = new List<MetaFiltroItemCreateRequest>();
        public List<MetaUsuarioItemCreateRequest> ValoresUsuarios { get; set; } = new List<MetaUsuarioItemCreateRequest>();
        public static MetaCreateRequest GetFromMetaAndamento(MetaAndamento meta)
        {
            // Dereferences meta, so a null goal throws; the filter column type falls back to
            // eTipo.Nenhum when absent, and Aberturas uses Convert.ToInt32, which rounds ties to
            // even (12.5 gives 12, 13.5 gives 14) and throws OverflowException beyond the int
            // range.
            return new MetaCreateRequest()
            {
                DataInicio = meta.DataInicio,
                DataFim = meta.Prazo,
                Nome = meta.Nome,
                Restrito = meta.AcessoRestrito,
                Valor = meta.Tipo == eTipoMeta.Valor ? meta.ValorMeta : 0,
                Tipo = meta.Tipo,
                Segmentacao = meta.Segmentacao,
                TipoFiltro = meta.TipoColunaFiltro?.TipoColuna ?? eTipo.Nenhum,
                Aberturas = meta.Tipo == eTipoMeta.Valor ? 0 : Convert.ToInt32(meta.ValorMeta),
                Observacoes = meta.Observacoes,
                Valores = meta.Filtros == null ? Enumerable.Empty<MetaFiltroItemCreateRequest>().ToList() : meta.Filtros.Select(x => new MetaFiltroItemCreateRequest
                {
                    Filtro = x.NomeFiltro,
                    Valor = x.Meta,
                }).ToList(),
                ValoresUsuarios = meta.Usuarios == null ? Enumerable.Empty<MetaUsuarioItemCreateRequest>().ToList() : meta.Usuarios.Select(x => new MetaUsuarioItemCreateRequest()
                {
                    UsuarioClienteID = x.Usuario.ID,
                    Valor = x.Meta
                }).ToList(),
            };
        }
    }

    public record MetaFiltroItemCreateRequest
    {
        /// <summary>
        /// Starts as an empty string, so Filtro is non-null unless null is assigned.
        /// </summary>
        private string _filtro = "";
        public string Filtro
        {
            get
            {
                return _filtro;
            }
            set
            {
                _filtro = value;
            }
        }
        public decimal Valor
        {
            get; set;
        }
    }

    public record MetaUsuarioItemCreateRequest
    {
        private readonly int _usuarioClienteID;
        public int UsuarioClienteID
        {
            get
            {
                return _usuarioClienteID;
            }
            // Init-only, so the ID can be set only in an initializer or a with-expression, as the
            // factory does.
            init
            {
                _usuarioClienteID = value;
            }
        }
        public decimal Valor
        {
            get; set;
        }
    }
}

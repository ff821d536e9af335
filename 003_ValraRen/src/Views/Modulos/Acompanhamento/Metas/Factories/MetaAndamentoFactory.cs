using ValraRen.Services.MetaServices;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;
using Cyreren.Services;
using Cyreren.Services.Model;
using Cyreren.Helpers.Extensions;
using System;
using System.Linq;
using System.Threading.Tasks;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Factories
{
    public interface MetaAndamentoFactory
    {
        /// <summary>
        /// Chooses the progress factory from the goal type and, for value goals, its segmentation.
        /// Only the per-user split awaits a call; every other path completes synchronously.
        /// </summary>
        public static async Task<MetaAndamentoFactory> GetFactoryFromMetaResponse(MetaResponse metaResponse)
        {
            if (metaResponse.MetaTipoID == eTipoMeta.AberturaClientes) return new MetaAndamentoAberturasFactory();

            if (metaResponse.MetaTipoID == eTipoMeta.Valor)
            {
                switch (metaResponse.Segmentacao)
                {
                    case eSegmentacaoMeta.Nenhuma:
                        return new MetaAndamentoValorFactory();
                    case eSegmentacaoMeta.PorFiltro:
                        return new MetaAndamentoValorFiltroFactory();
                    case eSegmentacaoMeta.PorUsuario:
                        // The full user list is loaded before the factory is built, so the factory
                        // gets a materialized copy. A null session token throws before any service
                        // call is made.
                        return new MetaAndamentoValorUsuarioFactory((await CRMServices.GetAllUsuariosCompletoAsync(SessionSettings.Token ?? throw new Exception("Token de usuário obrigatório"))).ToList<UsuarioClienteResponse>());
                }
            }

            // Reached for any other goal type, and for value goals whose segmentation matches no
            // case above.
            throw new Exception("Tipo de meta não suportada");
        }

        /// <summary>
        /// The fraction of the goal's time span used on the given date: 0 before the start, 1 after
        /// the end, and otherwise the days elapsed over the span's days (start on day 1, end on day
        /// 31, date on day 16 gives 15 / 30 = 0.5). A one-day goal is on its end date, so the whole
        /// span counts as used.
        /// </summary>
        public static float GetPercentualPrazoAtingido(MetaResponse metaResponse, DateOnly data)
        {
            if (data < metaResponse.DataInicio) return 0;

            if (data > metaResponse.DataFim) return 1;

            if (metaResponse.DataInicio.DiasAte(metaResponse.DataFim) == 0) return 1;

            return Convert.ToSingle(metaResponse.DataInicio.DiasAte(data)) / metaResponse.DataInicio.DiasAte(metaResponse.DataFim);
        }

        MetaAndamento GetFromMetaResponse(MetaResponse metaResponse, Database virtualDatabase);

        MetaAndamento GetFromMetaResponse(MetaResponse metaResponse, Database virtualDatabase, DateOnly data);
    }
}

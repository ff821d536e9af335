using ValraRen.Services.MetaServices;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;
using Cyreren.Services;
using Cyreren.Services.Model;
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

        MetaAndamento GetFromMetaResponse(MetaResponse metaResponse, Database virtualDatabase);

        MetaAndamento GetFromMetaResponse(MetaResponse metaResponse, Database virtualDatabase, DateOnly data);
    }
}

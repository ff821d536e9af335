/*
 * Two news kinds, with Conquista as value 0 and Perda as 1.
 */
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Modulos.Acompanhamento.BotaoAtividade
{
    public enum TipoNovidade
    {
        Conquista,
        Perda
    }
}

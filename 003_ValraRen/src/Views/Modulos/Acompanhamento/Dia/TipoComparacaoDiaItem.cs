/*
 * Binds the shared comparison item type to the day comparison enum.
 */
using ValraRen.Views.Modulos.Acompanhamento.Mes;
using ValraRen.Views.Modulos.Acompanhamento.Dia.TipoComparacao;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia;

public class TipoComparacaoDiaItem : TipoComparacaoItem<eTipoComparacaoDia> { }

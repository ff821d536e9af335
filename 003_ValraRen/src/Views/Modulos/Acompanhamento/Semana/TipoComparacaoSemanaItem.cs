/*
 * A week-comparison list item that reuses the generic TipoComparacaoItem with the week comparison
 * types.
 */
using ValraRen.Views.Modulos.Acompanhamento.Mes;
using ValraRen.Views.Modulos.Acompanhamento.Semana.TipoComparacao;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana;

public class TipoComparacaoSemanaItem : TipoComparacaoItem<eTipoComparacaoSemana> { }

/*
 * Describes a sales-value goal segmented by a filter Tipo given at construction. The target is
 * still MetaResponse.Valor, while the description and the full format take their wording from the
 * Tipo's singular and plural descriptions, lowercased.
 */
using System.Windows;
using System.Windows.Media;
using ValraRen.Services.MetaServices;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Factories;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;

public class MetaAndamentoValorFiltro : MetaAndamento
{
    public MetaAndamentoValorFiltro(Tipo tipoFiltro) => _tipoFiltro = tipoFiltro;

    /// <summary>
    /// Must be non-null, since DescricaoTipo and GetValorFormatado dereference it on every call.
    /// </summary>
    private Tipo _tipoFiltro;
    public override string NomeTipoResumido => "Valor";
    public override string NomeTipo => "Valor";
    public override string DescricaoTipo => "Valor por " + _tipoFiltro.DescricaoSingular.ToLower();

    /// <summary>
    /// Only exactly 1 takes the singular; with a plural of "Lojas", 3 becomes "3 lojas".
    /// </summary>
    public override string GetValorFormatado(decimal valor) => valor == 1 ? "1 " + _tipoFiltro.DescricaoSingular.ToLower() :
                                                               $"{valor:N0} {_tipoFiltro.DescricaoPlural.ToLower()}";

    /// <summary>
    /// The short form is a bare N0 number with no unit.
    /// </summary>
    public override string GetValorFormatadoResumido(decimal valor) => valor.ToString("N0");

    public override decimal GetMeta(MetaResponse metaResponse) => metaResponse.Valor;

    public override MetaAndamentoFactory Factory => new MetaAndamentoValorFiltroFactory();
    public override ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeValor");
    public override eTipoMeta Tipo => eTipoMeta.Valor;
    public override eSegmentacaoMeta Segmentacao => eSegmentacaoMeta.PorFiltro;
}

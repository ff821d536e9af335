/*
 * Describes the plain sales-value goal kind, with no segmentation. The target is
 * MetaResponse.Valor, and amounts are shown as currency.
 */
using System.Windows;
using System.Windows.Media;
using ValraRen.Services.MetaServices;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Factories;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;

public class MetaAndamentoValor : MetaAndamento
{
    public override string NomeTipoResumido => "Valor";
    public override string NomeTipo => "Valor";
    public override string DescricaoTipo => "Valor de vendas";

    /// <summary>
    /// Both formats use "C", so the symbol and decimals follow the current culture, e.g. 1500 gives
    /// "$1,500.00" under en-US.
    /// </summary>
    public override string GetValorFormatadoResumido(decimal valor) => valor.ToString("C");
    public override string GetValorFormatado(decimal valor) => valor.ToString("C");

    public override decimal GetMeta(MetaResponse metaResponse) => metaResponse.Valor;

    public override MetaAndamentoFactory Factory => new MetaAndamentoValorFactory();
    /// <summary>
    /// FindResource throws if the IconeValor key is absent from the application resources.
    /// </summary>
    public override ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeValor");
    public override eTipoMeta Tipo => eTipoMeta.Valor;
    public override eSegmentacaoMeta Segmentacao => eSegmentacaoMeta.Nenhuma;
}

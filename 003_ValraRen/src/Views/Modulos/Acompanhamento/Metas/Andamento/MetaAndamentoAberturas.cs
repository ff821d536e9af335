/*
 * Describes a goal-progress kind counted in clients. It reads the Aberturas count from a
 * MetaResponse as the target, formats amounts as client counts, and supplies its own factory,
 * badge icon, AberturaClientes type and no segmentation.
 */
using System;
using System.Windows;
using System.Windows.Media;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Factories;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;

public class MetaAndamentoAberturas : MetaAndamento
{
    public override string NomeTipoResumido => "Clientes";
    public override string NomeTipo => "Clientes abertos";
    public override string DescricaoTipo => "Clientes abertos";

    public override MetaAndamentoFactory Factory => new MetaAndamentoAberturasFactory();

    /// <summary>
    /// Aberturas is converted to decimal to fit the decimal target signature that all goal kinds
    /// share.
    /// </summary>
    public override decimal GetMeta(ValraRen.Services.MetaServices.MetaResponse metaResponse) => Convert.ToDecimal( metaResponse.Aberturas );

    /// <summary>
    /// Only exactly 1 takes the singular; any other value, 0 included, uses N0, e.g. 1200 gives
    /// "1,200 clientes" under en-US.
    /// </summary>
    public override string GetValorFormatado(decimal valor) => valor == 1 ? "1 cliente" :
                                                                $"{valor:N0} clientes";

    public override string GetValorFormatadoResumido(decimal valor) => valor.ToString("N0");
    public override ImageSource Icone => (ImageSource)Application.Current.FindResource("BadgetClienteNovo");
    public override eTipoMeta Tipo => eTipoMeta.AberturaClientes;
    public override eSegmentacaoMeta Segmentacao => eSegmentacaoMeta.Nenhuma;
}

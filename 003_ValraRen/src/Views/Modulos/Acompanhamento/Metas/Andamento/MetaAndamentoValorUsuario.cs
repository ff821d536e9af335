/*
 * Describes a sales-value goal segmented per user. It keeps the user list given at construction
 * and passes it to its factory, reads the target from MetaResponse.Valor, and labels full-format
 * amounts as user counts.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Media;
using ValraRen.Services.MetaServices;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Factories;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;

public class MetaAndamentoValorUsuario : MetaAndamento
{
    public MetaAndamentoValorUsuario(List<UsuarioClienteResponse> usuarios) => _usuarios = usuarios;

    /// <summary>
    /// Held by reference and handed to every factory that Factory builds.
    /// </summary>
    private List<UsuarioClienteResponse> _usuarios;

    public override string NomeTipoResumido => "Valor";
    public override string NomeTipo => "Valor";
    public override string DescricaoTipo => "Valor por usuário";

    /// <summary>
    /// Exactly 1 reads "1 usuário"; other values use N0, e.g. 12 gives "12 usuários".
    /// </summary>
    public override string GetValorFormatado(decimal valor) => valor == 1 ? "1 usuário" :
                                                                $"{valor:N0} usuários";

    public override string GetValorFormatadoResumido(decimal valor) => valor.ToString("N0");

    public override decimal GetMeta(MetaResponse metaResponse) => metaResponse.Valor;

    /// <summary>
    /// A new factory is created on every read of Factory, each given the same list.
    /// </summary>
    public override MetaAndamentoFactory Factory => new MetaAndamentoValorUsuarioFactory(_usuarios);
    public override ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeValor");
    public override eTipoMeta Tipo => eTipoMeta.Valor;
    public override eSegmentacaoMeta Segmentacao => eSegmentacaoMeta.PorUsuario;
}

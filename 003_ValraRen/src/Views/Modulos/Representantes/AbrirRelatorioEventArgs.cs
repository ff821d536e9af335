/*
 * Event data naming a module and the configuration to open its report with; both values are fixed
 * once the object is created.
 */
using System;

namespace ValraRen.Views.Modulos.Representantes;

public class AbrirRelatorioEventArgs : EventArgs
{
    public AbrirRelatorioEventArgs(ValraRen.Model.eModulo modulo, ValraRen.Model.IConfiguracoesModulo configuracoes)
    {
        Modulo = modulo;
        this.Configuracoes = configuracoes;
    }

    public ValraRen.Model.eModulo Modulo { get; init; }
    public ValraRen.Model.IConfiguracoesModulo Configuracoes { get; init; }
}

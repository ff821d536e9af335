using ValraRen.Views.Pagina;

namespace ValraRen.Views.Controls.Abas
{

    /// <summary>
    /// Content hosted inside a tab. The tab host listens to these events to update its header or
    /// open more tabs. Dispose runs when the tab is removed, so subscriptions should be released
    /// there.
    /// </summary>
    public interface IConteudoAba : IDisposable
    {
        /// <summary>
        /// Evento para notificar quando o título da aba mudar.
        /// </summary>
        event EventHandler<TituloAlteradoEventArgs>? TituloAlterado;

        /// <summary>
        /// Evento para notificar quando o ícone da aba mudar.
        /// </summary>
        event EventHandler<IconeAlteradoEventArgs>? IconeAlterado;

        /// <summary>
        /// Evento para notificar quando uma nova aba deverá abrir.
        /// </summary>
        event EventHandler<NovaAbaAdicionadaEventArgs>? NovaAbaAdicionada;

        /// <summary>
        /// Evento para notificar quando o tooltip da aba mudar.
        /// </summary>
        event EventHandler<TooltipAlteradoEventArgs>? TooltipAlterado;
    }
}

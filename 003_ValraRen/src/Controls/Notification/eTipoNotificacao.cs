/*
 * Four notification kinds, Informacao through Erro, numbered 0 to 3.
 */
namespace ValraRen.Controls.Notification;

public enum eTipoNotificacao
{
    Informacao,
    Sucesso,
    Alerta,
    Erro
}

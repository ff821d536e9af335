/*
 * Declares one asynchronous send taking a sender name and address, several recipient addresses and
 * a message body.
 */
namespace ValraRen.Services.MailService
{
    public interface IMailSender
    {
        Task EnviarEmailAsync(string nomeRemetente, string emailRemetente, string[] emailsDestinatarios, string mensagem);
    }
}

namespace ValraRen.Services.MailService
{
    /// <summary>
    /// Body of the e-mail service's request that sends the link of a map shared online.
    /// </summary>
    public record MailMapObject(string LinkMapa, string Validade, string NomeMapa, string NomeRemetente, string EmailRemetente,
                                string[] EmailsDestinatarios, string Observacoes, string Periodo, Dictionary<string, string[]> Filtros);

    /// <summary>
    /// Body of the e-mail service's request that sends the link of an uploaded report file.
    /// </summary>
    public record MailFileObject(string NomeRemetente, string EmailRemetente, string[] EmailsDestinatarios, string NomeRelatorio,
                                 string LinkArquivo, string Validade, string Observacoes, string Periodo, Dictionary<string, string[]> Filtros);
}

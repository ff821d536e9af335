using ValraRen.Services.Receita;

namespace ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato;

/// <summary>
/// Contact data of a company from the federal registry (Receita): its e-mail and phone numbers.
/// </summary>
public class DadosReceita
{
    public string? Email { get; set; }
    public List<string> Telefones { get; set; } = [];

    public static DadosReceita FromReceitaResponse(ReceitaResponse resposta)
    {
        var estabelecimento = resposta.estabelecimento;
        return new DadosReceita
        {
            Email = estabelecimento?.email,
            Telefones = new[] { (estabelecimento?.ddd1, estabelecimento?.telefone1), (estabelecimento?.ddd2, estabelecimento?.telefone2) }
                .Where(x => !string.IsNullOrWhiteSpace(x.Item2))
                .Select(x => $"{x.Item1}{x.Item2}")
                .ToList()
        };
    }
}

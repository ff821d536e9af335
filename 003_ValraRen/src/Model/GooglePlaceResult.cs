namespace ValraRen.Model;

/// <summary>
/// A customer's place as found on Google Maps (details kept in the place cache).
/// </summary>
public class GooglePlaceResult
{
    public string? Nome { get; set; }
    public string? Endereco { get; set; }
    public bool? AbertoAgora { get; set; }
    public List<string>? HorariosFuncionamento { get; set; }
    public string? Telefone { get; set; }
    public string? WebsiteURL { get; set; }
    public string? GoogleMapsURL { get; set; }
    public string? PhotoID { get; set; }
    public string? Cidade { get; set; }
    public string? Estado { get; set; }
}

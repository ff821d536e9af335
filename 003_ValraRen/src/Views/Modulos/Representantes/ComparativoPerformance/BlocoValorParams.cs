/*
 * Bundles one BlocoValorDados with two period names and a ranking type, all of them required and
 * init-only.
 */
namespace ValraRen.Views.Modulos.Representantes.ComparativoPerformance
{
    public class BlocoValorParams
    {
        public required BlocoValorDados ValorDados { get; init; }
        public required string NomePeriodo { get; init; }
        public required string NomePeriodoAnterior { get; init; }
        public required eTipoRanking TipoRanking { get; init; }
    }
}

/*
 * Declares settable string properties that each start as an empty string rather than null, plus
 * one boolean flag, on one part of a partial class.
 */
namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    public partial class RelatorioVendasClienteFiliaisAgrupadasList
    {
        public string Nome { get; set; } = string.Empty;
        public string Representantes { get; set; } = string.Empty;
        public string CNPJ { get; set; } = string.Empty;
        public string Telefones { get; set; } = string.Empty;
        public string Emails { get; set; } = string.Empty;
        /// <summary>
        /// The five numbered fields, like the others, start empty, so reading one before it is set
        /// gives an empty string.
        /// </summary>
        public string Campos1 { get; set; } = string.Empty;
        public string Campos2 { get; set; } = string.Empty;
        public string Campos3 { get; set; } = string.Empty;
        public string Campos4 { get; set; } = string.Empty;
        public string Campos5 { get; set; } = string.Empty;
        /// <summary>
        /// Starts true, so a new instance has this flag set until code assigns false.
        /// </summary>
        public bool Visivel { get; set; } = true;
    }
}

namespace Cyreren.Integrador.Model
{
    /// <summary>
    /// User preferences, saved in preferencias.json in the Integrador folder.
    /// </summary>
    public class Preferencias
    {
        public string EmailLogin { get; set; }
        public string ArquivoVendas { get; set; }
        public string BancoCyreren { get; set; }
        public bool ApagaVendas { get; set; }
        public bool EnviaNuvem { get; set; }
        public bool EnviaMobile { get; set; }
        public Importacao Importacao { get; set; }
    }

    /// <summary>
    /// How the source is read: header row, decimal separator, accent normalisation and layout.
    /// </summary>
    public class Importacao
    {
        public bool PossuiCabecalho { get; set; } = true;
        public bool Normalizar { get; set; } = true;
        public eSeparadorDecimal SeparadorDecimal { get; set; } = eSeparadorDecimal.Virgula;
        public LayoutImportacao LayoutImportacao { get; set; }

        /// <summary>
        /// Settings of installs from before the configurable layout: fixed-width files without a
        /// header row.
        /// </summary>
        public static Importacao GetImportacaoLegada()
        {
            return new Importacao { PossuiCabecalho = false };
        }
    }

    public class LayoutPredefinido
    {
        public string Nome { get; set; }
        public Importacao Importacao { get; set; }
    }

    public class SeparadorItem
    {
        public string Nome { get; set; }
        public eSeparadorDecimal Tipo { get; set; }
    }
}

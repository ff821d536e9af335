/*
 * Mutable data record for one meta, holding its client ID, name, decimal value, opening count,
 * restriction flag, start and end dates, type, segmentation and optional notes.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Metas
{
    public class Meta
    {
        public int ID { get; set; }
        public int ClienteID { get; set; }
        public string Nome { get; set; }
        public decimal Valor { get; set; }
        public int Aberturas { get; set; }
        public bool Restrito { get; set; }
        public DateOnly DataInicio { get; set; }
        public DateOnly DataFim { get; set; }
        public eTipoMeta Tipo { get; set; }
        public eSegmentacaoMeta Segmentacao { get; set; }
        public string? Observacoes { get; set; }
    }
}

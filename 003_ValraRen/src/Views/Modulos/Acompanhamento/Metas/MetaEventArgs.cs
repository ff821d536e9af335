/*
 * Event payloads carrying a deleted meta's ID or the MetaAndamento to edit, plus a per-filter
 * summary of target against achieved value.
 */
using System;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas
{
    public class MetaExcluidaEventArgs : EventArgs
    {
        public int MetaID { get; set; }
        public MetaExcluidaEventArgs(int metaID) => MetaID = metaID;
    }


    public class MetaEditarEventArgs : EventArgs
    {
        public Andamento.MetaAndamento MetaAndamento { get; set; }
        public MetaEditarEventArgs(Andamento.MetaAndamento metaAndamento) => MetaAndamento = metaAndamento;
    }


    public class MetaFiltroRealizado
    {
        public string NomeFiltro { get; init; } = "";
        public decimal Meta { get; init; }
        public decimal Realizado { get; init; }
        /// <summary>
        /// A ratio, not a percentage: Meta 200 and Realizado 50 give 0.25, and a zero Meta returns
        /// 0 instead of dividing by zero.
        /// </summary>
        public float PercentualRealizado => Meta == 0 ? 0 : Convert.ToSingle(Realizado / Meta);
        /// <summary>
        /// Compared directly, so with Meta 0 any non-negative Realizado counts as reached even
        /// though the ratio stays 0.
        /// </summary>
        public bool MetaAtingida => Realizado >= Meta;
    }
}

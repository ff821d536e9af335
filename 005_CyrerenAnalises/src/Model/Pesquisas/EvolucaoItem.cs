/*
 * Holds one dated point of an evolution series: the emission date plus value, profitability,
 * quantity, litres, kilos and metres. Those measures are typed object, so they can hold any value,
 * including null, and readers must cast them.
 */
using System;

namespace Cyreren.Analises.Model.Pesquisas
{
    public class EvolucaoItem
    {
        public EvolucaoItem()
        {

        }

        public EvolucaoItem(DateTime emissao, object valor, object rentabilidade, object quantidade, object litros, object quilos, object metros)
        {
            Emissao = emissao;
            Valor = valor;
            Rentabilidade = rentabilidade;
            Quantidade = quantidade;
            Litros = litros;
            Quilos = quilos;
            Metros = metros;
        }

        public DateTime Emissao { get; set; }
        public object Valor { get; set; }
        public object Rentabilidade { get; set; }
        public object Quantidade { get; set; }
        public object Litros { get; set; }
        public object Quilos { get; set; }
        public object Metros { get; set; }
    }
}

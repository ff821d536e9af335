/*
 * Holds one date bucket of summed sales measures from the evolution query, with equality, hashing
 * and ordering all based on Emissao alone.
 */
using System;
using System.Collections.Generic;
using System.Drawing;

namespace Cyreren.Analises.Model.Pesquisas
{
    public class EvolucaoItem : iElemento
    {
        public DateTime Emissao { get; set; }
        public Color CorPrincipal { get; set; }

        /// <summary>
        /// The measures are object-typed so both database values and the literal zeros used for gap
        /// rows fit.
        /// </summary>
        public EvolucaoItem(DateTime emissao, object valor, object rentabilidade, object quantidade, object litros, object quilos, object metros)
        {
            Emissao = emissao;
            Valor = valor;
            Rentabilidade = rentabilidade;
            Quantidade = quantidade;
            Metros = metros;
            Quilos = quilos;
            Litros = litros;
        }

        public string Descricao
        {
            // "Y" gives the current culture's year-month pattern, so days of one month share a
            // description.
            get { return Emissao.ToString("Y"); }
        }

        public override bool Equals(object obj)
        {
            // A null argument returns false, but an argument of another type throws
            // InvalidCastException at this cast.
            EvolucaoItem item = (EvolucaoItem)obj;

            if (item == null) return false;

            return Emissao == item.Emissao;
        }

        public override int GetHashCode()
        {
            // Only Emissao feeds the hash, which keeps it consistent with Equals.
            int hashCode = 739952272;
            hashCode = hashCode * -1521134295 + Emissao.GetHashCode();
            return hashCode;
        }

        public int CompareTo(EvolucaoItem other)
        {
            return Emissao.CompareTo(other.Emissao);
        }

        #region OverVariaveis

        public List<PropriedadesElemento> RetornaPropriedades()
        {
            return new List<PropriedadesElemento>();
        }

        public object Valor { get; set; }

        public object Rentabilidade { get; set; }

        public object Quantidade { get; set; }

        public object Litros { get; set; }

        public object Quilos { get; set; }

        public object Metros { get; set; }

        /// <summary>
        /// Fontes, OutroValor, Devolucao and Mes always read null and ignore writes.
        /// </summary>
        public object Fontes
        {
            get { return null; }
            set { }
        }

        public object OutroValor
        {
            get { return null; }
            set { }
        }

        public object Devolucao
        {
            get { return null; }
            set { }
        }

        public object Mes
        {
            get { return null; }
            set { }
        }

        #endregion
    }
}

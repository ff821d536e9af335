/*
 * Holds one chart point: a quantity with its description and period, plus the entities behind it,
 * which are fetched only when read, through a delegate given to the constructor.
 */
using Cyreren.Helpers.Datas;
using System;
using System.Collections.Generic;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Dashboard
{
    public class GraficoItem
    {
        #region Atributos

        private readonly Func<IEnumerable<EntidadeData>> _getEntidades;

        #endregion

        #region Propriedades

        public double Quantidade { get; init; }

        public string DescricaoQuantidade { get; init; }
        public Cyreren.Helpers.Datas.Periodo Periodo { get; init; }

        public IEnumerable<EntidadeData> Entidades
        {
            get
            {
                // The delegate runs again on every read, so results are never cached, and a null
                // delegate yields a new empty list rather than null.
                if (_getEntidades is not null)
                    return _getEntidades();
                else
                    return new List<EntidadeData>();
            }
        }
        #endregion

        #region Construtores
        public GraficoItem(double quantidade, string descricaoQuantidade, Cyreren.Helpers.Datas.Periodo periodo, Func<IEnumerable<EntidadeData>> getEntidades)
        {
            Quantidade = quantidade;
            Periodo = periodo;
            DescricaoQuantidade = descricaoQuantidade;
            _getEntidades = getEntidades;
        }


        #endregion
    }

    /// <summary>
    /// Plain holder of a name, an ID and a date for each entity listed under a chart point.
    /// </summary>
    public class EntidadeData
    {
        public EntidadeData(string nome, int id, DateOnly data)
        {
            Nome = nome;
            ID = id;
            Data = data;
        }

        public string Nome { get; set; }
        public int ID { get; set; }
        public DateOnly Data { get; set; }
    }
}

/*
 * Represents one half-year, Jan 1–Jun 30 or Jul 1–Dec 31, identified by number and year, whose
 * Inicial and Final may be narrowed to a permitted range. The static factories find the half
 * containing a date, split a date range into halves, or build a given half, and each of them ends
 * in the constructor that clips the standard bounds to a Periodo. Identity, ordering and hashing
 * use only number and year, so a clipped half equals the full one. Stepping back by one half or
 * one year returns the unclipped half.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Cyreren.Helpers.Datas
{
    public class Semestre : PeriodoCalendario, IComparable<Semestre>, IComparable
    {
        public eSemestre NumeroSemestre { get; private set; }
        public int Ano { get; private set; }

        /// <summary>
        /// Clips the standard half-year bounds to periodoPermitido: the later of the two starts
        /// becomes Inicial and the earlier of the two ends becomes Final.
        /// </summary>
        public Semestre(Periodo periodoPermitido, eSemestre numeroSemestre, int ano)
        {
            this.NumeroSemestre = numeroSemestre;
            this.Ano = ano;

            var periodoSemestre = GetPeriodo(numeroSemestre, ano, periodoPermitido);

            this.Inicial = periodoSemestre.Inicial;
            this.Final = periodoSemestre.Final;
        }

        /// <summary>
        /// Uses the full DateOnly range as the permitted period, so Inicial and Final are the
        /// unclipped half-year bounds.
        /// </summary>
        public Semestre(eSemestre numeroSemestre, int ano)
        {
            this.NumeroSemestre = numeroSemestre;
            this.Ano = ano;

            var periodoSemestre = GetPeriodo(numeroSemestre, ano);

            this.Inicial = periodoSemestre.Inicial;
            this.Final = periodoSemestre.Final;
        }

        private Periodo GetPeriodo(eSemestre semestre, int ano)
        {
            var periodo = new Periodo(DateOnly.MinValue, DateOnly.MaxValue);
            return GetPeriodo(semestre, ano, periodo);
        }

        private Periodo GetPeriodo(eSemestre semestre, int ano, Periodo periodoPermitido)
        {
            // Rebuilt on each call because the bounds depend on ano; an eSemestre value missing
            // from it makes the indexer throw KeyNotFoundException.
            Dictionary<eSemestre, Periodo> periodosSemestre = new()
            {
                { eSemestre.Primeiro, new Periodo(new DateOnly(ano, 1, 1), new DateOnly(ano, 6, 30)) },
                { eSemestre.Segundo, new Periodo(new DateOnly(ano, 7, 1), new DateOnly(ano, 12, 31)) }
            };

            Periodo periodo = periodosSemestre[semestre];

            if (periodoPermitido.Inicial > periodo.Inicial)
            {
                periodo.Inicial = periodoPermitido.Inicial;
            }
            if (periodoPermitido.Final < periodo.Final)
            {
                periodo.Final = periodoPermitido.Final;
            }

            return periodo;
        }

        public override int PeriodosPorAno => 2;
        /// <summary>
        /// Splits the range from dataInicial to dataFinal into half-years in date order, each
        /// clipped to the range. Example: 2023-05-10 to 2024-02-15 yields first half 2023 (May
        /// 10–Jun 30), second half 2023 (Jul 1–Dec 31) and first half 2024 (Jan 1–Feb 15).
        /// </summary>
        public static IEnumerable<Semestre> GetSemestres(DateOnly dataInicial, DateOnly dataFinal)
        {
            // MinValue in either bound is treated as an unset date and yields nothing.
            if (dataInicial == DateOnly.MinValue || dataFinal == DateOnly.MinValue)
            {
                yield break;
            }

            // One entry per calendar year the range touches; because this is an iterator, a final
            // year before the initial year makes Enumerable.Range throw only when enumeration
            // starts.
            var anos = Enumerable.Range(dataInicial.Year, (dataFinal.Year - dataInicial.Year) + 1);

            foreach (int ano in anos)
            {
                // Overlap test for Jan 1–Jun 30: the range starts before Jul 1 and ends on or
                // after Jan 1.
                if (dataInicial < new DateOnly(ano, 7, 1) && dataFinal >= new DateOnly(ano, 1, 1) )
                {
                    // The later start and the earlier end give the intersection of the range with
                    // this half.
                    DateOnly minDate = new DateOnly[] { new DateOnly(ano, 1, 1), dataInicial }.Max();
                    DateOnly maxDate = new DateOnly[] { new DateOnly(ano, 6, 30), dataFinal }.Min();

                    Periodo periodo = new(minDate, maxDate);

                    yield return new Semestre(periodo, eSemestre.Primeiro, ano);
                }
                if (dataInicial <= new DateOnly(ano, 12, 31) && dataFinal >= new DateOnly(ano, 7, 1) )
                {
                    DateOnly minDate = new DateOnly[] { new DateOnly(ano, 7, 1), dataInicial }.Max();
                    DateOnly maxDate = new DateOnly[] { new DateOnly(ano, 12, 31), dataFinal }.Min();
                    Periodo periodo = new(minDate, maxDate);
                    yield return new Semestre(periodo, eSemestre.Segundo, ano);
                }
            }
        }

        public static Semestre GetSemestre(DateOnly data)
        {
            // Months 7 to 12 are the second half and months 1 to 6 the first.
            eSemestre numeroSemestre = data.Month >= 7 ? eSemestre.Segundo : eSemestre.Primeiro;
            return GetSemestre(numeroSemestre, data.Year);
        }

        public static Semestre GetSemestre(eSemestre numeroSemestre, int ano)
        {
            var periodoInicial = new Periodo(DateOnly.MinValue, DateOnly.MaxValue);
            return GetSemestre(numeroSemestre, ano, periodoInicial);
        }

        /// <summary>
        /// Clips here and again in the constructor; the second clip changes nothing because the
        /// bounds already lie inside periodoValido.
        /// </summary>
        public static Semestre GetSemestre(eSemestre numeroSemestre, int ano, Periodo periodoValido)
        {
            Dictionary<eSemestre, Periodo> periodosSemestre = new()
            {
                { eSemestre.Primeiro, new Periodo(new DateOnly(ano, 1, 1), new DateOnly(ano, 6, 30)) },
                { eSemestre.Segundo, new Periodo(new DateOnly(ano, 7, 1), new DateOnly(ano, 12, 31)) }
            };

            Periodo periodo = periodosSemestre[numeroSemestre];

            if (periodoValido.Inicial > periodo.Inicial)
            {
                periodo.Inicial = periodoValido.Inicial;
            }
            if (periodoValido.Final < periodo.Final)
            {
                periodo.Final = periodoValido.Final;
            }

            Semestre semestre = new(periodo, numeroSemestre, ano);

            return semestre;
        }

        /// <summary>
        /// Steps back one half: the second half goes to the first half of the same year, and the
        /// first half goes to the second half of the previous year, e.g. first 2024 → second 2023.
        /// The result is unclipped.
        /// </summary>
        public Semestre GetSemestreAnterior()
        {
            if (this.NumeroSemestre == eSemestre.Segundo)
            {
                return GetSemestre(eSemestre.Primeiro, this.Ano);
            }

            return GetSemestre(eSemestre.Segundo, this.Ano - 1);
        }

        public Semestre GetSemestreAnoAnterior()
        {
            return GetSemestre(this.NumeroSemestre, this.Ano - 1);
        }

        /// <summary>
        /// Orders by year, then by the underlying value of NumeroSemestre; Inicial and Final are
        /// ignored.
        /// </summary>
        public int CompareTo(Semestre? other)
        {
            // Compare the year
            if (this.Ano > other.Ano)
            {
                return 1;
            }
            else if (this.Ano < other.Ano)
            {
                return -1;
            }
            else
            {
                // Compare the Semestre number
                if (this.NumeroSemestre > other.NumeroSemestre)
                {
                    return 1;
                }
                else if (this.NumeroSemestre < other.NumeroSemestre)
                {
                    return -1;
                }
                else
                {
                    return 0;
                }
            }
        }

        /// <summary>
        /// The cast throws InvalidCastException for an object that is not a Semestre.
        /// </summary>
        public int CompareTo(object? obj)
        {
            return CompareTo((Semestre)obj);
        }

        /// <summary>
        /// Only number and year count, matching CompareTo and GetHashCode, so a clipped half equals
        /// the full one.
        /// </summary>
        public override bool Equals(object? obj)
        {
            var other = obj as Semestre;

            if (other == null)
            {
                return false;
            }

            return this.Ano == other.Ano && this.NumeroSemestre == other.NumeroSemestre;
        }

        public override string ToString()
        {
            return $"{(int)this.NumeroSemestre}º semestre de {this.Ano}";
        }

        public override string ToShortString()
        {
            // Drops the first two characters of the year, e.g. 2024 → "24".
            return $"{(int)this.NumeroSemestre}º sem. {this.Ano.ToString()[2..]}";
        }

        public override int GetHashCode()
        {
            return HashCode.Combine(this.NumeroSemestre, this.Ano);
        }

        public override PeriodoCalendario GetPeriodoAnoAnterior()
        {
            return new Semestre(this.NumeroSemestre, this.Ano - 1);
        }

        /// <summary>
        /// The longest half-year: July to December is 31+31+30+31+30+31 = 184 days, while the first
        /// half has at most 182.
        /// </summary>
        public override int MaximoDias => 184;

        /// <summary>
        /// Unclipped end of the half containing data, e.g. 2024-03-15 → 2024-06-30.
        /// </summary>
        public override DateOnly GetUltimoDiaPossivelPeriodo(DateOnly data)
        {
            return GetSemestre(data).Final;
        }
        public override PeriodoCalendario GetPeriodoFromData(DateOnly data)
        {
            return GetSemestre(data);
        }

        /// <summary>
        /// Takes only the half number from data, then builds that half of data's year clipped to
        /// periodoPermitido.
        /// </summary>
        public override PeriodoCalendario GetPeriodoFromData(DateOnly data, Periodo periodoPermitido)
        {
            var semestre = GetSemestre(data).NumeroSemestre;
            return GetSemestre(semestre, data.Year, periodoPermitido);
        }
    }

}

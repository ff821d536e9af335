/*
 * Represents one calendar quarter, identified by number and year, whose Inicial and Final may be
 * narrowed to part of it. The core factory GetTrimestre(Periodo, int, eTrimestre) computes the
 * standard quarter bounds, returns null when they miss the given period and otherwise clips them.
 * The other factories, GetTrimestres and the two-argument constructor all go through it. Unlike
 * Semestre, the constructor that takes a Periodo stores that period's bounds as given rather than
 * clipping the quarter bounds. Identity, ordering and hashing use only number and year.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Cyreren.Helpers.Datas
{
    public class Trimestre : PeriodoCalendario, IComparable<Trimestre>, IComparable
    {
        public eTrimestre NumeroTrimestre { get; private set; }
        public int Ano { get; private set; }
        /// <summary>
        /// Full quarter bounds come from GetTrimestre with an unbounded period; a year outside
        /// DateOnly's year range throws ArgumentException there.
        /// </summary>
        public Trimestre(eTrimestre numeroTrimestre, int ano)
        {
            NumeroTrimestre = numeroTrimestre;
            Ano = ano;
            var trimestre = GetTrimestre(ano, numeroTrimestre);

            Inicial = trimestre.Inicial;
            Final = trimestre.Final;
        }

        /// <summary>
        /// The bounds ignore numeroTrimestre and ano: Inicial and Final come straight from
        /// periodoPermitido, and a null period gives the full DateOnly range. GetTrimestre passes
        /// bounds already clipped to the quarter.
        /// </summary>
        public Trimestre(Periodo periodoPermitido, eTrimestre numeroTrimestre, int ano)
        {
            NumeroTrimestre = numeroTrimestre;
            Ano = ano;

            this.Inicial = periodoPermitido?.Inicial ?? DateOnly.MinValue;
            this.Final = periodoPermitido?.Final ?? DateOnly.MaxValue;
        }

        /// <summary>
        /// Splits periodo into clipped quarters, year by year and, within a year, in Enum.GetValues
        /// order, skipping quarters that miss it. Example: 2023-11-15 to 2024-02-10 gives the
        /// fourth quarter of 2023 (Nov 15–Dec 31) and the first of 2024 (Jan 1–Feb 10).
        /// </summary>
        public static Trimestre[] GetTrimestres(Periodo periodo)
        {
            if (periodo == null)
            {
                throw new ArgumentNullException(nameof(periodo));
            }

            List<Trimestre> listaTrimestres = new();
            // A final year before the initial year makes Enumerable.Range throw
            // ArgumentOutOfRangeException.
            var anos = Enumerable.Range(periodo.Inicial.Year, (periodo.Final.Year - periodo.Inicial.Year) + 1);
            foreach (int ano in anos)
            {
                foreach (eTrimestre numeroTrimestre in Enum.GetValues(typeof(eTrimestre)))
                {
                    var trimestre = GetTrimestre(periodo, ano, numeroTrimestre);
                    // Null marks a quarter that does not overlap periodo.
                    if (trimestre != null)
                    {
                        listaTrimestres.Add(trimestre);
                    }
                }
            }

            return listaTrimestres.ToArray();
        }

        /// <summary>
        /// Throws ArgumentException if data's year is outside periodoTotal's years, and returns
        /// null if data's quarter does not overlap periodoTotal.
        /// </summary>
        public static Trimestre GetTrimestre(Periodo periodoTotal, DateOnly data)
        {
            var numeroTrimestre = GetNumeroTrimestre(data);
            return GetTrimestre(periodoTotal, data.Year, numeroTrimestre);
        }

        public static Trimestre GetTrimestre(DateOnly data)
        {
            var numeroTrimestre = GetNumeroTrimestre(data);
            return GetTrimestre(new(DateOnly.MinValue, DateOnly.MaxValue), data.Year, numeroTrimestre);
        }

        public override int PeriodosPorAno => 4;

        /// <summary>
        /// Checks start months from the last quarter down, so the first start month not after
        /// data's month wins; e.g. August (8) is below 10 but at least 7, giving Terceiro.
        /// </summary>
        private static eTrimestre GetNumeroTrimestre(DateOnly data)
        {
            Dictionary<eTrimestre, int> mesesPorNumero = new()
            {
                { eTrimestre.Primeiro, 1 },
                { eTrimestre.Segundo, 4 },
                { eTrimestre.Terceiro, 7 },
                { eTrimestre.Quarto, 10 }
            };

            int month = data.Month;

            if (month >= mesesPorNumero[eTrimestre.Quarto])
            {
                return eTrimestre.Quarto;
            }
            else if (month >= mesesPorNumero[eTrimestre.Terceiro])
            {
                return eTrimestre.Terceiro;
            }
            else if (month >= mesesPorNumero[eTrimestre.Segundo])
            {
                return eTrimestre.Segundo;
            }
            else
            {
                return eTrimestre.Primeiro;
            }
        }

        /// <summary>
        /// Steps back one quarter, wrapping from the first quarter to the fourth of the previous
        /// year, e.g. first 2024 → fourth 2023; the result spans the full quarter.
        /// </summary>
        public Trimestre GetTrimestreAnterior()
        {
            eTrimestre GetNumeroTrimestreAnterior(eTrimestre numeroTrimestre)
            {
                // The discard arm covers Quarto, which maps to Terceiro.
                return numeroTrimestre switch
                {
                    eTrimestre.Primeiro => eTrimestre.Quarto,
                    eTrimestre.Segundo => eTrimestre.Primeiro,
                    eTrimestre.Terceiro => eTrimestre.Segundo,
                    _ => eTrimestre.Terceiro,
                };
            }

            int GetAnoTrimestreAnterior(eTrimestre numeroTrimestre, int ano)
            {
                return numeroTrimestre == eTrimestre.Primeiro ? ano - 1 : ano;
            }

            var numeroTrimestreAnterior = GetNumeroTrimestreAnterior(this.NumeroTrimestre);

            return GetTrimestre(GetAnoTrimestreAnterior(this.NumeroTrimestre, this.Ano), numeroTrimestreAnterior);
        }

        public static Trimestre GetTrimestre(int ano, eTrimestre numeroTrimestre)
        {
            return GetTrimestre(new(DateOnly.MinValue, DateOnly.MaxValue), ano, numeroTrimestre);
        }

        /// <summary>
        /// Throws for a null period, a year outside the period's years, or an unknown quarter
        /// number; returns null when the quarter lies wholly before or after the period.
        /// </summary>
        public static Trimestre GetTrimestre(Periodo periodoTotal, int ano, eTrimestre numeroTrimestre)
        {
            if (periodoTotal == null)
            {
                throw new ArgumentNullException(nameof(periodoTotal));
            }
            if (ano < periodoTotal.Inicial.Year || ano > periodoTotal.Final.Year)
            {
                throw new ArgumentException("Ano inválido");
            }

            Periodo periodoTrimestre = numeroTrimestre switch
            {
                eTrimestre.Quarto => new Periodo(new DateOnly(ano, 10, 1), new DateOnly(ano, 12, 31)),
                eTrimestre.Terceiro => new Periodo(new DateOnly(ano, 7, 1), new DateOnly(ano, 9, 30)),
                eTrimestre.Segundo => new Periodo(new DateOnly(ano, 4, 1), new DateOnly(ano, 6, 30)),
                eTrimestre.Primeiro => new Periodo(new DateOnly(ano, 1, 1), new DateOnly(ano, 3, 31)),
                _ => throw new Exception("Trimestre inválido"),
            };

            // The whole quarter ends before the period starts.
            if (periodoTotal.Inicial > periodoTrimestre.Final)
            {
                return null;
            }

            if (periodoTotal.Final < periodoTrimestre.Inicial)
            {
                return null;
            }

            // Clips to the intersection; e.g. a period starting 2023-11-15 makes the fourth
            // quarter of 2023 start on Nov 15.
            if (periodoTrimestre.Inicial < periodoTotal.Inicial)
            {
                periodoTrimestre.Inicial = periodoTotal.Inicial;
            }
            if (periodoTrimestre.Final > periodoTotal.Final)
            {
                periodoTrimestre.Final = periodoTotal.Final;
            }

            var trimestre = new Trimestre(periodoTrimestre, numeroTrimestre, ano);
            return trimestre;
        }

        /// <summary>
        /// Orders by year, then by the underlying value of NumeroTrimestre; a null argument throws
        /// ArgumentNullException.
        /// </summary>
        public int CompareTo(Trimestre? other)
        {
            if (other == null)
            {
                throw new ArgumentNullException(nameof(other));
            }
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
                // Compare the trimestre number
                if (this.NumeroTrimestre > other.NumeroTrimestre)
                {
                    return 1;
                }
                else if (this.NumeroTrimestre < other.NumeroTrimestre)
                {
                    return -1;
                }
                else
                {
                    return 0;
                }
            }
        }

        public int CompareTo(object? obj)
        {
            return CompareTo((Trimestre)obj);
        }

        /// <summary>
        /// Only number and year count, matching CompareTo and GetHashCode, so a clipped quarter
        /// equals the full one.
        /// </summary>
        public override bool Equals(object? obj)
        {
            var other = obj as Trimestre;

            if (other == null)
            {
                return false;
            }

            return this.Ano == other.Ano && this.NumeroTrimestre == other.NumeroTrimestre;
        }

        public override string ToString()
        {
            return $"{(int)this.NumeroTrimestre}º trimestre de {this.Ano}";
        }

        public override string ToShortString()
        {
            // Drops the first two characters of the year, e.g. 2024 → "24".
            return $"{(int)this.NumeroTrimestre}º tri. {this.Ano.ToString()[2..]}";
        }

        public override int GetHashCode()
        {
            return HashCode.Combine(this.NumeroTrimestre, this.Ano);
        }

        /// <summary>
        /// Returns the full quarter one year earlier, whatever clipping this one has.
        /// </summary>
        public override PeriodoCalendario GetPeriodoAnoAnterior()
        {
            return new Trimestre(this.NumeroTrimestre, this.Ano - 1);
        }

        /// <summary>
        /// The longest quarters: July–September and October–December each have 92 days.
        /// </summary>
        public override int MaximoDias => 92;

        public override DateOnly GetUltimoDiaPossivelPeriodo(DateOnly data)
        {
            return GetTrimestre(data).Final;
        }
        public override PeriodoCalendario GetPeriodoFromData(DateOnly data)
        {
            return GetTrimestre(data);
        }

        /// <summary>
        /// Can return null or throw, as GetTrimestre(Periodo, DateOnly) does when data falls
        /// outside periodoPermitido.
        /// </summary>
        public override PeriodoCalendario GetPeriodoFromData(DateOnly data, Periodo periodoPermitido)
        {
            return GetTrimestre(periodoPermitido, data);
        }
    }

}

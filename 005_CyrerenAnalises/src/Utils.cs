/*
 * Static helpers for the Windows Forms screens. They format a date as year-month-day text, name a
 * month in Portuguese, and set button text and visibility from a column type's Tipo entry.
 */
using Cyreren.Core.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace Cyreren.Analises
{
    public sealed class Utils
    {
        public static string RetornaStringDeData(DateTime data)
        {
            string pDia, pMes;


            // Day and month are padded to two digits and the year is not, so day 5 of month 3
            // becomes "-03-05" after the year.
            pDia = data.Day < 10 ? $"0{data.Day}" : data.Day.ToString();
            pMes = data.Month < 10 ? $"0{data.Month}" : data.Month.ToString();

            return $"{data.Year}-{pMes}-{pDia}";
        }

        public static string RetornaMesDeNumero(int numeroMes)
        {
            // Numbers outside 1 to 12 throw here, so the default branch below is never reached.
            if (numeroMes < 1 || numeroMes > 12)
            {
                throw new ArgumentException("Mês inválido!");
            }

            switch (numeroMes)
            {
                case 1:
                    return "Janeiro";
                case 2:
                    return "Fevereiro";
                case 3:
                    return "Março";
                case 4:
                    return "Abril";
                case 5:
                    return "Maio";
                case 6:
                    return "Junho";
                case 7:
                    return "Julho";
                case 8:
                    return "Agosto";
                case 9:
                    return "Setembro";
                case 10:
                    return "Outubro";
                case 11:
                    return "Novembro";
                case 12:
                    return "Dezembro";
                default:
                    return "";
            }
        }

        public static void PreparaBotao(List<Tipo> tipos, eTipoColuna coluna, Button botaoPrincipal, Button botaoSecundario)
        {
            // First throws InvalidOperationException when the column type has no Tipo entry.
            Tipo tipo = tipos.First(t => t.TipoColuna == coluna);
            botaoPrincipal.Text = tipo.DescricaoPlural;
            botaoSecundario.Text = botaoPrincipal.Text;
            // An inactive type hides both buttons; the secondary button copies its text and
            // visibility from the primary.
            botaoPrincipal.Visible = tipo.Ativo;
            botaoSecundario.Visible = botaoPrincipal.Visible;
        }

        public static void PreparaBotao(List<Tipo> tipos, eTipoColuna coluna, Button botaoPrincipal)
        {
            // Same lookup as the two-button overload, for screens with a single button.
            Tipo tipo = tipos.First(t => t.TipoColuna == coluna);
            botaoPrincipal.Text = tipo.DescricaoPlural;
            botaoPrincipal.Visible = tipo.Ativo;
        }
    }
}

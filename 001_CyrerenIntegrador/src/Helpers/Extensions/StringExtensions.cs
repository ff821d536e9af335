using System;
using System.Globalization;
using System.Linq;
using System.Net.Mail;
using System.Text;

namespace Cyreren.Integrador.Helpers.Extensions
{
    public static class StringExtensions
    {
        /// <summary>
        /// Converte uma string no formato dd/MM/yyyy para DateTime
        /// </summary>
        /// <param name="valor"></param>
        /// <returns></returns>
        public static DateTime GetDataFromString(this string valor)
        {
            // Parses day/month/year by splitting on '/'. Parts that are not numeric make Convert
            // throw FormatException, and a day or month out of range makes the DateTime
            // constructor throw.
            if (valor == null || string.IsNullOrWhiteSpace(valor))
                throw new ArgumentException("Data vazia");

            var partesData = valor.Split('/');
            if (partesData.Length != 3)
                throw new ArgumentException("Formato de data incorreto");

            int dia = Convert.ToInt32(partesData[0]);
            int mes = Convert.ToInt32(partesData[1]);
            int ano = Convert.ToInt32(partesData[2]);

            return new DateTime(ano,mes,dia);
        }

        public static bool IsValidEmail(this string email)
        {
            if (string.IsNullOrWhiteSpace(email)) return false;

            // A quick check before MailAddress; it also rejects addresses with no dot anywhere.
            if (!email.Contains("@")) return false;
            if (!email.Contains(".")) return false;

            try
            {
                var valido = new MailAddress(email);

                return valido.Address == email;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Retorna uma string apenas com os numeros da original
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static string NumbersOnly(this string value)
        {
            // Uses char.IsDigit, which also accepts Unicode digits from other scripts; a null
            // value throws.
            return new string(value.Where(char.IsDigit).ToArray());
        }
    
        /// <summary>
        /// The text without accents (combining marks) and without surrounding spaces: " Ação São "
        /// becomes "Acao Sao". It stands for the plain trim of the import when normalising.
        /// </summary>
        public static string RemoveAcentos(this string value)
        {
            if (string.IsNullOrEmpty(value))
                return value;

            var decomposto = value.Normalize(NormalizationForm.FormD);
            var semAcentos = new string(decomposto.Where(c => CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark).ToArray());
            return semAcentos.Normalize(NormalizationForm.FormC).Trim();
        }
    }
}

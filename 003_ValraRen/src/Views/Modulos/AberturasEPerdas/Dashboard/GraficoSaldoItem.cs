/*
 * Holds one balance chart point for a period, with counts of new, lost and recovered items, each
 * turned into a signed Portuguese label whose noun and gender come from the Tipo given to the
 * constructor.
 */
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Dashboard
{
    public class GraficoSaldoItem
    {
        #region Propriedades

        public double Quantidade { get; init; }
        public Cyreren.Helpers.Datas.Periodo Periodo { get; init; }

        public int Novos { get; init; }
        public int Perdidos { get; init; }

        public int Recuperados { get; init; }

        public string DescricaoNovos => GetDescricao(Novos, false, "novo", "novos", "nova", "novas");
        public string DescricaoPerdidos => GetDescricao(Perdidos, true, "perdido", "perdidos", "perdida", "perdidas");
        public string DescricaoRecuperados => GetDescricao(Recuperados, false, "recuperado", "recuperados", "recuperada", "recuperadas");

        /// <summary>
        /// Supplies the singular and plural nouns and the grammatical gender that every label uses.
        /// </summary>
        private Tipo Tipo { get; init; }

        #endregion

        #region Construtores
        public GraficoSaldoItem(double quantidade, Cyreren.Helpers.Datas.Periodo periodo, int novos, int perdidos, int recuperados, Tipo tipo)
        {
            Quantidade = quantidade;
            Periodo = periodo;
            Novos = novos;
            Perdidos = perdidos;
            Recuperados = recuperados;
            Tipo = tipo;
        }

        private string GetDescricao(int quantidade, bool ehNegativo, string singularMasculino, string pluralMasculino, string singularFeminino, string pluralFeminino)
        {
            string sinal = ehNegativo ? "-" : "+";
            // Only a count of exactly 1 takes the singular, so 0 and every other count take the
            // plural.
            string descricao = (quantidade == 1 ? Tipo.DescricaoSingular : Tipo.DescricaoPlural).ToLower();
            // Any gender other than Masculino falls through to the feminine forms.
            string genero = Tipo.Genero == eGenero.Masculino
                ? quantidade == 1 ? singularMasculino : pluralMasculino
                : quantidade == 1 ? singularFeminino : pluralFeminino;
            // For example, Perdidos 3 with a masculine Tipo whose plural is Clientes gives "- 3
            // clientes perdidos"; the sign comes from ehNegativo alone, not from the count.
            return $"{sinal} {quantidade} {descricao} {genero}";
        }


        #endregion
    }
}

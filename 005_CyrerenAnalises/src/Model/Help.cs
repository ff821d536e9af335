/*
 * Turns a list of Filtro into display text or JSON grouped by column type, using each type's
 * DescricaoPlural from the given Tipo list as the group title. Both formatters order the groups by
 * enum value and the values alphabetically. PluralDeTipo instead maps a column type to a fixed
 * Portuguese plural.
 */
using Newtonsoft.Json;
using Cyreren.Core.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Cyreren.Analises.Model
{
    public sealed class Help
    {
        public static string TextoDeFiltros(List<Filtro> filtros, List<Tipo> tipos)
        {
            StringBuilder strResposta = new StringBuilder();

            // Groups are separated by " / ". For example, filters Cidade=Recife, Cidade=Natal and
            // Estado=PE give "Cidades: Natal, Recife / Estados: PE" when Cidade sorts first and
            // those are the plurals.
            foreach (eTipoColuna tipo in filtros.Select(t => t.Tipo).Distinct().OrderBy(t => t))
            {
                if (strResposta.Length != 0)
                {
                    strResposta.Append(" / ");
                }
                // First throws if the tipos list has no entry for a type that appears in the
                // filters.
                string tituloFiltro = tipos.First(t => t.TipoColuna == tipo).DescricaoPlural;
                strResposta.Append(tituloFiltro + ": ");
                // Repeated values are kept here, unlike in JsonDeFiltros.
                string valores = string.Join(", ", filtros.Where(f => f.Tipo == tipo).Select(t => t.Valor).OrderBy(t => t));
                strResposta.Append(valores);
            }

            return strResposta.ToString();
        }

        public static string JsonDeFiltros(List<Filtro> filtros, List<Tipo> tipos)
        {
            List<JsonTipos> resposta = new List<JsonTipos>();

            foreach (eTipoColuna tipo in filtros.Select(s => s.Tipo).Distinct().OrderBy(o => o))
            {
                // Distinct after OrderBy drops repeated values and keeps the sorted order.
                var itens = filtros.Where(f => f.Tipo == tipo).Select(s => s.Valor).OrderBy(o => o).Distinct().ToList();
                string tituloFiltro = tipos.First(t => t.TipoColuna == tipo).DescricaoPlural;
                JsonTipos tipoJson = new JsonTipos() { Tipo = tituloFiltro, Valores = itens };
                resposta.Add(tipoJson);
            }

            // The output is shaped like [{"Tipo":"Cidades","Valores":["Natal","Recife"]}], built
            // from the struct's public fields.
            return JsonConvert.SerializeObject(resposta);
        }

        public static string PluralDeTipo(eTipoColuna tipo)
        {
            switch (tipo)
            {
                case eTipoColuna.Canal:
                    return "Canais";
                case eTipoColuna.Cidade:
                    return "Cidades";
                case eTipoColuna.Cliente:
                    return "Clientes";
                case eTipoColuna.Estado:
                    return "Estados";
                case eTipoColuna.Filial:
                    return "Filiais";
                case eTipoColuna.Gerente:
                    return "Gerentes";
                case eTipoColuna.Regiao:
                    return "Regiões";
                case eTipoColuna.Representante:
                    return "Representantes";

                case eTipoColuna.Linha:
                    return "Linhas";
                case eTipoColuna.Marca:
                    return "Marcas";
                case eTipoColuna.Segmento:
                    return "Segmentos";
                case eTipoColuna.Subgrupo:
                    return "Subgrupos";
                case eTipoColuna.Grupo:
                    return "Grupos";
                case eTipoColuna.Produto:
                    return "Produtos";

                case eTipoColuna.Coringa:
                    return "Coringas";
                // A value not listed in the switch throws instead of returning a fallback text.
                default:
                    throw new Exception($"Descrição em plural não encontrada para {tipo}");

            }
        }

        /// <summary>
        /// Private shape for the JSON; its field names become the JSON keys.
        /// </summary>
        private struct JsonTipos
        {
            public string Tipo;
            public List<string> Valores;
        }
    }
}

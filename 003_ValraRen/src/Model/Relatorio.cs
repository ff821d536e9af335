/*
 * Holds a report's items and filters them by a search term by setting each item's Visivel flag;
 * ItemsVisiveis then yields only the items marked visible.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ValraRen.Services;

namespace ValraRen.Model;

public abstract class Relatorio<T> where T : ItemRelatorio
{
    public List<T> Items { get; set; } = [];
    public IEnumerable<T> ItemsVisiveis =>
        Items?.Where(i => i.Visivel) ?? [];

    public void AtualizaVisiveis(string termo)
    {
        if (Items is null) return;

        if (string.IsNullOrWhiteSpace(termo))
        {
            foreach (var item in Items) item.Visivel = true;
        }
        else
        {
            var buscaHelper = new BuscaHelper(termo);
            // Only public properties marked with PesquisavelNaView are searched. Null values
            // become empty strings before BuscaHelper.EhVisivel decides, and a blank term shows
            // every item.
            var propriedadesPesquisaveis = typeof(T).GetProperties()
                .Where(p => Attribute.IsDefined(p, typeof(PesquisavelNaView)));
            foreach (var item in Items)
            {
                var valores = propriedadesPesquisaveis
                    .Select(p => p.GetValue(item)?.ToString() ?? "")
                    .ToArray();
                item.Visivel = buscaHelper.EhVisivel(valores);
            }
        }
    }
}

using System.Collections.Generic;
using System.Linq;
using Cyreren.Core.Model;
using Cyreren.Integrador.Model.ColunaDestino;
using Cyreren.Integrador.Services;
using PropertyChanged;

namespace Cyreren.Integrador.Model
{
    /// <summary>
    /// One column of the source as the layout screen shows it: its name and sample values, and
    /// the destination the layout maps it to.
    /// </summary>
    [AddINotifyPropertyChangedInterface]
    public class ColunaArquivoImportacao
    {
        public int Posicao { get; set; }
        public string Nome { get; set; }
        public string Exemplos { get; set; }
        public IColunaDestino TipoColuna { get; set; }
        public bool Habilitado { get; set; }
        public int? Tamanho { get; set; }
        /// <summary>
        /// Label of the destination in the database (X_TIPOS), when it has one.
        /// </summary>
        public ColunaNome NomeExibicao { get; set; }

        /// <summary>
        /// One column per column of the rows read. The header row, when there is one, names the
        /// columns; the other rows give the samples. A column the layout does not map comes
        /// disabled.
        /// </summary>
        public static IEnumerable<ColunaArquivoImportacao> GetAll(List<string[]> linhas, LayoutImportacao layout, bool possuiCabecalho, List<Tipo> tipos)
        {
            var numeroColunas = linhas.Count == 0 ? 0 : linhas.Max(x => x.Length);
            var dados = possuiCabecalho ? linhas.Skip(1).ToList() : linhas;

            for (var posicao = 0; posicao < numeroColunas; posicao++)
            {
                layout.TryGetValue(posicao, out var item);
                var coluna = new ColunaArquivoImportacao
                {
                    Posicao = posicao,
                    Nome = possuiCabecalho && posicao < linhas[0].Length ? linhas[0][posicao] : $"Coluna {posicao + 1}",
                    Exemplos = string.Join(", ", dados.Where(x => posicao < x.Length && !string.IsNullOrWhiteSpace(x[posicao])).Select(x => x[posicao].Trim())),
                    TipoColuna = ColunaDestinoFactory.GetColunaDestino(item?.TipoColuna ?? eTipoColunaImportacao.NF),
                    Habilitado = item?.Habilitado ?? false,
                    Tamanho = item?.Tamanho
                };
                coluna.AtualizaNomeExibicao(tipos);
                yield return coluna;
            }
        }

        public void AtualizaNomeExibicao(List<Tipo> tipos)
        {
            var tipo = tipos.FirstOrDefault(x => TipoColuna.TipoColunaBanco == x.TipoColuna);
            NomeExibicao = tipo == null ? null : new ColunaNome(tipo.DescricaoSingular, tipo.DescricaoPlural, tipo.Genero);
        }
    }
}

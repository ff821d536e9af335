/*
 * Reads a fixed-width text file as field rows for FonteDados. Each non-blank line is cut into
 * consecutive fields, whose widths come from the import layout, up to the last enabled column.
 * GetNumeroColunas instead counts the records of a six-character layout file in the application
 * data folder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace Cyreren.Integrador.Model.FonteDados
{
    public class TXT : FonteDados
    {
        /// <summary>
        /// Each layout record holds two fields of this width, position and size, hence the stride
        /// of 6 in CarregaLayout.
        /// </summary>
        private const int TAMANHO_CAMPO = 3;
        private string _arquivo;

        public TXT(string arquivo)
        {
            _arquivo = arquivo;
        }

        public override string Caminho => _arquivo;

        public override bool ColunasTemTamanhoFixo => true;

        public override IEnumerable<string[]> GetValues(LayoutImportacao layout)
        {
            // The row width is the key of the last enabled entry plus one, so disabled columns
            // before it are still cut out.
            var qtdeColunas = layout.Last(x => x.Value.Habilitado).Key + 1;
            // FileShare.ReadWrite allows reading while another process holds the file open for
            // writing.
            using (var reader = new StreamReader(new FileStream(_arquivo, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), Encoding.GetEncoding("ISO-8859-1")))
            {
                while (!reader.EndOfStream)
                {
                    var linha = reader.ReadLine();
                    // Skipped blank lines are not counted in the row numbers FonteDados reports.
                    if (String.IsNullOrWhiteSpace(linha))
                    {
                        continue;
                    }

                    yield return GetCamposFromLinha(linha, layout, qtdeColunas);
                }
            }
        }

        public override int GetNumeroColunas()
        {
            return CarregaLayout().Count();
        }

        private IEnumerable<LayoutTXT> CarregaLayout()
        {
            var pasta = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData), "Cyreren\\Integrador");
            var caminho = System.IO.Path.Combine(pasta, "NewLayoutTXT.txt");
            var conteudoLayout = System.IO.File.ReadAllText(caminho);

            // Integer division ignores a trailing partial record; Posicao is stored 0-based.
            var numeroColunas = conteudoLayout.Length / 6;
            int posicaoInicial = 0;
            for (var i = 0; i < numeroColunas; posicaoInicial += 6, i++)
            {
                yield return new LayoutTXT
                {
                    Posicao = Convert.ToInt32(conteudoLayout.Substring(posicaoInicial + 0, TAMANHO_CAMPO)) - 1,
                    Tamanho = Convert.ToInt32(conteudoLayout.Substring(posicaoInicial + TAMANHO_CAMPO, TAMANHO_CAMPO)),
                };
            }
        }

        /// <summary>
        /// Fields run end to end using each entry's Tamanho (null as 0), not LayoutTXT.Posicao.
        /// With widths 3, 5 and 4 on a 6-character line, field 1 is cut to the 3 remaining
        /// characters, and field 2, which starts at 8, is empty.
        /// </summary>
        private string[] GetCamposFromLinha(string linha, LayoutImportacao layout, int numeroColunas)
        {
            var valores = new string[numeroColunas];
            var posicao = 0;
            var tamanhoLinha = linha.Length;
            for (var indice = 0; indice < numeroColunas; indice++)
            {
                var tamanho = layout[indice].Tamanho.GetValueOrDefault();
                if (tamanhoLinha < posicao)
                {
                    valores[indice] = "";
                }
                else if (tamanhoLinha < posicao + tamanho)
                {
                    valores[indice] = linha.Substring(posicao, tamanho - (posicao + tamanho - tamanhoLinha));
                }
                else
                {
                    valores[indice] = linha.Substring(posicao, tamanho);
                }
                posicao += tamanho;
            }
            return valores;
        }
    }

    class LayoutTXT
    {
        public int Posicao { get; set; }
        public int Tamanho { get; set; }
    }
}

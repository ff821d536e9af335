/*
 * Reads a semicolon-separated text file as Latin-1 and turns each non-blank line into a string
 * array of fixed width. GetValues first calls GetNumeroColunas, which opens the file on its own.
 * That method takes the column count from the first line holding anything besides semicolons and
 * whitespace, and every row is then padded or cut to that width. Rows are yielded lazily, so the
 * file stays open while the caller enumerates.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Cyreren.Integrador.Model.FonteDados
{
    public class CSV : FonteDados
    {
        private string _arquivo;

        public CSV(string arquivo)
        {
            this._arquivo = arquivo;
        }

        public override string Caminho
        {
            get { return _arquivo; }
        }

        public override bool ColunasTemTamanhoFixo
        {
            get
            {
                return false;
            }
        }

        public override IEnumerable<string[]> GetValues(LayoutImportacao layout)
        {
            int numeroColunas = this.GetNumeroColunas();

            using (FileStream fs = new FileStream(_arquivo, FileMode.Open, FileAccess.Read, FileShare.Read))
            using (StreamReader reader = new StreamReader(fs, Encoding.GetEncoding("ISO-8859-1")))
            {
                while (!reader.EndOfStream)
                {
                    var line = reader.ReadLine();

                    // A line such as ";;;" or "  ; " counts as blank and is skipped. This is the
                    // same rule GetNumeroColunas uses to pick the line it counts.
                    if (string.IsNullOrWhiteSpace(line.Replace(";", string.Empty)))
                    {
                        continue;
                    }

                    var values = new string[numeroColunas];

                    var splitValues = line.Split(';');
                    var numeroSplitColunas = splitValues.Length;

                    // With 3 columns, "a;b" becomes ["a","b",""] and "a;b;c;d" becomes
                    // ["a","b","c"]. Values are not trimmed.
                    for (var i = 0; i < numeroColunas; i++)
                    {
                        values[i] = i < numeroSplitColunas ? splitValues[i] : "";
                    }
                    yield return values;
                }
            }
        }

        public override int GetNumeroColunas()
        {
            using (FileStream fs = new FileStream(_arquivo, FileMode.Open, FileAccess.Read, FileShare.Read))
            using (StreamReader reader = new StreamReader(fs, Encoding.GetEncoding("ISO-8859-1")))
            {
                while (!reader.EndOfStream)
                {
                    string line = reader.ReadLine();

                    if (!string.IsNullOrWhiteSpace(line.Replace(";", string.Empty)))
                    {
                        return line.Split(';').Length;
                    }
                }
                // Reached when the file is empty or every line is blank.
                throw new Exception("Arquivo CSV sem conteúdo");
            }
        }
    }
}

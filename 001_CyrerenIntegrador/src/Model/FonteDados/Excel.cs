/*
 * Reads rows from a spreadsheet file through ExcelDataReader and returns each non-empty row as a
 * string array of fixed width. GetNumeroColunas opens the file first and takes the width from the
 * first row's field count. GetValues then reopens the file, pads shorter rows with empty strings
 * and drops cells beyond that width. GetPosicoesFromLayout turns a layout text file of
 * two-character column letters into zero-based column indexes using GetNumeroFromLetra.
 */
using Cyreren.Core.Helpers;
using ExcelDataReader;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;

namespace Cyreren.Integrador.Model.FonteDados
{
    public class Excel : FonteDados
    {
        private string _arquivo;
        /// <summary>
        /// Each column letter in the layout file takes exactly two characters, for example "A " or
        /// "AB".
        /// </summary>
        private const int TAMANHO_CAMPO = 2;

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

        public Excel(string arquivo)
        {
            this._arquivo = arquivo;
        }

        public override IEnumerable<string[]> GetValues(LayoutImportacao layout)
        {
            int numeroColunas = this.GetNumeroColunas();

            var posicoes = this.GetPosicoesFromLayout().ToArray();

            // FileShare.ReadWrite lets the open succeed even while another program holds the file
            // open for writing.
            using (FileStream fs = new FileStream(_arquivo, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                using (IExcelDataReader reader = ExcelReaderFactory.CreateReader(fs))
                {
                    // NextResult is never called, so Read walks only the rows of the first
                    // worksheet.
                    while (reader.Read())
                    {
                        var values = new string[numeroColunas];
                        int numeroColunasArquivo = reader.FieldCount;

                        for (int i = 0; i < numeroColunas; i++)
                        {
                            if (i < numeroColunasArquivo)
                            {
                                var valor = reader.GetValue(i);
                                if (valor == null)
                                {
                                    values[i] = "";
                                }
                                else
                                {
                                    // Cells are converted with ToString and trimmed, so numbers
                                    // and dates come out in their default text form.
                                    values[i] = valor.ToString().Trim();
                                }
                            }
                            else
                            {
                                values[i] = "";
                            }
                        }

                        // A row whose cells are all null or whitespace is skipped rather than
                        // returned.
                        if (values.Any(c => !string.IsNullOrEmpty(c)))
                            yield return values;
                    }
                }
            }
        }

        /// <summary>
        /// Reads NewLayoutXLS.txt from the integrator folder, and File.ReadAllText throws if that
        /// file is missing.
        /// </summary>
        private IEnumerable<int> GetPosicoesFromLayout()
        {
            string arquivoConfig = Path.Combine(PastasPadrao.GetPastaIntegrador(), "NewLayoutXLS.txt");

            var conteudoLayout = File.ReadAllText(arquivoConfig);

            // Integer division drops a trailing odd character, so a 7-character file yields 3
            // positions.
            var numeroColunas = conteudoLayout.Length / TAMANHO_CAMPO;

            for (int posicaoInicial = 0, i = 0; i < numeroColunas; posicaoInicial += TAMANHO_CAMPO, i++)
            {
                yield return GetNumeroFromLetra(conteudoLayout.Substring(posicaoInicial, TAMANHO_CAMPO));
            }
        }

        private static int GetNumeroFromLetra(string nomeColuna)
        {
            // Treats the letters as a base-26 number with A=1, then subtracts one. "C" gives 3-1=2
            // and "AB" gives (1*26+2)-1=27. Spaces are trimmed first, so "A " gives 0.
            return nomeColuna.Trim().ToUpper().Select(c => c - 'A' + 1).Reverse().Select((v, i) => v * (int)Math.Pow(26, i)).Sum() - 1;
        }

        public override int GetNumeroColunas()
        {
            int numeroColunasXlsx = 0;

            using (FileStream fs = new FileStream(_arquivo, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            {
                using (IExcelDataReader reader = ExcelReaderFactory.CreateReader(fs))
                {
                    // Only the first row is read, so its field count alone sets the width for the
                    // whole file.
                    if (reader.Read())
                    {
                        int numeroAtualColunas = reader.FieldCount;

                        if (numeroAtualColunas > numeroColunasXlsx)
                        {
                            numeroColunasXlsx = numeroAtualColunas;
                        }
                    }
                    // Also thrown when the spreadsheet has no rows at all.
                    if (numeroColunasXlsx == 0)
                    {
                        throw new Exception("Planilha ou primeira linha vazia");
                    }

                    return numeroColunasXlsx;
                }
            }
        }
    }
}

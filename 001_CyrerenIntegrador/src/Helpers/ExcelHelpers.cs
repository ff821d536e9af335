/*
 * Exports a DataTable to an .xlsx workbook with ClosedXML, in a single sheet named plan1 whose
 * first row holds the column headers. Both worker overloads run the same steps on a thread-pool
 * task: add the table, turn off the auto-filter, hide the columns the visibility predicate
 * rejects, set number or date formats by column type, fit the widths, then save. The second
 * overload also replaces the header texts with caller-supplied names.
 */
using ClosedXML.Excel;
using Newtonsoft.Json;
using Cyreren.Integrador.Helpers.Extensions;
using System;
using System.Data;
using System.Linq;
using System.Threading.Tasks;

namespace Cyreren.Integrador.Helpers
{
    public static class ExcelHelpers
    {
        public static async Task SaveExcelFileAsync(DataTable dataTable, string excelFileName)
        {
            // The predicate accepts any index, so every column stays visible.
            await SaveExcelFileAsync(dataTable, excelFileName, (int i) => true);
        }

        public static async Task SaveExcelFileAsync(DataTable dataTable, string excelFileName, Func<int, bool> columnVisible)
        {
            // A null table is rejected before any work is queued.
            if (dataTable == null)
                throw new ArgumentException("Datatable obrigatório", nameof(dataTable));

            await Task.Run(() =>
            {
                using (var workbook = new XLWorkbook())
                {
                    var worksheet = workbook.Worksheets.Add(dataTable, "plan1");

                    worksheet.SetAutoFilter(false);

                    for (int i = 0; i < dataTable.Columns.Count; i++)
                    {
                        // DataTable columns are zero-based and worksheet columns one-based, hence
                        // i + 1. Hidden columns are still written and formatted.
                        if (!columnVisible(i))
                            worksheet.Column(i + 1).Hide();

                        // Verifica se a coluna é numérica
                        var columnType = dataTable.Columns[i].DataType;

                        if (columnType.IsNumericType())
                        {
                            // Types the IsNumericType extension accepts get a format chosen by
                            // type name in GetNumberFormat. DateTime columns get a day/month/year
                            // pattern instead.
                            worksheet.Column(i + 1).Style.NumberFormat.Format = GetNumberFormat(columnType);
                        }
                        else if (columnType.Name.ToLower() == "datetime")
                        {
                            worksheet.Column(i + 1).Style.DateFormat.Format = "dd/mm/yyyy";
                        }
                    }

                    worksheet.Columns(1, dataTable.Columns.Count).AdjustToContents();
                    workbook.SaveAs(excelFileName);
                }
            });
        }

        public static async Task SaveExcelFileAsync(DataTable dataTable, string[] columnsNames, string excelFileName, Func<int, bool> columnVisible)
        {
            if (dataTable == null)
                throw new ArgumentException("Datatable obrigatório", nameof(dataTable));

            await Task.Run(() =>
            {
                using (var workbook = new XLWorkbook())
                {
                    var worksheet = workbook.Worksheets.Add(dataTable, "plan1");

                    worksheet.SetAutoFilter(false);

                    for (int i = 0; i < dataTable.Columns.Count; i++)
                    {
                        // Row 1 is the header row written from the table, so this overwrites each
                        // header with columnsNames[i]. The array needs at least one entry per
                        // table column, or the indexer throws.
                        worksheet.Column(i + 1).Cell(1).Value = columnsNames[i];

                        if (!columnVisible(i))
                            worksheet.Column(i + 1).Hide();

                        // Verifica se a coluna é numérica
                        var columnType = dataTable.Columns[i].DataType;

                        if (columnType.IsNumericType())
                        {
                            worksheet.Column(i + 1).Style.NumberFormat.Format = GetNumberFormat(columnType);
                        }
                        else if (columnType.Name.ToLower() == "datetime")
                        {
                            worksheet.Column(i + 1).Style.DateFormat.Format = "dd/mm/yyyy";                            
                        }
                    }

                    worksheet.Columns(1, dataTable.Columns.Count).AdjustToContents();
                    workbook.SaveAs(excelFileName);
                }
            });
        }

        /// <summary>
        /// Maps a column type name to an Excel number format. Single values display as percentages
        /// (0.125 shows as 12.50%), decimal as an R$ amount with thousand separators, and int32 as
        /// a plain integer. Any other type, such as double, shows as a grouped number with two
        /// decimals.
        /// </summary>
        private static string GetNumberFormat(Type tipoColuna)
        {
            switch (tipoColuna.Name.ToLower())
            {
                case "single":
                    return "0.00%";

                case "decimal":
                    return "R$ #,##0.00";

                case "int32":
                    return "0";

                default:
                    return "#,##0.00";
            }
        }
    }
}

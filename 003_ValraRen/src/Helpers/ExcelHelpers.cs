/*
 * Saves a DataTable as an Excel workbook with ClosedXML on a background thread. The table goes
 * into a worksheet named "plan1" and the header autofilter is switched off. Each column is then
 * optionally hidden by a caller predicate and formatted by its data type, widths are fitted to
 * content, and the file is written. The overloads differ only in whether every column is shown and
 * whether header texts are replaced by caller-supplied names.
 */
using ClosedXML.Excel;
using ValraRen.Helpers.Extensions;
using System;
using System.Data;
using System.Threading.Tasks;

namespace ValraRen.Helpers;

public static class ExcelHelpers
{
    /// <summary>
    /// Shows every column by passing a predicate that always returns true.
    /// </summary>
    public static async Task SaveExcelFileAsync(DataTable dataTable, string excelFileName)
    {
        await SaveExcelFileAsync(dataTable, excelFileName, i => true);
    }

    /// <summary>
    /// columnVisible receives the zero-based DataTable column index. Worksheet columns are
    /// one-based, hence the i + 1 below.
    /// </summary>
    public static async Task SaveExcelFileAsync(DataTable dataTable, string excelFileName, Func<int, bool> columnVisible)
    {
        if (dataTable is null)
            throw new ArgumentException("Datatable obrigatório", nameof(dataTable));

        // Building and saving run inside Task.Run so the calling thread, such as the UI thread,
        // stays free. Errors from ClosedXML or from writing the file surface when the returned
        // task is awaited.
        await Task.Run(() =>
        {
            using XLWorkbook workbook = new XLWorkbook();

            IXLWorksheet workSheet = workbook.Worksheets.Add(dataTable, "plan1");

            // Removes the filter dropdowns that ClosedXML places on the header row of an inserted
            // table.
            workSheet.SetAutoFilter(false);

            for (int i = 0; i < dataTable.Columns.Count; i++)
            {
                if (!columnVisible(i))
                    workSheet.Column(i + 1).Hide();

                // Numeric columns take their format from GetNumberFormat. DateTime columns show
                // day/month/year, and any other type keeps ClosedXML's default.
                Type tipoColuna = dataTable.Columns[i].DataType;

                if (tipoColuna.IsNumericType())
                    workSheet.Column(i + 1).Style.NumberFormat.Format = GetNumberFormat(tipoColuna);
                else if (tipoColuna.Name.ToLower() == "datetime")
                    workSheet.Column(i + 1).Style.DateFormat.Format = "dd/mm/yyyy";
            }

            // Widths are fitted across the full column range, hidden columns included.
            workSheet.Columns(1, dataTable.Columns.Count).AdjustToContents();
            
            workbook.SaveAs(excelFileName);
        });
    }
    
    /// <summary>
    /// Same steps as the other overload, plus overwriting each header cell. columnsNames needs at
    /// least one entry per DataTable column, or indexing throws IndexOutOfRangeException.
    /// </summary>
    public static async Task SaveExcelFileAsync(DataTable dataTable, string[] columnsNames, string excelFileName, Func<int, bool> columnVisible)
    {
        if (dataTable is null)
            throw new ArgumentException("Datatable obrigatório", nameof(dataTable));

        await Task.Run(() =>
        {
            using XLWorkbook workbook = new XLWorkbook();

            IXLWorksheet workSheet = workbook.Worksheets.Add(dataTable, "plan1");
            
            workSheet.SetAutoFilter(false);
            
            for (int i = 0; i < dataTable.Columns.Count; i++)
            {
                // Row 1 holds the headers generated from the DataTable column names, so this
                // replaces them in place.
                workSheet.Column(i + 1).Cell(1).Value = columnsNames[i];
                
                if (!columnVisible(i))
                    workSheet.Column(i + 1).Hide();

                Type tipoColuna = dataTable.Columns[i].DataType;

                if (tipoColuna.IsNumericType())
                    workSheet.Column(i + 1).Style.NumberFormat.Format = GetNumberFormat(tipoColuna);
                else if (tipoColuna.Name.ToLower() == "datetime")
                    workSheet.Column(i + 1).Style.DateFormat.Format = "dd/mm/yyyy";
            }

            workSheet.Columns(1, dataTable.Columns.Count).AdjustToContents();
            
            workbook.SaveAs(excelFileName);
        });
    }

    /// <summary>
    /// Picks a format by the type's simple name. Single shows as a percentage with two decimals
    /// (0.25 as 25.00%), decimal as an R$ amount with grouping, Int32 as a whole number, and any
    /// other numeric type with grouping and two decimals.
    /// </summary>
    static string GetNumberFormat(Type tipoColuna) =>
        tipoColuna.Name.ToLower() switch
        {
            "single" => "0.00%",
            "decimal" => "R$ #,##0.00",
            "int32" => "0",
            _ => "#,##0.00"
        };
}

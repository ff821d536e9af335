/*
 * Gives DataTable an extension form of the ExcelHelpers workbook save, with both overloads
 * forwarding their arguments unchanged.
 */
using System.Data;

namespace ValraRen.Helpers.Extensions;

/// <summary>
/// ExcelHelpers' workbook save in the form dataTable.SaveExcelFileAsync(path[, columnVisible]).
/// </summary>
public static class DataTableExcelExtensions
{
    /// <summary>
    /// Returns ExcelHelpers' own task without awaiting it.
    /// </summary>
    public static Task SaveExcelFileAsync(this DataTable dataTable, string excelFileName) =>
        ExcelHelpers.SaveExcelFileAsync(dataTable, excelFileName);

    /// <summary>
    /// The columnVisible predicate is handed over untouched, and ExcelHelpers decides how it
    /// applies it.
    /// </summary>
    public static Task SaveExcelFileAsync(this DataTable dataTable, string excelFileName, Func<int, bool> columnVisible) =>
        ExcelHelpers.SaveExcelFileAsync(dataTable, excelFileName, columnVisible);
}

/*
 * Builds a DataTable from what a WPF DataGrid shows. GetColumnNames supplies one column name per
 * grid column from its SortMemberPath. GetDataTable then fills one row per grid item, using
 * GetCellValue for each cell. GetCellValue takes the value the column would place on the clipboard
 * when copying.
 */
using System.Collections.Generic;
using System.Data;
using System.Windows.Controls;

namespace ValraRen.Helpers.Extensions
{
    public static class DataGridExtensions
    {
        public static List<string> GetColumnNames(this DataGrid dtg)
        {
            List<string> dictColumns = new();

            foreach (DataGridColumn item in dtg.Columns)
            {
                // Two grid columns with the same SortMemberPath make DataTable.Columns.Add in
                // GetDataTable throw a DuplicateNameException.
                dictColumns.Add(item.SortMemberPath);
            }

            return dictColumns;
        
        }

        public static DataTable GetDataTable(this DataGrid grid)
        {
            DataTable dt = new();     
            
            var columns = grid.GetColumnNames();


            foreach (var columnName in columns)
            {
                dt.Columns.Add(columnName, typeof(object));
            }

            foreach (var row in grid.Items)
            {                
                // Both loops walk grid.Columns in the same order, so position n here matches the
                // table column added at index n.
                int n = 0;
                DataRow dr = dt.NewRow();
                foreach (DataGridColumn column in grid.Columns)
                {
                    dr[n] = GetCellValue(column, row);
                    n++;
                }

                dt.Rows.Add(dr);
            }

            return dt;
        }

        public static object GetCellValue(this DataGridColumn column, object dataBoundItem)
        {
            DataGridBoundColumn boundColumn = column as DataGridBoundColumn;


            // Columns that are not bound columns, and null items, give a null cell value.
            if (boundColumn != null && dataBoundItem != null)
            {
                return column.OnCopyingCellClipboardContent(dataBoundItem);
            }

            //This is a template column so there is nothing we can do, return null in this case.
            return null;
        }
    }
}

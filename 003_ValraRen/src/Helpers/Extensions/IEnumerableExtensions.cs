/*
 * Turns a flat sequence into a pivot DataTable. Distinct column-selector values become double
 * columns, row-selector groups become rows, and each cell is dataSelector applied to the items
 * sharing that row and column. Both methods name the label column after the member in rowSelector
 * and fill rows in row-key order, reporting progress and checking cancellation per row. The entity
 * variant adds a leading integer ID column and also returns a map from column ID to Nome.
 */
using ValraRen.VirtualDatabase.DataModel;
using System.Data;
using System.Linq.Expressions;

namespace ValraRen.Helpers.Extensions
{
    public static class IEnumerableExtensions
    {
        /// <summary>
        /// Cria dois itens de retorno, o DataTable com a basew da tabela dinamica e um dicionário para os valores a 
        /// serem trocados
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <typeparam name="TColumn"></typeparam>
        /// <typeparam name="TRow"></typeparam>
        /// <typeparam name="TData"></typeparam>
        /// <param name="source"></param>
        /// <param name="columnSelector"></param>
        /// <param name="rowSelector"></param>
        /// <param name="dataSelector"></param>
        /// <param name="progresso"></param>
        /// <param name="cancellationToken"></param>
        /// <returns></returns>
        public static (DataTable, Dictionary<int, string>) ToEntidadePivotTable<T, TColumn, TRow, TData>(this IEnumerable<T> source, Func<T, TColumn> columnSelector, Expression<Func<T, TRow>> rowSelector, Func<IEnumerable<T>, TData> dataSelector, IProgress<double> progresso, CancellationToken cancellationToken) where TColumn : Entidade
        {
            DataTable table = new();
            Dictionary<int, string> etiquetas = new();
            // rowSelector must be a plain member access such as x => x.Prop; any other body makes
            // this cast throw.
            string nomeColuna = ((MemberExpression)rowSelector.Body).Member.Name;

            table.Columns.Add("ID", typeof(int));
            table.Columns.Add(new DataColumn(nomeColuna));

            // This is a deferred query that reruns over source each time it is enumerated, here
            // and once per row group below, so source must yield the same items on every pass.
            var columns = source.Select(columnSelector).Distinct().OrderBy(column => column);

            foreach (var column in columns)
            {
                // Caso seja nulo, não mostra a linha vazia
                if (column != default)
                {
                    // Columns are named by ID, so two distinct column values with the same ID make
                    // Columns.Add or etiquetas.Add throw.
                    table.Columns.Add(new DataColumn(column.ID.ToString()!, typeof(double)));
                    etiquetas.Add(column.ID, column.Nome);
                }
            }

            // Each row's Values follow the same ordered, non-null column query as the header, so
            // value i lines up with table column i + 2. A column with no matching items still gets
            // dataSelector applied to an empty group.
            var r = source.GroupBy(rowSelector.Compile()).AsParallel().Select(rowGroup => new
            {
                ID = (rowGroup.Key as Entidade)?.ID ?? 0,
                Nome = (rowGroup.Key as Entidade)?.Nome ?? "",
                Values = columns.Where(c => c != null).GroupJoin(
                    rowGroup,
                    c => c,
                    r => columnSelector(r),
                    (c, columnGroup) => dataSelector(columnGroup))
            }).OrderBy(row => row.Nome);

            // Count runs the whole parallel query, and the foreach below runs it a second time.
            // With no groups the loop body never runs, so the zero count is never divided by.
            double count = r.Count();
            double i = 0;

            foreach (var row in r)
            {
                var dataRow = table.NewRow();
                List<Object> values = row.Values.Cast<Object>().ToList();
                // ID and Nome go in front to fill the first two columns; the remaining values must
                // convert to double or setting ItemArray throws.
                values.Insert(0, row.ID);
                values.Insert(1, row.Nome);

                dataRow.ItemArray = values.ToArray();

                table.Rows.Add(dataRow);

                // With four rows, progress reads 0.25, 0.5, 0.75 and 1.0. A cancellation throws
                // after the current row is already added, and the table is not returned.
                progresso?.Report(++i / count);
                cancellationToken.ThrowIfCancellationRequested();
            }

            return (table, etiquetas);
        }

        /// <summary>
        /// Converte um iteravel em um pivot data table
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <typeparam name="TColumn"></typeparam>
        /// <typeparam name="TRow"></typeparam>
        /// <typeparam name="TData"></typeparam>
        /// <param name="source"></param>
        /// <param name="columnSelector"></param>
        /// <param name="rowSelector"></param>
        /// <param name="dataSelector"></param>
        /// <param name="progresso"></param>
        /// <param name="cancellationToken"></param>
        /// <returns></returns>
        public static DataTable ToPivotTable<T, TColumn, TRow, TData>(this IEnumerable<T> source, Func<T, TColumn> columnSelector, Expression<Func<T, TRow>> rowSelector, Func<IEnumerable<T>, TData> dataSelector, IProgress<double> progresso, CancellationToken cancellationToken)
        {
            DataTable table = new();
            string nomeColuna = ((MemberExpression)rowSelector.Body).Member.Name;
            table.Columns.Add(new DataColumn(nomeColuna));

            var columns = source.Select(columnSelector).Distinct().OrderBy(column => column);

            foreach (var column in columns)
            {
                // Caso seja nulo, não mostra a linha vazia
                if (column != null)
                {
                    // ToString supplies the column name, so two distinct values with the same text
                    // make Columns.Add throw a DuplicateNameException.
                    table.Columns.Add(new DataColumn(column.ToString()!, typeof(double)));
                }
            }

            var r = source.GroupBy(rowSelector.Compile()).AsParallel().Select(rowGroup => new
            {
                Key = rowGroup.Key,
                Values = columns.Where(c => c != null).GroupJoin(
                    rowGroup,
                    c => c,
                    r => columnSelector(r),
                    (c, columnGroup) => dataSelector(columnGroup))
            }).OrderBy(row => row.Key);

            double count = r.Count();
            double i = 0;

            foreach (var row in r)
            {
                var dataRow = table.NewRow();
                List<Object> values = row.Values.Cast<Object>().ToList();
                // Only the row key is prepended here, so data cells start at column 1.
                values.Insert(0, row.Key!);

                dataRow.ItemArray = values.ToArray();

                table.Rows.Add(dataRow);

                progresso?.Report(++i / count);
                cancellationToken.ThrowIfCancellationRequested();
            }

            return table;
        }
    }
}

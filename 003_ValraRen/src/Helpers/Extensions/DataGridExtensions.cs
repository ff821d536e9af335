using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Reflection;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Helpers.Extensions
{
    public static class DataGridExtensions
    {
        /// <summary>
        /// Returns the binding path for a text column; any other column falls back to
        /// SortMemberPath, which may be empty.
        /// </summary>
        private static string GetBindingPath(DataGridColumn column)
        {
            // The check compares the exact type name, so a subclass of DataGridTextColumn takes
            // the SortMemberPath branch.
            if (column.GetType().Name == $"{nameof(DataGridTextColumn)}")
            {
                var textColumn = (DataGridBoundColumn)column;
                // The cast throws if the column's binding is not a plain Binding, for example a
                // MultiBinding.
                var binding = (Binding)textColumn.Binding;

                return binding.Path.Path;
            }

            return column.SortMemberPath;
        }

        // <summary>
        /// Obtém o csv a partir dos itens do datagrid. Só funciona com ItemSource
        /// do tipo "T"
        /// </summary>
        /// <param name="dataGrid"></param>
        /// <returns></returns>
        public static string GetCSVFromObject(this DataGrid dataGrid)
        {
            var csv = new StringBuilder();

            // Columns are ordered by DisplayIndex so the export follows the order the user sees,
            // not declaration order.
            var columns = dataGrid.Columns
                .OrderBy(c => c.DisplayIndex)
                .Select(c => new { Coluna = c, TipoColuna = GetBindingPath(c) })
                .Where(c => c.Coluna.Visibility == Visibility.Visible)
                .ToList();

            // Monta nome da tabela
            foreach (var c in columns)
            {
                // Every visible column header must be a ColunaTotal, otherwise this cast throws.
                var coluna = (Model.ColunaTotal)c.Coluna.Header;
                // Double quotes are stripped rather than escaped, so a value can never break the
                // quoted field; each field ends with a semicolon, including the last.
                csv.Append($"\"{coluna.Titulo.Replace("\"", "")}\";");
            }

            csv.Append("\n");

            int numeroColunas = dataGrid.Columns.Count;
            foreach (var linha in dataGrid.Items)
            {
                // Cada linha é um objeto do tipo T
                var tipoObjeto = linha.GetType();

                // Cada propriedade deste objeto
                foreach (var coluna in columns)
                {
                    // A dotted binding path is followed segment by segment; a path that names no
                    // property exports the cell empty.
                    var pi = GetPropriedade(tipoObjeto, coluna.TipoColuna);
                    var conteudo = pi != null ? FollowPropertyPath(linha, coluna.TipoColuna) : null;
                    var conteudoFormatado = GetConteudoFormatado(conteudo != null ? pi : null, conteudo ?? "");
                    csv.Append($"\"{conteudoFormatado.Replace("\"", "")}\";");
                }

                csv.Append("\n");
            }

            return csv.ToString();
        }

        private static PropertyInfo? GetPropriedade(Type tipo, string path)
        {
            PropertyInfo? pi = null;
            foreach (string parte in path.Split('.'))
            {
                pi = tipo.GetProperty(parte);
                if (pi == null)
                {
                    return null;
                }

                tipo = pi.PropertyType;
            }

            return pi;
        }

        /// <summary>
        /// Retorna o datatable do DataGridExtension
        /// </summary>
        /// <param name="dataGrid"></param>
        /// <returns></returns>
        public static DataTable GetDataTable(this DataGrid dataGrid)
        {
            // Null is rejected with ArgumentException rather than ArgumentNullException.
            if (dataGrid is null)
            {
                throw new ArgumentException("DataGrid obrigatório", nameof(dataGrid));
            }

            // Only works when ItemsSource is a DataView; any other source makes this cast throw.
            DataTable dataTable = ((DataView)dataGrid.ItemsSource).ToTable();
            // Removal runs before the captions are set, so the duplicate check only sees columns
            // that stay in the table.
            RemoveInvisibleColumns(dataTable);
            CorrigeTitulos(dataTable);

            return dataTable;

            void CorrigeTitulos(DataTable table)
            {
                if (table is null)
                {
                    throw new ArgumentNullException(nameof(table));
                }

                // This walks every grid column, hidden ones included; a hidden column's title
                // finds no table column unless a visible one shares its path.
                foreach (DataGridColumn column in dataGrid.Columns)
                {
                    string titulo = GetTitulo(column);

                    // DataTable captions must stay distinct for export, so a repeated title gets
                    // trailing spaces: a third "Total" becomes "Total  ".
                    while (ExistirTituloIgual(titulo, table.Columns))
                    {
                        // Acrescenta espaço em branco no final para diferenciar. Isto é apenas no dataTable
                        titulo += " ";
                    }

                    // Columns are matched by SortMemberPath, so a grid column whose path names no
                    // table column is skipped.
                    var result = table.Columns[column.SortMemberPath];
                    if (result is not null)
                    {
                        result.Caption = titulo;
                    }
                }
            }

            string GetTitulo(DataGridColumn coluna)
            {
                if (coluna.Header is Model.ColunaTotal colunaTotal)
                {
                    return colunaTotal.Titulo;
                }

                return coluna.Header?.ToString() ?? "";
            }

            void RemoveInvisibleColumns(DataTable table)
            {
                // A table column is kept only when some visible grid column has it as
                // SortMemberPath.
                IEnumerable<string> colunasNomes = dataGrid.Columns.Where(x => x.Visibility == Visibility.Visible).Select(x => x.SortMemberPath);

                List<DataColumn> removeColumns = new();

                foreach (DataColumn column in table.Columns)
                {
                    // Verifica se o nome da coluna de dataTable não está contido na lista
                    if (!colunasNomes.Contains(column.ColumnName))
                    {
                        removeColumns.Add(column);
                    }
                }

                // Removal happens in a second loop because removing inside the foreach would
                // modify the collection being enumerated.
                foreach (DataColumn column in removeColumns)
                {
                    table.Columns.Remove(column);
                }
            }

            bool ExistirTituloIgual(string titulo, DataColumnCollection colunas)
            {
                foreach (DataColumn column in colunas)
                {
                    if (column.Caption == titulo)
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        /// <summary>
        /// Converte as linhas de um DataGrid para Datatable considerando colunas
        /// visiveis ou não
        /// </summary>
        /// <param name="dataGrid"></param>
        /// <returns></returns>
        public static DataTable ToDataTable(this DataGrid dataGrid)
        {
            var dataTable = new DataTable();

            var columns = dataGrid.Columns
                .OrderBy(c => c.DisplayIndex)
                .Select(c => new { Coluna = c, TipoColuna = GetBindingPath(c) })
                .Where(c => c.Coluna.Visibility == Visibility.Visible)
                .ToList();

            // Monta nome da tabela
            foreach (var c in columns)
            {
                // DataTable.Add needs unique names, so two visible columns with the same title
                // make this throw.
                var nome = c.Coluna.Header is Model.ColunaTotal coluna ? coluna.Titulo : c.Coluna.Header?.ToString() ?? "";
                dataTable.Columns.Add(nome);
            }

            int numeroColunas = dataGrid.Columns.Count;
            foreach (var linha in dataGrid.Items)
            {
                // Cada linha é um objeto do tipo T
                var tipoObjeto = linha.GetType();
                var dataRow = dataTable.NewRow();

                // Cada propriedade deste objeto
                for (int i = 0; i < columns.Count; i++)
                {
                    var coluna = columns[i];
                    var pi = tipoObjeto.GetProperty(coluna.TipoColuna);
                    var conteudo = pi?.GetValue(linha, null) ?? "";
                    var conteudoFormatado = GetConteudoFormatado(pi, conteudo);
                    // Every cell is stored as formatted text, so the table holds strings such as
                    // "R$ 1.234,56" rather than numbers.
                    dataRow[i] = conteudoFormatado;
                }

                dataTable.Rows.Add(dataRow);
            }

            return dataTable;
        }

        /// <summary>
        /// Converte as linhas de um DataGrid para Datatable considerando colunas
        /// visiveis ou não. Recebe como parâmetro a lista original do DataGrid.
        /// </summary>
        /// <param name="dataGrid"></param>
        /// <returns></returns>
        public static DataTable ToDataTable<T>(this DataGrid dataGrid, IList<T> itemSource)
        {
            return ToDataTable(dataGrid, itemSource, (linha, path) =>
            {
                // For a null row the cell is an empty string; a null value at the end of the path
                // becomes default(T).
                return linha != null ? FollowPropertyPath(linha, path) ?? default(T) : "";
            });
        }

        /// <summary>
        /// Percorre o caminho do path para obter o valor
        /// </summary>
        /// <param name="value"></param>
        /// <param name="path"></param>
        /// <returns></returns>
        public static object? FollowPropertyPath(object value, string path)
        {
            // An empty path yields an empty string instead of the object itself.
            if (string.IsNullOrEmpty(path))
            {
                return "";
            }

            Type type = value.GetType();

            foreach (string propertyPart in path.Split(separator: '.'))
            {
                // A missing segment makes propertyInfo null and the next line throws; an
                // intermediate null value ends the walk with null.
                if (value is null)
                {
                    return null;
                }

                PropertyInfo propertyInfo = type.GetProperty(propertyPart)!;
                value = propertyInfo.GetValue(value, null);
                // The declared property type is used for the next step, so a property declared on
                // a derived runtime type is not found.
                type = propertyInfo.PropertyType;
            }

            return value;
        }

        /// <summary>
        /// Builds a typed table: numeric and DateTime columns keep their type so the values stay
        /// sortable and summable.
        /// </summary>
        public static DataTable ToDataTable<T>(this DataGrid dataGrid, IList<T> itemSource, Func<T, string, object?> getConteudo)
        {
            ArgumentNullExceptionExtensions.ThrowIfNull(dataGrid, itemSource);

            DataTable dataTable = new();

            var columns = dataGrid.Columns
                .Where(c => c.Visibility == Visibility.Visible)
                .OrderBy(c => c.DisplayIndex)
                .Select(c =>
                {
                    string path = GetBindingPath(c);

                    if (string.IsNullOrEmpty(path))
                    {
                        return null;
                    }

                    // Column types come from the first item only; an empty itemSource or a null
                    // first value makes the column a string.
                    if (itemSource.Count == 0)
                    {
                        return new { Coluna = c, Path = path, TipoColuna = typeof(string) };
                    }

                    T firstItem = itemSource.First();
                    var x = FollowPropertyPath(firstItem, path);

                    return new { Coluna = c, Path = path, TipoColuna = getConteudo(firstItem, path)?.GetType() ?? typeof(string) };
                })
                .Where(c => c != null)
                .Where(c => c!.Coluna.Visibility == Visibility.Visible)
                .ToList();

            // Monta cabeçalho da tabela
            foreach (var c in columns)
            {
                var nome = c!.Coluna.Header is Model.ColunaTotal coluna ? coluna.Titulo : c.Coluna.Header?.ToString() ?? "";
                // Anything other than a numeric type or DateTime is stored as text.
                var tipo = GetColumnType(c?.TipoColuna ?? typeof(string));

                dataTable.Columns.Add(nome, tipo);
            }

            int numeroColunas = dataGrid.Columns.Count;
            // Rows are read from dataGrid.Items, so each item must be a T; the itemSource list is
            // only used to infer the column types.
            foreach (var linha in dataGrid.Items)
            {
                // Cada linha é um objeto do tipo T
                var dataRow = dataTable.NewRow();

                // Cada propriedade deste objeto
                for (int i = 0; i < columns.Count; i++)
                {
                    var coluna = columns[i];
                    var conteudo = getConteudo((T)linha, coluna!.Path);

                    // Null values are written as DBNull because a typed DataRow column does not
                    // accept null.
                    dataRow[i] = conteudo != null ? conteudo : DBNull.Value;
                }

                dataTable.Rows.Add(dataRow);
            }

            return dataTable;
        }

        private static Type GetColumnType(Type tipo)
        {
            if (tipo.IsNumericType())
            {
                return tipo;
            }

            if (tipo.Name.ToLower() == "datetime")
            {
                return tipo;
            }

            return typeof(string);
        }

        /// <summary>
        /// Obtém o csv a partir do datagrid, colunas visíveis
        /// </summary>
        /// <param name="dataGrid"></param>
        /// <returns></returns>
        public static string GetCSVFromDatatable(this DataGrid dataGrid)
        {
            var csv = new StringBuilder();

            var columns = dataGrid.Columns
                .OrderBy(c => c.DisplayIndex)
                .Select(c => new { Coluna = c, TipoColuna = GetBindingPath(c) })
                .ToList();

            // Monta nome da tabela
            foreach (var c in columns)
            {
                // Headers of visible columns must be ColunaTotal, otherwise this cast throws.
                if (c.Coluna.Visibility == Visibility.Visible)
                {
                    var coluna = (Model.ColunaTotal)c.Coluna.Header;
                    csv.Append($"\"{coluna.Titulo.Replace("\"", "")}\";");
                }
            }

            csv.Append("\n");

            int numeroColunas = dataGrid.Columns.Count;
            // Row cells are read by each grid column's SortMemberPath, which must name a column of
            // the underlying DataRow.
            foreach (DataRowView linha in dataGrid.Items)
            {
                // Cada coluna da linha "linha.Row"
                for (int i = 0; i < numeroColunas; i++)
                {
                    // Só copia o produto se a coluna estiver visível
                    if (columns[i].Coluna.Visibility == Visibility.Visible)
                    {
                        string valor = $"{linha.Row[columns[i].Coluna.SortMemberPath]}";
                        csv.Append($"\"{valor.Replace("\"", "")}\";");
                    }
                }

                csv.Append('\n');
            }

            return csv.ToString();
        }

        /// <summary>
        /// Retorna o conteudo PRONTO PARA SHOW, independente do formato, para todos exibidos no DataGrid (int, dateonly, string, etc..)
        /// </summary>
        /// <param name="tipo"></param>
        /// <param name="conteudo"></param>
        /// <returns></returns>
        private static string GetConteudoFormatado(PropertyInfo? tipo, object? conteudo)
        {
            // Without a property there is no type to format by, so the cell is empty.
            if (tipo == default)
            {
                return "";
            }

            // With an unset value the casts below unbox an empty string and throw, except in the
            // default branch.
            return tipo.PropertyType.Name switch
            {
                "DateTime" => ((DateTime)conteudo!).ToDateOnly().ConverteParaString(),
                "DateOnly" => ((DateOnly)conteudo!).ConverteParaString(),
                "Double" => ((double)conteudo!).ToString("N2"),
                "Decimal" => "R$ " + ((decimal)conteudo!).ToString("N2"),
                "Single" => ((float)conteudo!).ToString("P2"),
                "Int32" => ((int)conteudo!).ToString("N0"),
                _ => (conteudo?.ToString() ?? ""),
            };
        }

        /// <summary>
        /// Copia o conteúdo de um datagrid
        /// </summary>
        /// <param name="dataGrid"></param>
        public static void Copiar(this DataGrid dataGrid)
        {
            if (dataGrid is null)
            {
                return;
            }

            // Store Current Selection mode so after copy operation we can set it back to its original state
            var originalSelectionMode = dataGrid.SelectionMode;

            // Setting SelectionMode of DataGrid to Extended
            // Because of this issue -> https://stackoverflow.com/questions/1502916/issue-with-datagrid-selectallcells?rq=1
            dataGrid.SelectionMode = DataGridSelectionMode.Extended;

            // Select all cells for the DataGrid to Copy them to Clip Board
            dataGrid.SelectAllCells();

            // Headers are copied together with the cells so the pasted text keeps the column
            // titles.
            dataGrid.ClipboardCopyMode = DataGridClipboardCopyMode.IncludeHeader;

            //Copy them to Clip Board
            ApplicationCommands.Copy.Execute(null, dataGrid);

            // Unselect all cells
            dataGrid.UnselectAllCells();

            // Set the Selection mode back to Original
            dataGrid.SelectionMode = originalSelectionMode;
        }

        /// <summary>
        /// Retorna a prop Value da lista de selecionados
        /// </summary>
        /// <param name="dataGrid"></param>
        /// <returns></returns>
        public static IEnumerable<T> SelectedValues<T>(this DataGrid dataGrid)
        {
            if (dataGrid is null)
            {
                throw new ArgumentException($"Datagrid obrigatório", nameof(dataGrid));
            }

            // Each selected item is cast to T, so enumeration throws on the first item of another
            // type; being an iterator, even the null check only runs on enumeration.
            foreach (T item in dataGrid.SelectedItems)
            {
                yield return item;
            }
        }
    }
}

/*
 * Turns what a WPF DataGrid shows into CSV text or a DataTable, and copies or reads its selection.
 * The exports take the grid's visible columns in display order and find each column's field
 * through GetBindingPath. They take titles from the headers. Each row of dataGrid.Items is read by
 * reflection, by a caller function, or by column index when the source is a DataView. The
 * reflection-based exports turn values into strings through GetConteudoFormatado, while the
 * function-based ToDataTable keeps numbers and dates typed through GetColumnType. Duplicate titles
 * are made unique by appending spaces.
 */
using Cyreren.Integrador.Model;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;

namespace Cyreren.Integrador.Helpers.Extensions
{
    public static class DataGridExtensions
    {
        /// <summary>
        /// Only a column whose runtime type name is exactly DataGridTextColumn uses its binding
        /// path, which may be dotted such as "Cliente.Nome". Any other column, including a subclass
        /// of DataGridTextColumn, falls back to SortMemberPath.
        /// </summary>
        private static string GetBindingPath(DataGridColumn coluna)
        {
            //Se for do tipo texto, retorna o Path do Binding
            if (coluna.GetType().Name== "DataGridTextColumn")
            {
                // The column's Binding must be a Binding object for this cast to succeed.
                return ((Binding)((DataGridBoundColumn)coluna).Binding).Path.Path;
            }

            //Se for do tipo checkbox, retorna o SortMemberPath
            return coluna.SortMemberPath;
        }

        /// <summary>
        /// Builds semicolon-separated CSV: one header line of visible column titles, then one line
        /// per grid item. Each field is wrapped in double quotes with any inner quotes removed and
        /// is followed by ';', and each line ends in "\n". Every visible column's Header must be a
        /// ColunaTotal for the cast below.
        /// </summary>
        public static string GetCSVFromObject(this DataGrid dataGrid)
        {
            StringBuilder sb = new StringBuilder();

            var colunas = dataGrid
                            .Columns
                            .OrderBy(c => c.DisplayIndex)
                            .Select(c => new { Coluna = c, NomeCampo = GetBindingPath(c) })
                            .Where(c => c.Coluna.Visibility == Visibility.Visible)
                            .ToList();

            foreach (var coluna in colunas)
            {
                var cabecalho = (ColunaTotal)coluna.Coluna.Header;
                sb.Append($"\"{cabecalho.Titulo.Replace("\"","")}\";");
            }

            sb.Append("\n");

            foreach (var itemSource in dataGrid.Items)
            {
                foreach (var coluna in colunas)
                {
                    // A dotted path is followed one property at a time; a missing property or a null
                    // on the way writes the cell empty.
                    var partes = coluna.NomeCampo.Split('.');
                    object dono = itemSource;
                    for (int p = 0; p < partes.Length - 1 && dono != null; p++)
                        dono = dono.GetType().GetProperty(partes[p])?.GetValue(dono, null);
                    // For "Cliente.Nome" the loop leaves dono as the item's Cliente value, and
                    // Nome is then looked up on that object's runtime type.
                    System.Reflection.PropertyInfo propriedade = dono?.GetType().GetProperty(partes[partes.Length - 1]);
                    var conteudo = propriedade?.GetValue(dono, null) ?? "";

                    var valorFormatado = GetConteudoFormatado(propriedade,conteudo);

                    sb.Append($"\"{valorFormatado.Replace("\"", "")}\";");
                }

                sb.Append("\n");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Converte um datagrid para data table
        /// </summary>
        /// <param name="dataGrid">Controle de dgv</param>
        /// <returns></returns>
        public static DataTable GetDataTable(this DataGrid dataGrid)
        {
            //Remove todas as colunas que não estão visíveis como tem o código abaixo

            void CorrigeTitulos(DataTable table)
            {

                if (table == null)
                    throw new ArgumentNullException("table");

                // All grid columns, hidden ones included, go through the title loop, but only
                // those whose SortMemberPath names a remaining table column get a caption.
                foreach (var dColumn in dataGrid.Columns)
                {

                    string titulo = GetTitulo(dColumn);
                    // A DataColumn's Caption defaults to its ColumnName, so a title can also clash
                    // with a column not yet renamed. Each clash appends one space, so two "Total"
                    // headers give "Total" and "Total ".
                    while (ExistirTituloIgual(titulo, table.Columns))
                    {
                        titulo += ' ';
                    }
                    

                    var col = table.Columns[dColumn.SortMemberPath];

                    if (col != null) 
                        col.Caption = titulo;

                   
                    
                }

                return;
            }

            string GetTitulo(DataGridColumn coluna)
            {
                return !(coluna.Header is ColunaTotal)
                    ? coluna.Header?.ToString() ?? ""
                    : ((ColunaTotal)coluna.Header).Titulo;
            }

            void RemoveInvisibleColumns(DataTable table)
            {

                // Keeps only table columns whose name equals some visible grid column's
                // SortMemberPath.
                var sortMemberPaths = dataGrid.Columns.Where(x => x.Visibility == Visibility.Visible).Select(x => x.SortMemberPath);

                // Columns are gathered first and removed afterwards because removing them inside
                // the foreach would change the collection being enumerated.
                List<DataColumn> colsToDelete = new List<DataColumn>();
                foreach (DataColumn column in table.Columns)
                {
                    if (!sortMemberPaths.Contains(column.ColumnName))
                        colsToDelete.Add(column);
                }

                foreach (var col in colsToDelete)
                {
                    table.Columns.Remove(col);
                }
            }

            bool ExistirTituloIgual(string titulo, DataColumnCollection colunas)
            {
                foreach(DataColumn coluna in colunas)
                {
                    if (coluna.Caption == titulo)
                        return true;
                }

                return false;
            }

            if (dataGrid == null)
                throw new ArgumentException("DataGrid obrigatório", "dataGrid");
            // ItemsSource must be a DataView. ToTable copies its rows into a new table, so
            // removing columns below does not touch the grid's source.
            DataTable dataTable = ((DataView)dataGrid.ItemsSource).ToTable();

            // Removal comes before renaming so that dropped columns' captions are not counted as
            // clashes by ExistirTituloIgual.
            RemoveInvisibleColumns(dataTable);

            CorrigeTitulos(dataTable);

            return dataTable;
        }
        
        /// <summary>
        /// Converte um datagrid para data table
        /// </summary>
        /// <param name="dataGrid">Controle de dgv</param>
        /// <returns></returns>
        public static DataTable ToDataTable(this DataGrid dataGrid)
        {
            // Columns are added without a type, so each is a string column holding the text from
            // GetConteudoFormatado, filled by position i in colunas order.
            DataTable table = new DataTable();

            //Apenas as colunas visíveis
            var colunas = dataGrid
                            .Columns
                            .OrderBy(c => c.DisplayIndex)
                            .Select(c => new { Coluna = c, NomeCampo = GetBindingPath(c) })
                            .Where(c => c.Coluna.Visibility == Visibility.Visible)
                            .ToList();

            foreach (var coluna in colunas)
            {
                var titulo = (coluna.Coluna.Header is ColunaTotal) ? ((ColunaTotal)coluna.Coluna.Header).Titulo : coluna.Coluna.Header?.ToString() ?? "";
                while (table.Columns.Contains(titulo))
                    titulo += ' ';
                table.Columns.Add(titulo);
            }

            foreach (var itemSource in dataGrid.Items)
            {
                DataRow row = table.NewRow();
                for (int i = 0; i < colunas.Count; i++)
                {
                    var coluna = colunas[i];

                    // The field name is looked up as one property, so a dotted binding path finds
                    // no property and the cell becomes "".
                    var propriedade = itemSource.GetType().GetProperty(coluna.NomeCampo);
                    var conteudo = propriedade?.GetValue(itemSource, null) ?? "";

                    var valorFormatado = GetConteudoFormatado(propriedade, conteudo);
                    row[i] = valorFormatado;
                }

                table.Rows.Add(row);
            }

            return table;
        }

        /// <summary>
        /// Converte um datagrid para datatable a partir de um ItemSource, em tempo real usa o OriginalDataGrid
        /// </summary>
        /// <param name="dataGrid">DataGrid principal</param>
        /// <param name="itemSource">Item source do DataGrid Principal</param>
        /// <returns></returns>
        public static DataTable ToDataTable<T>(this DataGrid dataGrid, IList<T> itemSource)
        {
            // Cells are read by following each column's binding path; a null row or null result is
            // stored as DBNull.Value.
            return ToDataTable(dataGrid, itemSource, (linha, path) =>
            {
                if (linha == null) return DBNull.Value;

                var value = FollowPropertyPath(linha, path);

                return value == null ? DBNull.Value : value;
            }
            );

        }

        /// <summary>
        /// Each dot-separated part is looked up on the declared type of the previous property
        /// rather than on its value's runtime type, so every part must name a property of that
        /// type. For "Cliente.Nome" on a Pedido, Cliente is read first, then Nome on the Cliente
        /// property's type.
        /// </summary>
        public static object FollowPropertyPath(object value, string path)
        {

            Type currentType = value.GetType();
            string[] parts = path.Split('.');

            foreach (string part in parts)
            {
                var prop = currentType.GetProperty(part);
                value = prop.GetValue(value, null);
                currentType = prop.PropertyType;
            }

            return value;
        }

        /// <summary>
        /// Converte um datagrid para datatable a partir de um ItemSource, utilizando uma função para tratar a conversão entre linha e conteúdo para ser exportado
        /// </summary>
        /// <param name="dataGrid">DataGrid principal</param>
        /// <param name="itemSource">Item source do DataGrid Principal</param>
        /// <param name="getConteudo">Função para determinar o conteúdo de cada celula</param>
        /// <returns></returns>
        public static DataTable ToDataTable<T>(this DataGrid dataGrid, IList<T> itemSource, Func<T, string, object> getConteudo)
        {
            // itemSource is used only to probe column types from its first element. The rows come
            // from dataGrid.Items, each cast to T.
            if (dataGrid == null)
                throw new ArgumentException("DataGrid obrigatório", "dataGrid");

            if (itemSource == null)
                throw new ArgumentException("ItemSource obrigatório", "itemSource");

            var table = new DataTable();

            //Apenas as colunas visíveis
            var colunas = dataGrid
                            .Columns
                            .Where(c => c.Visibility == Visibility.Visible)
                            .OrderBy(c => c.DisplayIndex)
                            .Select(c =>
                            {
                                string path = GetBindingPath(c);

                                // First() throws on an empty list, so itemSource needs at least
                                // one item whenever the grid has a visible column.
                                var linhaBase = itemSource.First();

                                // The column type comes from the first item's value: 12.5m gives
                                // decimal, and null gives string.
                                return new { Coluna = c, NomeCampo = path, TipoColuna = getConteudo(linhaBase, path)?.GetType() ?? typeof(string) };

                            })
                            .Where(c => c.Coluna.Visibility == Visibility.Visible)
                            .ToList();

            // getConteudo can return null, which is stored as DBNull.
            object GetConteudoFormatado(object valor)
            {
                var type = valor?.GetType();

                // DateTime.MinValue is treated as "no date" and stored as DBNull. Booleans become
                // "Sim"/"Não" text, which matches the string column that GetColumnType gives bool.
                if (type == typeof(DateTime)) return (DateTime)valor == DateTime.MinValue ? DBNull.Value : valor;
                if (type == typeof(Boolean)) return ((bool)valor) ? "Sim" : "Não";
                return valor ?? DBNull.Value;
            }

            foreach (var coluna in colunas)
            {
                var titulo = (coluna.Coluna.Header is ColunaTotal) ? ((ColunaTotal)coluna.Coluna.Header).Titulo : coluna.Coluna.Header?.ToString() ?? "";
                // Every later row's value must be convertible to the type probed from the first
                // item, or the assignment to row[i] fails.
                var tipoColuna = GetColumnType(coluna?.TipoColuna ?? typeof(string));
                while (table.Columns.Contains(titulo))
                    titulo += ' ';

                table.Columns.Add(titulo, tipoColuna);
            }
            
            foreach (var item in dataGrid.Items)
            {
                DataRow row = table.NewRow();
                for (int i = 0; i < colunas.Count; i++)
                {
                    var coluna = colunas[i];

                    var valor = getConteudo((T)item, coluna.NomeCampo);

                    row[i] = GetConteudoFormatado(valor);

                }

                table.Rows.Add(row);
            }

            return table;
        }

        /// <summary>
        /// The match is by type name: numeric names and "datetime" are kept, and anything else,
        /// bool included, becomes string.
        /// </summary>
        private static Type GetColumnType(Type tipo)
        {
            if (tipo.IsNumericType()) 
                return tipo;

            if (tipo.Name.ToLower() == "datetime") 
                return tipo;

            return typeof(string);
        }


        /// <summary>
        /// Exporta o DataGrid para CSV
        /// </summary>
        /// <param name="dataGrid"></param>
        /// <returns></returns>
        public static string GetCSVFromDatatable(this DataGrid dataGrid)
        {
            StringBuilder sb = new StringBuilder();

            // This list includes hidden columns so that it has one entry per grid column.
            var colunas = dataGrid
                            .Columns
                            .OrderBy(c => c.DisplayIndex)
                            .Select(c => new { Coluna = c, NomeCampo = GetBindingPath(c) })                            
                            .ToList();

            foreach (var coluna in colunas)
            {
                if (coluna.Coluna.Visibility != Visibility.Visible)
                    continue;

                var cabecalho = (ColunaTotal)coluna.Coluna.Header;
                sb.Append($"\"{cabecalho.Titulo.Replace("\"","")}\";");
            }

            sb.Append("\n");

            // Items must be DataRowView. The loop walks colunas in display order but reads each
            // cell by the column's position in dataGrid.Columns, so grid column i must match table
            // column i. For example, a column at Columns index 2 shown first is written first and
            // reads Row[2].
            int numeroColunas = dataGrid.Columns.Count;
            foreach (var itemSource in dataGrid.Items)
            {
                var linha = (DataRowView)itemSource;
                for (int i = 0; i < numeroColunas; i++)
                {
                    if (colunas[i].Coluna.Visibility != Visibility.Visible)
                        continue;

                    // DBNull.ToString() yields "", so database nulls become empty fields.
                    string conteudo = linha.Row[dataGrid.Columns.IndexOf(colunas[i].Coluna)].ToString() ?? "";

                    sb.Append($"\"{conteudo.Replace("\"", "")}\";");
                }

                sb.Append("\n");
            }

            return sb.ToString();
        }

        /// <summary>
        /// The output depends on the declared property type and the current culture. DateTime uses
        /// ConverteParaString, giving unpadded day/month/year and "" for MinValue. Double gets two
        /// decimals, and Decimal gets "R$ " plus two decimals. Single is shown as a percentage, so
        /// 0.125f gives 12.50 with a percent sign. Int32 gets group separators. Nullable types fall
        /// to the default branch because their Name is "Nullable`1".
        /// </summary>
        private static string GetConteudoFormatado(PropertyInfo propriedade, object conteudo)
        {
            if (propriedade == null) return "";

            string s;
            switch (propriedade.PropertyType.Name)
            {
                case "DateTime":
                    s = (((DateTime) conteudo)).ConverteParaString();
                    break;
                case "Double":
                    s = ((double) conteudo).ToString("N2");
                    break;
                case "Decimal":
                    s = "R$ "+((decimal) conteudo).ToString("N2");
                    break;
                case "Single":
                    s = ((float)conteudo).ToString("P2");
                    break;
                case "Int32":
                    s = ((int)conteudo).ToString("N0");
                    break;
                default:
                    s = conteudo?.ToString() ?? "";
                    break;
            }

            return s;
        }

        /// <summary>
        /// Copies every cell with headers to the clipboard through the standard Copy command. The
        /// selection mode is switched to Extended for SelectAllCells and then restored. The earlier
        /// selection is cleared rather than restored, and ClipboardCopyMode stays IncludeHeader.
        /// </summary>
        public static void Copiar(this DataGrid dataGrid)
        {
            if (dataGrid == null) return;

            var selectionMode = dataGrid.SelectionMode;

            dataGrid.SelectionMode = DataGridSelectionMode.Extended;
            dataGrid.SelectAllCells();
            dataGrid.ClipboardCopyMode = DataGridClipboardCopyMode.IncludeHeader;
            ApplicationCommands.Copy.Execute(null, dataGrid);
            dataGrid.UnselectAllCells();

            dataGrid.SelectionMode = selectionMode;
        }
        /// <summary>
        /// This is a lazy iterator, so the null check and each cast to T run only when the result
        /// is enumerated.
        /// </summary>
        public static IEnumerable<T> SelectedValues<T>(this DataGrid dataGrid)
        {
            if (dataGrid == null)
                throw new ArgumentException("Datagrid obrigatório", "dataGrid");

            foreach (T item in dataGrid.SelectedItems)
            {
                yield return item;
            }
        }
    }
}

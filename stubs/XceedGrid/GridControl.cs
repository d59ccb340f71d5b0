// Stand-in for the Xceed Grid for .NET GridControl this program uses: a DataGridView shows the
// visible columns and the data rows, and its last row is the insertion row while the grid has one
// in its footer. Values set in code show at once; the user's edits, added rows, selection and
// current cell are read back, so Cells[name].Value, DataRows, SelectedRows and CurrentCell match
// what the user sees.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using Xceed.Grid.Collections;

namespace Xceed.Grid
{
    public static class Licenser
    {
        /// <summary>
        /// The key is only stored and never checked, whereas Xceed validates the key it is given.
        /// </summary>
        public static string LicenseKey { get; set; }
    }

    public enum GridScrollBars { Both }

    public enum UIVirtualizationMode { None }

    public class InitializingNewDataRowEventArgs : EventArgs
    {
    }

    public delegate void InitializingNewDataRowEventHandler(object sender, InitializingNewDataRowEventArgs e);

    public class VisualGridElementStyle
    {
        public BorderStyle BorderStyle { get; set; }
        public Color BackColor { get; set; }
        public Color ForeColor { get; set; }
        public Font Font { get; set; }
        public Color SelectionBackColor { get; set; }
        public Color SelectionForeColor { get; set; }
        public Color InactiveSelectionBackColor { get; set; }
        public Color InactiveSelectionForeColor { get; set; }
        public Color GridLineColor { get; set; }
        public Color CellBackColor { get; set; }
        public Color CellForeColor { get; set; }
        public Font CellFont { get; set; }
    }

    public class StyleSheet
    {
        public VisualGridElementStyle Grid { get; } = new VisualGridElementStyle();
        public VisualGridElementStyle FixedFooter { get; } = new VisualGridElementStyle();
        public VisualGridElementStyle FixedHeader { get; } = new VisualGridElementStyle();
        public VisualGridElementStyle ColumnManagerRow { get; } = new VisualGridElementStyle();
        public VisualGridElementStyle GridFooter { get; } = new VisualGridElementStyle();
        public VisualGridElementStyle GridHeader { get; } = new VisualGridElementStyle();
        public VisualGridElementStyle RowSelectorPane { get; } = new VisualGridElementStyle();
        public VisualGridElementStyle GroupByRow { get; } = new VisualGridElementStyle();
        public VisualGridElementStyle GroupMargin { get; } = new VisualGridElementStyle();
        public VisualGridElementStyle GroupManagerRow { get; } = new VisualGridElementStyle();
        public List<VisualGridElementStyle> DataRows { get; } = new List<VisualGridElementStyle>();
    }

    public class FixedColumnSplitter
    {
        public bool Visible { get; set; }
    }

    public class GridControl : Control, ISupportInitialize
    {
        private readonly DataGridView view = new DataGridView
        {
            Dock = DockStyle.Fill,
            AllowUserToAddRows = false,
            AllowUserToDeleteRows = false,
            AllowUserToOrderColumns = false,
            AllowUserToResizeRows = false,
            SelectionMode = DataGridViewSelectionMode.RowHeaderSelect,
            RowHeadersWidth = 17,
        };
        private bool syncing, adopting, insertionShown;
        private SelectedRowList lastSelected;

        public GridControl()
        {
            Columns = new ColumnList(this);
            DataRows = new DataRowList(this);
            FooterRows = new RowList(this);
            FixedHeaderRows = new RowList(this);
            Controls.Add(view);
            view.CellValueChanged += OnViewCellValueChanged;
            view.SelectionChanged += (sender, e) => { if (!syncing) ReadSelection(); };
            view.ColumnWidthChanged += (sender, e) => { if (!syncing) Columns[e.Column.Index].SetWidthFromView(e.Column.Width); };
            view.DataError += OnViewDataError;
            view.CellFormatting += OnViewCellFormatting;
        }

        public ColumnList Columns { get; }
        public DataRowList DataRows { get; }
        public RowList FooterRows { get; }
        public RowList FixedHeaderRows { get; }
        public DataRow DataRowTemplate { get; set; }
        /// <summary>
        /// Visible changes nothing here because no column is ever fixed, whereas Xceed shows or
        /// hides the splitter according to this setting.
        /// </summary>
        public FixedColumnSplitter FixedColumnSplitter { get; } = new FixedColumnSplitter();
        /// <summary>
        /// SelectionVisualStyle, SelectionBackColor, SelectionForeColor, OverrideUIStyle,
        /// UIVirtualizationMode and CanSelect are only stored and never reach the DataGridView,
        /// whereas Xceed applies them to the grid.
        /// </summary>
        public VisualGridElementStyle SelectionVisualStyle { get; } = new VisualGridElementStyle();
        public Color SelectionBackColor { get; set; }
        public Color SelectionForeColor { get; set; }
        public bool OverrideUIStyle { get; set; }
        public UIVirtualizationMode UIVirtualizationMode { get; set; }
        public new bool CanSelect { get; set; }
        public event InitializingNewDataRowEventHandler InitializingNewDataRow;

        public GridScrollBars ScrollBars
        {
            // The getter always returns Both, and the setter ignores its value and always shows
            // both scroll bars; in Xceed the property keeps the value that was set.
            get { return GridScrollBars.Both; }
            set { view.ScrollBars = System.Windows.Forms.ScrollBars.Both; }
        }

        public SelectionMode SelectionMode
        {
            // The mode set does not round-trip: MultiSimple comes back as MultiExtended and None
            // comes back as One, because only the view's MultiSelect flag is kept.
            get { return view.MultiSelect ? SelectionMode.MultiExtended : SelectionMode.One; }
            set { view.MultiSelect = value == SelectionMode.MultiSimple || value == SelectionMode.MultiExtended; }
        }

        public bool SingleClickEdit
        {
            get { return view.EditMode == DataGridViewEditMode.EditOnEnter; }
            set { view.EditMode = value ? DataGridViewEditMode.EditOnEnter : DataGridViewEditMode.EditOnKeystrokeOrF2; }
        }

        /// <summary>The cell the user is on: in a data row, or in the insertion row.</summary>
        public Cell CurrentCell
        {
            get
            {
                DataGridViewCell cell = view.CurrentCell;
                if (cell == null)
                    return null;
                CellRow row = cell.RowIndex < DataRows.Count ? DataRows[cell.RowIndex] : (CellRow)FooterRows.OfType<InsertionRow>().FirstOrDefault();
                return row?.Cells[cell.ColumnIndex];
            }
            set
            {
                Quietly(() => view.CurrentCell = value == null ? null : ViewCell(value));
                WriteSelection();
            }
        }

        public Row CurrentRow => CurrentCell?.Row;

        /// <summary>The rows the user has selected, by row header or by any of their cells; changes made
        /// in code keep them selected.</summary>
        public SelectedRowList SelectedRows
        {
            get
            {
                lastSelected = new SelectedRowList(DataRows.Where(row => row.Selected).ToList());
                return lastSelected;
            }
        }

        public void BeginInit() { }

        public void EndInit() { }

        /// <summary>
        /// Only the Grid, ColumnManagerRow and RowSelectorPane styles and the first two DataRows
        /// styles are used, and only some of their colors, fonts and border style. The footer,
        /// header, group and fixed styles are ignored, as are the cell colors and fonts, whereas
        /// Xceed applies every style in the sheet.
        /// </summary>
        public void ApplyStyleSheet(StyleSheet styleSheet)
        {
            view.BorderStyle = styleSheet.Grid.BorderStyle;
            view.BackgroundColor = styleSheet.Grid.BackColor;
            view.GridColor = styleSheet.Grid.GridLineColor;
            view.DefaultCellStyle.Font = styleSheet.Grid.Font;
            view.DefaultCellStyle.ForeColor = styleSheet.Grid.ForeColor;
            view.DefaultCellStyle.BackColor = styleSheet.Grid.BackColor;
            view.DefaultCellStyle.SelectionBackColor = styleSheet.Grid.SelectionBackColor;
            view.DefaultCellStyle.SelectionForeColor = styleSheet.Grid.SelectionForeColor;
            view.EnableHeadersVisualStyles = false;
            view.ColumnHeadersDefaultCellStyle.BackColor = styleSheet.ColumnManagerRow.BackColor;
            view.ColumnHeadersDefaultCellStyle.ForeColor = styleSheet.ColumnManagerRow.ForeColor;
            view.ColumnHeadersDefaultCellStyle.Font = styleSheet.ColumnManagerRow.Font;
            view.RowHeadersDefaultCellStyle.BackColor = styleSheet.RowSelectorPane.BackColor;
            if (styleSheet.DataRows.Count > 0)
            {
                view.RowsDefaultCellStyle.BackColor = styleSheet.DataRows[0].BackColor;
                view.RowsDefaultCellStyle.ForeColor = styleSheet.DataRows[0].ForeColor;
            }
            if (styleSheet.DataRows.Count > 1)
            {
                view.AlternatingRowsDefaultCellStyle.BackColor = styleSheet.DataRows[1].BackColor;
                view.AlternatingRowsDefaultCellStyle.ForeColor = styleSheet.DataRows[1].ForeColor;
            }
        }

        internal void OnInitializingNewDataRow()
        {
            InitializingNewDataRow?.Invoke(this, new InitializingNewDataRowEventArgs());
        }

        internal bool IsEditing(CellRow row)
        {
            return view.IsCurrentCellInEditMode && CurrentRow == row;
        }

        internal void CommitEdit()
        {
            view.EndEdit();
        }

        internal void EnterEdit(Cell cell)
        {
            CurrentCell = cell;
            view.BeginEdit(true);
        }

        /// <summary>
        /// While the grid has an insertion row, the view's last row stands for it: a value the user
        /// enters there starts a data row, and a new insertion row follows it.
        /// </summary>
        internal void ShowInsertionRow()
        {
            bool wanted = FooterRows.OfType<InsertionRow>().Any() && view.Columns.Count > 0;
            if (wanted == insertionShown)
                return;
            Quietly(() =>
            {
                if (wanted)
                    view.Rows[view.Rows.Add()].HeaderCell.Value = "*";
                else
                    view.Rows.RemoveAt(view.Rows.Count - 1);
            });
            insertionShown = wanted;
        }

        internal void AddColumnView(Column column)
        {
            column.View = MakeColumnView(column);
            Quietly(() => view.Columns.Add(column.View));
            ShowColumn(column, true);
            ShowInsertionRow();
        }

        internal void ClearColumnViews()
        {
            Quietly(() =>
            {
                ScrollHome();
                view.CurrentCell = null;
                view.Columns.Clear();
            });
            insertionShown = false;
        }

        /// <summary>A column whose editor changed gets a new view: the grid's view is built again.</summary>
        internal void ReplaceColumnView(Column column)
        {
            if (column.View == null)
                return;
            Quietly(() =>
            {
                ScrollHome();
                view.CurrentCell = null;
                view.Rows.Clear();
                view.Columns.Clear();
                foreach (Column each in Columns)
                    view.Columns.Add(each.View = MakeColumnView(each));
                for (int i = 0; i < DataRows.Count; i++)
                    AddRowViewAt(i);
            });
            insertionShown = false;
            ShowInsertionRow();
            foreach (Column each in Columns)
                ShowColumn(each, true);
            foreach (DataRow row in DataRows)
                foreach (Column each in Columns)
                    ShowValue(row.Cells[each.Index]);
            WriteSelection();
        }

        internal void ShowColumn(Column column, bool moveToVisibleIndex = false)
        {
            DataGridViewColumn columnView = column.View;
            if (columnView == null)
                return;
            Quietly(() =>
            {
                columnView.Width = Math.Max(column.Width, columnView.MinimumWidth);
                columnView.Visible = column.Visible;
                columnView.ReadOnly = column.ReadOnly;
                if (moveToVisibleIndex && column.RequestedVisibleIndex >= 0)
                    columnView.DisplayIndex = Math.Min(column.RequestedVisibleIndex, view.Columns.Count - 1);
                ScrollHome();
            });
            WriteSelection();
        }

        internal void AddRowView()
        {
            if (adopting)
                return;
            Quietly(() => AddRowViewAt(DataRows.Count - 1));
            WriteSelection();
        }

        /// <summary>A data row's view goes before the insertion row.</summary>
        private void AddRowViewAt(int index)
        {
            view.Rows.Insert(index, 1);
            if (DataRowTemplate != null && DataRowTemplate.Height > 0)
                view.Rows[index].Height = DataRowTemplate.Height;
        }

        internal void RemoveRowView(int index, DataRow row)
        {
            Quietly(() =>
            {
                if (view.CurrentCell != null && view.CurrentCell.RowIndex == index)
                    view.CurrentCell = null;
                view.Rows.RemoveAt(index);
            });
            lastSelected?.Remove(row);
            WriteSelection();
        }

        internal void ClearRowViews()
        {
            Quietly(() =>
            {
                view.CurrentCell = null;
                view.Rows.Clear();
            });
            insertionShown = false;
            ShowInsertionRow();
        }

        internal void ShowValue(Cell cell)
        {
            DataGridViewCell cellView = ViewCell(cell);
            if (cellView == null)
                return;
            Quietly(() =>
            {
                cellView.Value = cell.Value;
                cellView.ReadOnly = cell.IsReadOnlyAmbient;
                if (cellView == view.CurrentCell && view.IsCurrentCellInEditMode)
                    view.RefreshEdit();
            });
        }

        private static DataGridViewColumn MakeColumnView(Column column)
        {
            DataGridViewColumn columnView;
            if (column.CellEditorManager?.Template != null)
            {
                var combo = new DataGridViewComboBoxColumn { DisplayStyleForCurrentCellOnly = true };
                foreach (object item in column.CellEditorManager.Template.Items)
                    combo.Items.Add(item);
                columnView = combo;
            }
            else
            {
                columnView = new DataGridViewTextBoxColumn();
            }
            columnView.HeaderText = column.Title;
            columnView.ValueType = column.DataType;
            columnView.SortMode = DataGridViewColumnSortMode.NotSortable;
            columnView.MinimumWidth = 2;
            return columnView;
        }

        private DataGridViewCell ViewCell(Cell cell)
        {
            int rowIndex = cell.Row is DataRow row ? DataRows.IndexOf(row) : insertionShown ? DataRows.Count : -1;
            int columnIndex = Columns.IndexOf(cell.ParentColumn);
            if (rowIndex < 0 || rowIndex >= view.Rows.Count || columnIndex < 0 || columnIndex >= view.Columns.Count)
                return null;
            return view.Rows[rowIndex].Cells[columnIndex];
        }

        private void OnViewCellValueChanged(object sender, DataGridViewCellEventArgs e)
        {
            if (syncing || e.RowIndex < 0 || e.ColumnIndex < 0 || ShowsNullTextOnly(e.RowIndex, e.ColumnIndex))
                return;
            if (e.RowIndex < DataRows.Count)
            {
                ReadViewValue(e.RowIndex, e.ColumnIndex);
                return;
            }
            // The insertion row's view becomes the new data row's, and a new insertion row follows.
            adopting = true;
            try
            {
                DataRows.AddNew();
            }
            finally
            {
                adopting = false;
            }
            Quietly(() =>
            {
                view.Rows[e.RowIndex].HeaderCell.Value = null;
                view.Rows[view.Rows.Add()].HeaderCell.Value = "*";
            });
            // The cell the user changed holds its value before the row's first change event.
            ReadViewValue(e.RowIndex, e.ColumnIndex);
            for (int column = 0; column < view.Columns.Count; column++)
                if (column != e.ColumnIndex && !ShowsNullTextOnly(e.RowIndex, column))
                    ReadViewValue(e.RowIndex, column);
        }

        /// <summary>
        /// A drop-down cell left as it was writes back the NullText it showed; the cell only showed
        /// it, so it holds no value, and the view keeps none.
        /// </summary>
        private bool ShowsNullTextOnly(int rowIndex, int columnIndex)
        {
            DataGridViewCell cellView = view.Rows[rowIndex].Cells[columnIndex];
            if (cellView.Value == null || !Equals(cellView.Value, Columns[columnIndex].NullText) || rowIndex < DataRows.Count && DataRows[rowIndex].Cells[columnIndex].Value != null)
                return false;
            Quietly(() => cellView.Value = null);
            return true;
        }

        private void ReadViewValue(int rowIndex, int columnIndex)
        {
            object value = view.Rows[rowIndex].Cells[columnIndex].Value;
            DataRows[rowIndex].Cells[columnIndex].SetFromView(value is DBNull ? null : value);
        }

        /// <summary>An empty cell shows its column's NullText.</summary>
        private void OnViewCellFormatting(object sender, DataGridViewCellFormattingEventArgs e)
        {
            if ((e.Value == null || e.Value is DBNull) && e.ColumnIndex >= 0 && e.ColumnIndex < Columns.Count && Columns[e.ColumnIndex].NullText != null)
            {
                e.Value = Columns[e.ColumnIndex].NullText;
                e.FormattingApplied = true;
            }
        }

        private void OnViewDataError(object sender, DataGridViewDataErrorEventArgs e)
        {
            e.ThrowException = false;
            if ((e.Context & DataGridViewDataErrorContexts.Parsing) != 0)
                MessageBox.Show(this, e.Exception.Message, view.Columns[e.ColumnIndex].HeaderText);
        }

        private void ReadSelection()
        {
            var selected = new HashSet<int>();
            foreach (DataGridViewCell cell in view.SelectedCells)
                selected.Add(cell.RowIndex);
            foreach (DataGridViewRow row in view.SelectedRows)
                selected.Add(row.Index);
            for (int i = 0; i < DataRows.Count; i++)
                DataRows[i].Selected = selected.Contains(i);
        }

        private void WriteSelection()
        {
            Quietly(() =>
            {
                view.ClearSelection();
                for (int i = 0; i < DataRows.Count && i < view.Rows.Count; i++)
                    if (DataRows[i].Selected)
                        view.Rows[i].Selected = true;
            });
        }

        /// <summary>
        /// Mono's DataGridView keeps its first shown column when columns are narrowed or replaced,
        /// and the bounds of its cell editor when widths change: the current cell moves to the
        /// first column, which scrolls back to the start, and returns.
        /// </summary>
        private void ScrollHome()
        {
            DataGridViewCell cell = view.CurrentCell;
            DataGridViewColumn first = view.Columns.Cast<DataGridViewColumn>().Where(column => column.Visible).OrderBy(column => column.DisplayIndex).FirstOrDefault();
            if (cell == null || first == null || !cell.Visible)
                return;
            bool editing = view.IsCurrentCellInEditMode;
            if (!view.EndEdit())
                return;
            view.CurrentCell = view.Rows[cell.RowIndex].Cells[first.Index];
            view.CurrentCell = cell;
            if (editing && !view.IsCurrentCellInEditMode)
                view.BeginEdit(false);
        }

        /// <summary>Changes made here in code are not read back as the user's.</summary>
        private void Quietly(Action action)
        {
            bool was = syncing;
            syncing = true;
            try
            {
                action();
            }
            finally
            {
                syncing = was;
            }
        }
    }
}

// Stand-in for the Xceed Grid for .NET rows, cells and columns this program uses. They hold the
// grid's data; the GridControl they belong to shows them and feeds the user's edits back.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Forms;
using Xceed.Grid.Editors;

namespace Xceed.Grid
{
    public class Row
    {
        internal GridControl Grid;
        internal bool Selected;

        public int Height { get; set; }
        public bool IsSelected => Selected;

        public void Remove()
        {
            if (this is DataRow row)
                Grid?.DataRows.Remove(row);
        }
    }

    public class CellRow : Row
    {
        public CellRow()
        {
            Cells = new CellList(this);
        }

        public CellList Cells { get; }
        public bool IsBeingEdited => Grid != null && Grid.IsEditing(this);
        public event EventHandler CellValueChanged;

        /// <summary>
        /// BeginEdit does nothing in this stub, unlike Xceed Grid, where it puts the row into edit
        /// mode. Here editing starts only through Cell.EnterEdit.
        /// </summary>
        public void BeginEdit() { }

        /// <summary>Commits what the user is typing into this row.</summary>
        public void EndEdit()
        {
            if (IsBeingEdited)
                Grid.CommitEdit();
        }

        /// <summary>A data row raises the grid's template handlers as well as its own.</summary>
        internal void OnCellValueChanged(Cell cell)
        {
            CellValueChanged?.Invoke(cell, EventArgs.Empty);
            DataRow template = Grid?.DataRowTemplate;
            if (this is DataRow && template != null && template != this)
                template.CellValueChanged?.Invoke(cell, EventArgs.Empty);
        }
    }

    public class DataRow : CellRow, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
    }

    /// <summary>In the grid's footer it lets the user add rows.</summary>
    public class InsertionRow : CellRow { }

    public class ColumnManagerRow : Row, ISupportInitialize
    {
        public void BeginInit() { }
        public void EndInit() { }
    }

    public class RowList : Collection<Row>
    {
        private readonly GridControl grid;

        internal RowList(GridControl grid)
        {
            this.grid = grid;
        }

        protected override void InsertItem(int index, Row item)
        {
            base.InsertItem(index, item);
            item.Grid = grid;
            grid.ShowInsertionRow();
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            grid.ShowInsertionRow();
        }
    }

    public class CellList
    {
        private readonly CellRow row;
        private readonly Dictionary<Column, Cell> cells = new Dictionary<Column, Cell>();

        internal CellList(CellRow row)
        {
            this.row = row;
        }

        public int Count => row.Grid?.Columns.Count ?? 0;
        public Cell this[int index] => Get(row.Grid.Columns[index]);
        public Cell this[string fieldName] => Get(row.Grid.Columns[fieldName] ?? throw new ArgumentException("No column named '" + fieldName + "'."));

        private Cell Get(Column column)
        {
            if (!cells.TryGetValue(column, out Cell cell))
                cells[column] = cell = new Cell(row, column);
            return cell;
        }
    }

    public class Cell
    {
        private object value;
        private bool readOnly;
        internal readonly CellRow Row;

        internal Cell(CellRow row, Column column)
        {
            Row = row;
            ParentColumn = column;
        }

        public Column ParentColumn { get; }
        public string NullText => ParentColumn.NullText;
        public bool IsReadOnlyAmbient => readOnly || ParentColumn.ReadOnly;

        public object Value
        {
            get { return value; }
            set
            {
                if (Equals(this.value, value))
                    return;
                this.value = value;
                Row.Grid?.ShowValue(this);
                Row.OnCellValueChanged(this);
            }
        }

        public bool ReadOnly
        {
            get { return readOnly; }
            set { readOnly = value; Row.Grid?.ShowValue(this); }
        }

        /// <summary>A value the user entered: the grid already shows it.</summary>
        internal void SetFromView(object newValue)
        {
            if (Equals(value, newValue))
                return;
            value = newValue;
            Row.OnCellValueChanged(this);
        }

        public void EnterEdit()
        {
            Row.Grid?.EnterEdit(this);
        }
    }

    public class Column
    {
        private int width = 100, visibleIndex = -1;
        private bool visible = true, readOnly;
        private string nullText;
        private ComboBoxEditor cellEditorManager;
        internal GridControl Grid;
        internal DataGridViewColumn View;

        public Column(string fieldName, Type dataType)
        {
            Title = fieldName;
            DataType = dataType;
        }

        public string Title { get; }
        internal Type DataType { get; }
        public int Index => Grid == null ? -1 : Grid.Columns.IndexOf(this);
        public event EventHandler WidthChanged;

        public int Width
        {
            get { return width; }
            set { width = value; Grid?.ShowColumn(this); WidthChanged?.Invoke(this, EventArgs.Empty); }
        }

        public bool Visible
        {
            get { return visible; }
            set { visible = value; Grid?.ShowColumn(this); }
        }

        public bool ReadOnly
        {
            get { return readOnly; }
            set { readOnly = value; Grid?.ShowColumn(this); }
        }

        public string NullText
        {
            get { return nullText; }
            set { nullText = value; Grid?.ShowColumn(this); }
        }

        public int VisibleIndex
        {
            get { return View?.DisplayIndex ?? visibleIndex; }
            set { visibleIndex = value; Grid?.ShowColumn(this, true); }
        }

        /// <summary>A combo box editor makes the column's cells drop-down lists of its items.</summary>
        public ComboBoxEditor CellEditorManager
        {
            get { return cellEditorManager; }
            set { cellEditorManager = value; Grid?.ReplaceColumnView(this); }
        }

        internal void SetWidthFromView(int newWidth)
        {
            width = newWidth;
            WidthChanged?.Invoke(this, EventArgs.Empty);
        }

        internal int RequestedVisibleIndex => visibleIndex;
    }

    public class ColumnList : Collection<Column>
    {
        private readonly GridControl grid;

        internal ColumnList(GridControl grid)
        {
            this.grid = grid;
        }

        public Column this[string fieldName] => this.FirstOrDefault(column => column.Title == fieldName);

        protected override void InsertItem(int index, Column item)
        {
            base.InsertItem(index, item);
            item.Grid = grid;
            grid.AddColumnView(item);
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            grid.ClearColumnViews();
        }
    }

    public class SelectedRowList : Collection<DataRow>
    {
        internal SelectedRowList(IList<DataRow> rows) : base(rows) { }
    }
}

namespace Xceed.Grid.Collections
{
    public class DataRowList : Collection<DataRow>
    {
        private readonly GridControl grid;

        internal DataRowList(GridControl grid)
        {
            this.grid = grid;
        }

        /// <summary>Adds an empty row at the end, as the last of DataRows.</summary>
        public DataRow AddNew()
        {
            var row = new DataRow();
            Add(row);
            grid.OnInitializingNewDataRow();
            return row;
        }

        protected override void InsertItem(int index, DataRow item)
        {
            base.InsertItem(index, item);
            item.Grid = grid;
            grid.AddRowView();
        }

        protected override void RemoveItem(int index)
        {
            DataRow row = this[index];
            base.RemoveItem(index);
            grid.RemoveRowView(index, row);
        }

        protected override void ClearItems()
        {
            base.ClearItems();
            grid.ClearRowViews();
        }
    }
}

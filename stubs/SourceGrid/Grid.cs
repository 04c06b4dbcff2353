// Stand-in for the SourceGrid grid control (SourceGrid 4, with its DevAge helpers): a WinForms
// control holding cells by row and column, with the members the forms call. It paints each cell's
// text in a plain grid and places linked controls over their cells.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace SourceGrid
{
    /// <summary>
    /// This stub keeps only the last clicked cell as its selection, has no scrolling, and draws
    /// every cell with the same plain borders and text. SourceGrid's grid, by contrast, scrolls,
    /// and it draws each cell through that cell's view.
    /// </summary>
    public enum CellOptimizeMode { None, ForRows, ForColumns }
    public enum GridSelectionMode { Cell, Row, Column }
    public enum AutoSizeMode { None, EnableAutoSize, EnableStretch, Default, MinimumSize }

    public struct Position
    {
        public Position(int row, int column) { Row = row; Column = column; }
        public int Row { get; }
        public int Column { get; }
    }

    /// <summary>The context a controller event gets: the cell it happened on.</summary>
    public class CellContext
    {
        public CellContext(Grid grid, Position position, Cells.ICell cell) { Grid = grid; Position = position; Cell = cell; }
        public Grid Grid { get; }
        public Position Position { get; }
        public Cells.ICell Cell { get; }
    }

    public class RowInfo
    {
        internal RowInfo(int index) { Index = index; }
        public int Index { get; internal set; }
        public int Height { get; set; } = 20;
    }

    public class ColumnInfo
    {
        internal ColumnInfo(int index) { Index = index; }
        public int Index { get; internal set; }
        public int Width { get; set; } = 80;
        public AutoSizeMode AutoSizeMode { get; set; } = AutoSizeMode.Default;
    }

    /// <summary>The rows of a grid: inserting or removing one moves the cells below it.</summary>
    public class RowInfoCollection
    {
        readonly Grid m_grid;
        internal readonly List<RowInfo> Items = new List<RowInfo>();
        internal RowInfoCollection(Grid grid) { m_grid = grid; }
        public int Count => Items.Count;
        public RowInfo this[int index] => Items[index];
        public void Insert(int index) { Items.Insert(index, new RowInfo(index)); m_grid.ShiftRows(index, 1); Renumber(); }
        public void Remove(int index) { RemoveRange(index, 1); }
        public void RemoveRange(int startIndex, int count)
        {
            for (int r = startIndex; r < startIndex + count; r++)
                for (int c = 0; c < m_grid.ColumnsCount; c++) m_grid.RemoveCell(r, c);
            Items.RemoveRange(startIndex, count);
            m_grid.ShiftRows(startIndex + count, -count);
            Renumber();
        }
        internal void Renumber() { for (int i = 0; i < Items.Count; i++) Items[i].Index = i; m_grid.Invalidate(); }
    }

    public class ColumnInfoCollection
    {
        readonly Grid m_grid;
        internal readonly List<ColumnInfo> Items = new List<ColumnInfo>();
        internal ColumnInfoCollection(Grid grid) { m_grid = grid; }
        public int Count => Items.Count;
        public ColumnInfo this[int index] => Items[index];
        /// <summary>Widens the columns that may stretch so that all fill the grid's width.</summary>
        public void StretchToFit()
        {
            int total = 0;
            foreach (ColumnInfo c in Items) total += c.Width;
            var stretch = Items.FindAll(c => c.AutoSizeMode != AutoSizeMode.MinimumSize && c.AutoSizeMode != AutoSizeMode.None);
            int extra = m_grid.ClientSize.Width - total;
            if (extra <= 0 || stretch.Count == 0) return;
            foreach (ColumnInfo c in stretch) c.Width += extra / stretch.Count;
            m_grid.Invalidate();
        }
    }

    /// <summary>A selection: rows or columns chosen by clicking, as the selection mode says.</summary>
    public class Selection
    {
        readonly Grid m_grid;
        internal Selection(Grid grid) { m_grid = grid; }
        internal Position? Focus;
        public bool IsSelectedRow(int row) => Focus.HasValue && m_grid.SelectionMode != GridSelectionMode.Column && Focus.Value.Row == row;
    }

    /// <summary>A control placed over a cell.</summary>
    public class LinkedControlValue
    {
        public LinkedControlValue(Control control, Position position) { Control = control; Position = position; }
        public Control Control { get; }
        public Position Position { get; set; }
    }

    public class LinkedControlsList : List<LinkedControlValue>
    {
        readonly Grid m_grid;
        internal LinkedControlsList(Grid grid) { m_grid = grid; }
        public new void Add(LinkedControlValue item) { base.Add(item); m_grid.Controls.Add(item.Control); m_grid.PlaceLinkedControls(); }
    }

    /// <summary>The grid control: cells by position, rows, columns, selection, linked controls.</summary>
    public class Grid : Control
    {
        readonly Dictionary<long, Cells.ICell> m_cells = new Dictionary<long, Cells.ICell>();

        public Grid()
        {
            Rows = new RowInfoCollection(this);
            Columns = new ColumnInfoCollection(this);
            Selection = new Selection(this);
            LinkedControls = new LinkedControlsList(this);
            BackColor = SystemColors.Window;
            DoubleBuffered = true;
        }

        public RowInfoCollection Rows { get; }
        public ColumnInfoCollection Columns { get; }
        public Selection Selection { get; }
        public LinkedControlsList LinkedControls { get; }
        public BorderStyle BorderStyle { get; set; }
        public CellOptimizeMode OptimizeMode { get; set; }
        public GridSelectionMode SelectionMode { get; set; } = GridSelectionMode.Cell;
        public string ToolTipText { get; set; } = "";
        public int FixedColumns { get; set; }
        public bool AutoStretchColumnsToFitWidth { get; set; }

        public int RowsCount
        {
            get => Rows.Count;
            set
            {
                while (Rows.Items.Count > value) Rows.RemoveRange(Rows.Items.Count - 1, 1);
                while (Rows.Items.Count < value) Rows.Items.Add(new RowInfo(Rows.Items.Count));
                Invalidate();
            }
        }

        public int ColumnsCount
        {
            get => Columns.Count;
            set
            {
                while (Columns.Items.Count > value)
                {
                    for (int r = 0; r < RowsCount; r++) RemoveCell(r, Columns.Items.Count - 1);
                    Columns.Items.RemoveAt(Columns.Items.Count - 1);
                }
                while (Columns.Items.Count < value) Columns.Items.Add(new ColumnInfo(Columns.Items.Count));
                Invalidate();
            }
        }

        public void Redim(int rowsCount, int columnsCount) { RowsCount = rowsCount; ColumnsCount = columnsCount; }

        static long Key(int row, int column) => ((long)row << 32) | (uint)column;

        /// <summary>The cell at a row and column; setting one places it there.</summary>
        public Cells.ICell this[int row, int column]
        {
            get { m_cells.TryGetValue(Key(row, column), out Cells.ICell c); return c; }
            set
            {
                if (value == null) { RemoveCell(row, column); return; }
                if (row >= RowsCount) RowsCount = row + 1;
                if (column >= ColumnsCount) ColumnsCount = column + 1;
                value.Bind(this, Rows[row], Columns[column]);
                m_cells[Key(row, column)] = value;
                Invalidate();
            }
        }

        internal void RemoveCell(int row, int column) => m_cells.Remove(Key(row, column));

        internal void ShiftRows(int fromRow, int delta)
        {
            var moved = new List<KeyValuePair<long, Cells.ICell>>();
            foreach (var kv in m_cells) if ((int)(kv.Key >> 32) >= fromRow) moved.Add(kv);
            foreach (var kv in moved) m_cells.Remove(kv.Key);
            foreach (var kv in moved) m_cells[Key((int)(kv.Key >> 32) + delta, (int)kv.Key)] = kv.Value;
            foreach (LinkedControlValue l in LinkedControls)
                if (l.Position.Row >= fromRow) l.Position = new Position(l.Position.Row + delta, l.Position.Column);
            PlaceLinkedControls();
        }

        /// <summary>Widens each column to its longest text.</summary>
        public void AutoSizeCells()
        {
            using (Graphics g = CreateGraphics())
                foreach (var kv in m_cells)
                {
                    ColumnInfo col = Columns[(int)kv.Key];
                    int w = (int)g.MeasureString(kv.Value.DisplayText, Font).Width + 8;
                    if (w > col.Width) col.Width = w;
                }
            Invalidate();
        }

        Rectangle CellBounds(int row, int column)
        {
            int x = 0, y = 0;
            for (int c = 0; c < column; c++) x += Columns[c].Width;
            for (int r = 0; r < row; r++) y += Rows[r].Height;
            return new Rectangle(x, y, Columns[column].Width, Rows[row].Height);
        }

        internal void PlaceLinkedControls()
        {
            foreach (LinkedControlValue l in LinkedControls)
                if (l.Position.Row < RowsCount && l.Position.Column < ColumnsCount) l.Control.Bounds = CellBounds(l.Position.Row, l.Position.Column);
        }

        /// <summary>
        /// Painting starts at the top-left corner and has no scroll offset, so cells past the
        /// control's size are never shown. SourceGrid's grid scrolls to them.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            for (int r = 0; r < RowsCount; r++)
                for (int c = 0; c < ColumnsCount; c++)
                {
                    Rectangle b = CellBounds(r, c);
                    Cells.ICell cell = this[r, c];
                    if (cell is Cells.ColumnHeader || cell is Cells.RowHeader) e.Graphics.FillRectangle(SystemBrushes.Control, b);
                    e.Graphics.DrawRectangle(SystemPens.ControlDark, b);
                    if (cell != null) TextRenderer.DrawText(e.Graphics, cell.DisplayText, Font, b, ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.Left);
                }
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            for (int r = 0; r < RowsCount; r++)
                for (int c = 0; c < ColumnsCount; c++)
                {
                    if (!CellBounds(r, c).Contains(e.Location)) continue;
                    Selection.Focus = new Position(r, c);
                    Cells.ICell cell = this[r, c];
                    if (cell is Cells.CheckBox cb) cb.Value = !(cb.Value is bool v && v);
                    cell?.Controller?.OnClick(new CellContext(this, new Position(r, c), cell));
                    Invalidate();
                    return;
                }
        }
    }
}

namespace SourceGrid.Cells
{
    public interface ICell
    {
        object Value { get; set; }
        string DisplayText { get; }
        Editors.EditorBase Editor { get; set; }
        Views.Cell View { get; set; }
        Controllers.Button Controller { get; set; }
        RowInfo Row { get; }
        ColumnInfo Column { get; }
        void Bind(Grid grid, RowInfo row, ColumnInfo column);
    }

    /// <summary>A cell: a value, shown as text, with an optional editor, view and controller.</summary>
    public class Cell : ICell
    {
        Grid m_grid;
        public Cell() { }
        public Cell(object value) { Value = value; }
        public Cell(object value, Type type) { Value = value; ValueType = type; }
        public Cell(object value, Editors.EditorBase editor) { Value = value; Editor = editor; }

        public object Value { get; set; }
        public Type ValueType { get; }
        public virtual string DisplayText => Convert.ToString(Value);
        public Editors.EditorBase Editor { get; set; }
        public Views.Cell View { get; set; }
        public Controllers.Button Controller { get; set; }
        public RowInfo Row { get; private set; }
        public ColumnInfo Column { get; private set; }
        public Grid Grid => m_grid;
        public void Bind(Grid grid, RowInfo row, ColumnInfo column) { m_grid = grid; Row = row; Column = column; }
    }

    public class ColumnHeader : Cell { public ColumnHeader(object value) : base(value) { } }
    public class RowHeader : Cell { public RowHeader(object value) : base(value) { } }
    public class Button : Cell { public Button(object value) : base(value) { } }

    public class CheckBox : Cell
    {
        public CheckBox(string caption, bool checkValue) : base(checkValue) { Caption = caption; }
        public string Caption { get; set; }
        public override string DisplayText => (Value is bool b && b) ? "[x]" : "[ ]";
    }
}

namespace SourceGrid.Cells.Editors
{
    /// <summary>
    /// In this stub an editor is only held by its cell: no click or key starts it, and Changed is
    /// never raised. In SourceGrid, the editor is what lets the user change the cell's value.
    /// </summary>
    public class EditorBase
    {
        public EditorBase(Type valueType) { ValueType = valueType; }
        public Type ValueType { get; }
        public event EventHandler Changed;
    }

    /// <summary>A drop-down list of values.</summary>
    public class ComboBox : EditorBase
    {
        public ComboBox(Type valueType, System.Collections.ICollection standardValues, bool standardValuesExclusive) : base(valueType)
        {
            StandardValues = standardValues;
            StandardValuesExclusive = standardValuesExclusive;
        }
        public System.Collections.ICollection StandardValues { get; }
        public bool StandardValuesExclusive { get; }
    }

    /// <summary>A text box that accepts numbers of its value type.</summary>
    public class TextBoxNumeric : EditorBase
    {
        public TextBoxNumeric(Type valueType) : base(valueType) { }
        public event KeyPressEventHandler KeyPress;
    }
}

namespace SourceGrid.Cells.Views
{
    /// <summary>How a cell looks.</summary>
    public class Cell
    {
        /// <summary>
        /// OnPaint never reads a cell's View, so these colours change nothing on screen. SourceGrid
        /// draws each cell with its view's colours.
        /// </summary>
        public Color BackColor { get; set; }
        public Color ForeColor { get; set; }
    }
}

namespace SourceGrid.Cells.Controllers
{
    /// <summary>A controller that makes a cell act as a button: clicking it raises Executed with
    /// the cell's context as sender.</summary>
    public class Button
    {
        public event EventHandler Executed;
        public void OnClick(CellContext context) => Executed?.Invoke(context, EventArgs.Empty);
    }
}

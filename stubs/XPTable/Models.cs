// Stand-in for XPTable (XPTable.Models), the outside WinForms table control library: columns, a column
// model, rows of cells, a table model and the Table control that draws them and reports cell double-clicks.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using XPTable.Editors;
using XPTable.Events;

namespace XPTable.Models
{
    public enum ColumnAlignment { Left, Center, Right }

    public class Column : Component
    {
        private int _width = 75;
        private bool _visible = true;
        public string Text { get; set; } = string.Empty;
        public int Width { get => _width; set { _width = value; ColumnModel?.Table?.Invalidate(); } }
        public bool Visible { get => _visible; set { _visible = value; ColumnModel?.Table?.Invalidate(); } }
        public bool Editable { get; set; } = true;
        public bool Sortable { get; set; } = true;
        public bool NoWrap { get; set; }
        public ColumnAlignment Alignment { get; set; }
        public string ToolTipText { get; set; }
        public ColumnModel ColumnModel { get; internal set; }
    }

    public class TextColumn : Column { }
    public class NumberColumn : Column { }
    public class ImageColumn : Column { }
    public class ProgressBarColumn : Column { }

    public class ColumnCollection : Collection<Column>
    {
        private readonly ColumnModel _owner;
        internal ColumnCollection(ColumnModel owner) { _owner = owner; }
        public void AddRange(Column[] columns) { foreach (Column c in columns) Add(c); }
        protected override void InsertItem(int index, Column item)
        {
            base.InsertItem(index, item);
            item.ColumnModel = _owner;
            _owner.Table?.Invalidate();
        }
    }

    public class ColumnModel : Component
    {
        public ColumnModel() { Columns = new ColumnCollection(this); }
        public ColumnCollection Columns { get; }
        public int HeaderHeight { get; set; } = 20;
        public Table Table { get; internal set; }
    }

    public class Cell : IDisposable
    {
        private string _text = string.Empty;
        private object _data;
        private Image _image;
        public Cell() { }
        public Cell(string text) { _text = text; }
        public Cell(object data) { _data = data; }
        public Cell(string text, Image image) { _text = text; _image = image; }

        /// <summary>Shown text; a cell with Data and no Text shows the Data.</summary>
        public string Text { get => _text; set { _text = value; Changed(); } }
        public object Data { get => _data; set { _data = value; Changed(); } }
        public Image Image { get => _image; set { _image = value; Changed(); } }
        public string ToolTipText { get; set; }
        public Row Row { get; internal set; }
        public int Index => Row == null ? -1 : Row.Cells.IndexOf(this);

        private void Changed() { Row?.TableModel?.Table?.InvalidateAsync(); }

        public void Dispose() { Row = null; }
    }

    public class CellCollection : Collection<Cell>
    {
        private readonly Row _owner;
        internal CellCollection(Row owner) { _owner = owner; }
        public void AddRange(Cell[] cells) { foreach (Cell c in cells) Add(c); }
        protected override void InsertItem(int index, Cell item)
        {
            base.InsertItem(index, item);
            item.Row = _owner;
        }
    }

    public class Row
    {
        public Row() { Cells = new CellCollection(this); }
        public CellCollection Cells { get; }
        public TableModel TableModel { get; internal set; }
        public int Index => TableModel == null ? -1 : TableModel.Rows.IndexOf(this);
    }

    public class RowCollection : Collection<Row>
    {
        private readonly TableModel _owner;
        internal RowCollection(TableModel owner) { _owner = owner; }
        public void AddRange(Row[] rows) { foreach (Row r in rows) Add(r); }
        protected override void InsertItem(int index, Row item)
        {
            base.InsertItem(index, item);
            item.TableModel = _owner;
            _owner.Table?.InvalidateAsync();
        }
        protected override void RemoveItem(int index)
        {
            this[index].TableModel = null;
            base.RemoveItem(index);
            _owner.Table?.InvalidateAsync();
        }
        protected override void ClearItems()
        {
            foreach (Row r in this) r.TableModel = null;
            base.ClearItems();
            _owner.Table?.InvalidateAsync();
        }
    }

    public class TableModel : Component
    {
        public TableModel() { Rows = new RowCollection(this); }
        public RowCollection Rows { get; }
        public int RowHeight { get; set; } = 20;
        public Table Table { get; internal set; }
    }

    /// <summary>
    /// The table control: draws the header of the visible columns and one line per row (text, number,
    /// image or progress bar by the column's kind), shows cell tool tips, selects rows on click and raises
    /// CellDoubleClick with the cell under the mouse.
    /// </summary>
    public class Table : Control, ISupportInitialize
    {
        private ColumnModel _columnModel;
        private TableModel _tableModel;
        private string _noItemsText = string.Empty;
        private readonly ToolTip _toolTip = new ToolTip();
        private Cell _tipCell;
        private int _selectedRow = -1;

        public Table()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint | ControlStyles.ResizeRedraw, true);
            BackColor = SystemColors.Window;
        }

        public ColumnModel ColumnModel
        {
            get => _columnModel;
            set { _columnModel = value; if (value != null) value.Table = this; Invalidate(); }
        }

        public TableModel TableModel
        {
            get => _tableModel;
            set { _tableModel = value; if (value != null) value.Table = this; Invalidate(); }
        }

        public bool ColumnResizing { get; set; } = true;
        public bool EnableToolTips { get; set; }
        public bool FullRowSelect { get; set; }
        public bool MultiSelect { get; set; }
        public ColumnHeaderStyle HeaderStyle { get; set; } = ColumnHeaderStyle.Clickable;
        public string NoItemsText { get => _noItemsText; set { _noItemsText = value; Invalidate(); } }
        public int ToolTipAutoPopDelay { get => _toolTip.AutoPopDelay; set => _toolTip.AutoPopDelay = value; }
        public Font HeaderFont { get; set; }
        public EditStartAction EditStartAction { get; set; }
        public Keys CustomEditKey { get; set; }

        public event CellMouseEventHandler CellDoubleClick;

        public void BeginInit() { }
        public void EndInit() { Invalidate(); }

        internal void InvalidateAsync()
        {
            if (IsDisposed) return;
            if (InvokeRequired) { if (IsHandleCreated) BeginInvoke((MethodInvoker)Invalidate); }
            else Invalidate();
        }

        private int HeaderHeight => HeaderStyle == ColumnHeaderStyle.None || _columnModel == null ? 0 : _columnModel.HeaderHeight;
        private int RowHeight => _tableModel == null ? 20 : _tableModel.RowHeight;

        /// <summary>The cell at a point of the control, or null.</summary>
        public Cell CellAt(Point p)
        {
            if (_columnModel == null || _tableModel == null || p.Y < HeaderHeight) return null;
            int row = (p.Y - HeaderHeight) / RowHeight;
            if (row < 0 || row >= _tableModel.Rows.Count) return null;
            int x = 0;
            for (int i = 0; i < _columnModel.Columns.Count; i++)
            {
                Column c = _columnModel.Columns[i];
                if (!c.Visible) continue;
                if (p.X >= x && p.X < x + c.Width)
                {
                    Row r = _tableModel.Rows[row];
                    return i < r.Cells.Count ? r.Cells[i] : null;
                }
                x += c.Width;
            }
            return null;
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            Cell cell = CellAt(e.Location);
            _selectedRow = cell?.Row?.Index ?? -1;
            Invalidate();
        }

        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            Cell cell = CellAt(e.Location);
            if (cell != null)
                CellDoubleClick?.Invoke(this, new CellMouseEventArgs(cell, cell.Row.Index, cell.Index, e));
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            if (!EnableToolTips) return;
            Cell cell = CellAt(e.Location);
            if (!ReferenceEquals(cell, _tipCell))
            {
                _tipCell = cell;
                _toolTip.SetToolTip(this, cell?.ToolTipText ?? string.Empty);
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            if (_columnModel == null) return;
            int header = HeaderHeight;
            int x = 0;
            Font headerFont = HeaderFont ?? Font;
            foreach (Column c in _columnModel.Columns)
            {
                if (!c.Visible || header == 0) continue;
                Rectangle r = new Rectangle(x, 0, c.Width, header);
                g.FillRectangle(SystemBrushes.Control, r);
                g.DrawRectangle(SystemPens.ControlDark, r.X, r.Y, r.Width - 1, r.Height - 1);
                TextRenderer.DrawText(g, c.Text, headerFont, r, ForeColor, TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis);
                x += c.Width;
            }
            if (_tableModel == null || _tableModel.Rows.Count == 0)
            {
                TextRenderer.DrawText(g, NoItemsText, Font, new Rectangle(0, header, Width, Height - header), SystemColors.GrayText,
                    TextFormatFlags.HorizontalCenter | TextFormatFlags.Top);
                return;
            }
            int rowHeight = RowHeight;
            for (int ri = 0; ri < _tableModel.Rows.Count; ri++)
            {
                Row row = _tableModel.Rows[ri];
                int y = header + ri * rowHeight;
                if (y > Height) break;
                bool selected = ri == _selectedRow;
                if (selected)
                    g.FillRectangle(SystemBrushes.Highlight, 0, y, Width, rowHeight);
                x = 0;
                for (int ci = 0; ci < _columnModel.Columns.Count; ci++)
                {
                    Column c = _columnModel.Columns[ci];
                    if (!c.Visible) continue;
                    Rectangle r = new Rectangle(x, y, c.Width, rowHeight);
                    x += c.Width;
                    if (ci >= row.Cells.Count) continue;
                    Cell cell = row.Cells[ci];
                    if (c is ProgressBarColumn)
                    {
                        int value = 0;
                        if (cell.Data != null) int.TryParse(cell.Data.ToString(), out value);
                        value = Math.Max(0, Math.Min(100, value));
                        Rectangle bar = Rectangle.Inflate(r, -2, -3);
                        g.DrawRectangle(SystemPens.ControlDark, bar);
                        g.FillRectangle(Brushes.LimeGreen, bar.X + 1, bar.Y + 1, (bar.Width - 1) * value / 100, bar.Height - 1);
                        TextRenderer.DrawText(g, value + "%", Font, bar, ForeColor, TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter);
                        continue;
                    }
                    if (cell.Image != null)
                        g.DrawImage(cell.Image, r.X + (r.Width - cell.Image.Width) / 2, r.Y + (r.Height - cell.Image.Height) / 2);
                    string text = !string.IsNullOrEmpty(cell.Text) ? cell.Text : cell.Data?.ToString();
                    if (!string.IsNullOrEmpty(text) && !(c is ImageColumn))
                    {
                        TextFormatFlags flags = TextFormatFlags.VerticalCenter | TextFormatFlags.EndEllipsis;
                        if (c.Alignment == ColumnAlignment.Center) flags |= TextFormatFlags.HorizontalCenter;
                        if (c.Alignment == ColumnAlignment.Right) flags |= TextFormatFlags.Right;
                        TextRenderer.DrawText(g, text, Font, r, selected ? SystemColors.HighlightText : ForeColor, flags);
                    }
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) _toolTip.Dispose();
            base.Dispose(disposing);
        }
    }
}

namespace XPTable.Events
{
    using XPTable.Models;

    public delegate void CellMouseEventHandler(object sender, CellMouseEventArgs e);

    public class CellMouseEventArgs : MouseEventArgs
    {
        public CellMouseEventArgs(Cell cell, int row, int column, MouseEventArgs e)
            : base(e.Button, e.Clicks, e.X, e.Y, e.Delta)
        {
            Cell = cell;
            Row = row;
            Column = column;
        }
        public Cell Cell { get; }
        public int Row { get; }
        public int Column { get; }
    }
}

namespace XPTable.Editors
{
    public enum EditStartAction { DoubleClick = 0, SingleClick = 1, F2KeyPress = 2, CustomKey = 3 }
}

// Stand-in for the ComponentOne C1.Win.C1FlexGrid (outside code that can't be had here): only the members this program calls, working over ADO.NET / WinForms.
// The grid's parts: enums, event arguments, styles, columns, rows, tree nodes and their collections. Row 0 and column 0 are the fixed
// (header) row and column; a cell of row 0 is its column's caption.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
    /// <summary>
    /// Only the flags this program uses are declared. The library's enum also has AsDisplayed (4)
    /// and IgnoreCase (8).
    /// </summary>
    [Flags] public enum SortFlags { None = 0, Ascending = 1, Descending = 2, UseColSort = 16 }
    public enum CheckEnum { None, Checked, Unchecked }
    public enum GlyphEnum { Ascending, Descending }
    public enum TextAlignEnum { LeftTop, LeftCenter, LeftBottom, CenterTop, CenterCenter, CenterBottom, RightTop, RightCenter, RightBottom }
    public enum ImageAlignEnum { LeftTop, LeftCenter, LeftBottom, CenterTop, CenterCenter, CenterBottom, RightTop, RightCenter, RightBottom }
    public enum BorderDirEnum { Both, Horizontal, Vertical }
    public enum SelectionModeEnum { Default, Row, ListBox }
    public enum HighLightEnum { Never, Always, WithFocus }
    public enum FocusRectEnum { None, Light }
    public enum DrawModeEnum { Normal, OwnerDraw }
    public enum AllowSortingEnum { None, SingleColumn, MultiColumn }

    public delegate void RowColEventHandler(object sender, RowColEventArgs e);
    public delegate void SortColEventHandler(object sender, SortColEventArgs e);
    public delegate void BeforeMouseDownEventHandler(object sender, BeforeMouseDownEventArgs e);
    public delegate void OwnerDrawCellEventHandler(object sender, OwnerDrawCellEventArgs e);

    public class RowColEventArgs : EventArgs
    {
        public RowColEventArgs(int row, int col) { Row = row; Col = col; }
        public int Row { get; private set; }
        public int Col { get; private set; }
    }
    public class SortColEventArgs : EventArgs
    {
        public SortColEventArgs(int col, SortFlags order) { Col = col; Order = order; }
        public int Col { get; private set; }
        public SortFlags Order { get; set; }
    }
    public class BeforeMouseDownEventArgs : EventArgs
    {
        /// <summary>
        /// Only the mouse button is carried here. The library's arguments also give the pointer
        /// position and a Cancel flag that stops the grid from handling the press.
        /// </summary>
        public BeforeMouseDownEventArgs(MouseButtons button) { Button = button; }
        public MouseButtons Button { get; private set; }
    }
    /// <summary>Lets the handler change the text and image a cell is drawn with.</summary>
    public class OwnerDrawCellEventArgs : EventArgs
    {
        internal OwnerDrawCellEventArgs(int row, int col, string text, Image image) { Row = row; Col = col; Text = text; Image = image; }
        public int Row { get; private set; }
        public int Col { get; private set; }
        public string Text { get; set; }
        public Image Image { get; set; }
    }
    public struct HitTestInfo
    {
        internal HitTestInfo(int row, int column) { Row = row; Column = column; }
        public int Row { get; private set; }
        public int Column { get; private set; }
    }
    /// <summary>One cell (as GetCellRange(row, col) hands it out): its own style.</summary>
    public struct CellRange
    {
        private readonly C1FlexGrid mGrid; private readonly int mRow, mCol;
        internal CellRange(C1FlexGrid grid, int row, int col) { mGrid = grid; mRow = row; mCol = col; }
        public CellStyle Style { get { return mGrid.CellAt(mRow, mCol, false)?.Style; } set { mGrid.CellAt(mRow, mCol, true).Style = value; mGrid.Invalidate(); } }
    }
    internal class Cell { public object Value; public Image Image; public CellStyle Style; }

    public class CellBorder
    {
        public Color Color { get; set; }
        public BorderDirEnum Direction { get; set; }
    }
    /// <summary>Named look of cells; what a style leaves unset comes from the Normal style (and the grid's font).</summary>
    public class CellStyle
    {
        private readonly CellStyleCollection mOwner;
        internal Font mFont; internal Color mBack, mFore; internal ImageAlignEnum? mImageAlign;
        internal CellStyle(CellStyleCollection owner, string name) { mOwner = owner; Name = name; Border = new CellBorder(); }
        public string Name { get; private set; }
        public CellBorder Border { get; private set; }
        public Font Font { get { return mFont ?? (this == mOwner.Normal ? mOwner.Grid.Font : mOwner.Normal.Font); } set { mFont = value; mOwner.Grid.Invalidate(); } }
        public Color BackColor { get { return !mBack.IsEmpty ? mBack : this == mOwner.Normal ? SystemColors.Window : mOwner.Normal.BackColor; } set { mBack = value; mOwner.Grid.Invalidate(); } }
        public Color ForeColor { get { return !mFore.IsEmpty ? mFore : this == mOwner.Normal ? SystemColors.WindowText : mOwner.Normal.ForeColor; } set { mFore = value; mOwner.Grid.Invalidate(); } }
        public ImageAlignEnum ImageAlign { get { return mImageAlign ?? ImageAlignEnum.LeftCenter; } set { mImageAlign = value; mOwner.Grid.Invalidate(); } }
        internal void CopyFrom(CellStyle s) { mFont = s.mFont; mBack = s.mBack; mFore = s.mFore; mImageAlign = s.mImageAlign; Border.Color = s.Border.Color; Border.Direction = s.Border.Direction; }
        /// <summary>One "Key:Value" of a StyleInfo entry; values that don't parse are left out.</summary>
        internal void Apply(string key, string value)
        {
            try
            {
                switch (key)
                {
                    case "Font": mFont = (Font)TypeDescriptor.GetConverter(typeof(Font)).ConvertFromInvariantString(value); break;
                    case "BackColor": mBack = (Color)TypeDescriptor.GetConverter(typeof(Color)).ConvertFromInvariantString(value); break;
                    case "ForeColor": mFore = (Color)TypeDescriptor.GetConverter(typeof(Color)).ConvertFromInvariantString(value); break;
                    case "ImageAlign": mImageAlign = (ImageAlignEnum)Enum.Parse(typeof(ImageAlignEnum), value); break;
                    case "Border": // Flat,1,ControlDark,Both
                        string[] p = value.Split(',');
                        Border.Color = (Color)TypeDescriptor.GetConverter(typeof(Color)).ConvertFromInvariantString(p[2]);
                        Border.Direction = (BorderDirEnum)Enum.Parse(typeof(BorderDirEnum), p[3]);
                        break;
                }
            }
            catch (Exception) { }
        }
    }
    public class CellStyleCollection
    {
        private readonly Dictionary<string, CellStyle> mStyles = new Dictionary<string, CellStyle>(StringComparer.Ordinal);
        internal readonly C1FlexGrid Grid;
        internal CellStyleCollection(C1FlexGrid grid)
        {
            Grid = grid;
            Normal = Add("Normal", null); Normal.mBack = SystemColors.Window; Normal.mFore = SystemColors.WindowText;
            Fixed = Add("Fixed", null); Fixed.mBack = SystemColors.Control; Fixed.mFore = SystemColors.ControlText;
            Highlight = Add("Highlight", null); Highlight.mBack = SystemColors.Highlight; Highlight.mFore = SystemColors.HighlightText;
        }
        /// <summary>
        /// This is internal here, while the library makes the Normal style public. Every other
        /// style falls back to it for a font, back colour or fore colour it leaves unset.
        /// </summary>
        internal CellStyle Normal { get; private set; }
        public CellStyle Fixed { get; private set; }
        public CellStyle Highlight { get; private set; }
        public CellStyle this[string name] { get { CellStyle s; return mStyles.TryGetValue(name, out s) ? s : null; } }
        public bool Contains(string name) { return mStyles.ContainsKey(name); }
        /// <summary>New style (replacing one of that name) with the settings of basedOn.</summary>
        public CellStyle Add(string name, CellStyle basedOn) { CellStyle s = new CellStyle(this, name); if (basedOn != null) s.CopyFrom(basedOn); mStyles[name] = s; return s; }
        public void Remove(string name) { mStyles.Remove(name); Grid.Invalidate(); }
    }

    public class Column
    {
        internal C1FlexGrid Grid; internal PropertyDescriptor Prop;
        private string mCaption = ""; private int mWidth = -1; private bool mVisible = true;
        public string Name { get; set; } = "";
        public string Caption { get { return mCaption; } set { mCaption = value ?? ""; Grid?.Invalidate(); } }
        public int Width { get { return mWidth; } set { mWidth = value; Grid?.Invalidate(); } }
        public bool Visible { get { return mVisible; } set { mVisible = value; Grid?.Invalidate(); } }
        public int Index { get { return Grid == null ? -1 : Grid.Cols.L.IndexOf(this); } }
        public bool AllowEditing { get; set; } = true;
        public bool AllowDragging { get; set; } = true;
        public bool AllowResizing { get; set; } = true;
        public bool AllowSorting { get; set; } = true;
        public TextAlignEnum TextAlign { get; set; } = TextAlignEnum.LeftCenter;
        public TextAlignEnum TextAlignFixed { get; set; } = TextAlignEnum.LeftCenter;
        public ImageAlignEnum ImageAlign { get; set; } = ImageAlignEnum.LeftCenter;
        public string Format { get; set; }
        public SortFlags Sort { get; set; }
        public Type DataType { get; set; }
        /// <summary>Moves the column (with its cells) to another position.</summary>
        public void Move(int index) { List<Column> l = Grid.Cols.L; l.Remove(this); l.Insert(Math.Max(0, Math.Min(index, l.Count)), this); Grid.Invalidate(); }
        /// <summary>One "Key:Value" of a ColumnInfo entry; values that don't parse are left out.</summary>
        internal void Apply(string key, string value)
        {
            try
            {
                string text = value.StartsWith("\"") ? value.Substring(1, value.Length - 2).Replace("\"\"", "\"") : value;
                switch (key)
                {
                    case "Name": Name = text; break;
                    case "Caption": mCaption = text; break;
                    case "Width": mWidth = int.Parse(value); break;
                    case "Visible": mVisible = bool.Parse(value); break;
                    case "AllowEditing": AllowEditing = bool.Parse(value); break;
                    case "AllowSorting": AllowSorting = bool.Parse(value); break;
                    case "AllowDragging": AllowDragging = bool.Parse(value); break;
                    case "AllowResizing": AllowResizing = bool.Parse(value); break;
                    case "DataType": DataType = Type.GetType(value, true); break;
                    case "Format": Format = text; break;
                    case "TextAlign": TextAlign = (TextAlignEnum)Enum.Parse(typeof(TextAlignEnum), value); break;
                    case "TextAlignFixed": TextAlignFixed = (TextAlignEnum)Enum.Parse(typeof(TextAlignEnum), value); break;
                    case "ImageAlign": ImageAlign = (ImageAlignEnum)Enum.Parse(typeof(ImageAlignEnum), value); break;
                }
            }
            catch (Exception) { }
        }
    }
    public class ColumnCollection : IEnumerable
    {
        internal readonly List<Column> L = new List<Column>();
        private readonly C1FlexGrid mGrid;
        internal ColumnCollection(C1FlexGrid grid) { mGrid = grid; }
        public int Count { get { return L.Count; } }
        public Column this[int index] { get { return L[index]; } }
        public Column this[string name] { get { int i = IndexOf(name); return i < 0 ? null : L[i]; } }
        public int IndexOf(string name) { return L.FindIndex(c => c.Name == name); }
        public IEnumerator GetEnumerator() { return L.GetEnumerator(); }
        internal Column Add(string name) { Column c = new Column { Grid = mGrid, Name = name }; L.Add(c); mGrid.Invalidate(); return c; }
        internal void SetCount(int count) { while (L.Count > count) { L[L.Count - 1].Grid = null; L.RemoveAt(L.Count - 1); } while (L.Count < count) Add(""); }
    }

    public class Row
    {
        internal C1FlexGrid Grid; internal int Idx = -1; internal object DataItem; internal bool IsNode, Sel; internal int Level; internal Image NodeImage;
        internal readonly Dictionary<Column, Cell> Cells = new Dictionary<Column, Cell>();
        private int mHeight = -1; private CellStyle mStyle; private Node mNode;
        public object UserData { get; set; }
        public int Index { get { return Grid == null ? -1 : Grid.Rows.IndexOf(this); } }
        public int Height { get { return mHeight; } set { mHeight = value; Grid?.Invalidate(); } }
        public CellStyle Style { get { return mStyle; } set { mStyle = value; Grid?.Invalidate(); } }
        public bool Selected { get { return Sel; } set { Sel = value; Grid?.Invalidate(); } }
        public Node Node { get { return IsNode ? (mNode ?? (mNode = new Node(this))) : null; } }
        public object this[int col] { get { return Grid[Index, col]; } set { Grid[Index, col] = value; } }
        public object this[string colName] { get { return Grid[Index, colName]; } set { Grid[Index, colName] = value; } }
    }
    public class RowCollection : IEnumerable
    {
        internal readonly List<Row> L = new List<Row>();
        private readonly C1FlexGrid mGrid; private bool mDirty; private int mDefaultSize = 17;
        internal RowCollection(C1FlexGrid grid) { mGrid = grid; Insert(0, new Row()); }
        public int Count
        {
            get { return L.Count; }
            set { if (value < L.Count) RemoveRange(value, L.Count - value); while (L.Count < value) Insert(L.Count, new Row()); }
        }
        public int DefaultSize { get { return mDefaultSize; } set { mDefaultSize = value; mGrid.Invalidate(); } }
        public Row this[int index] { get { return L[index]; } }
        public Row Add() { return Insert(L.Count, new Row()); }
        /// <summary>Inserts a tree node row at the given outline level.</summary>
        public Node InsertNode(int index, int level) { return Insert(index, new Row { IsNode = true, Level = level }).Node; }
        public void RemoveRange(int index, int count) { for (int i = index; i < index + count; i++) L[i].Grid = null; L.RemoveRange(index, count); Touch(); }
        public IEnumerator GetEnumerator() { return L.GetEnumerator(); }
        internal Row Insert(int index, Row row) { row.Grid = mGrid; L.Insert(index, row); Touch(); return row; }
        internal int IndexOf(Row row) { if (mDirty) { for (int i = 0; i < L.Count; i++) L[i].Idx = i; mDirty = false; } return row.Idx; }
        internal void Touch() { mDirty = true; mGrid.Invalidate(); }
    }
    /// <summary>A row seen as a tree node: its children are the rows below it down to the next node of the same or a higher level.</summary>
    public class Node
    {
        internal Node(Row row) { Row = row; }
        public Row Row { get; private set; }
        public Image Image { get { return Row.NodeImage; } set { Row.NodeImage = value; Row.Grid?.Invalidate(); } }
        public int Children { get { return Row.Grid.ChildBlocks(Row.Index, out _).Count; } }
        public void EnsureVisible() { Row.Grid.EnsureVisible(Row.Index); }
        public void Select() { Row.Grid.SelectRow(Row.Index); }
        /// <summary>Sorts the child nodes (each with its subtree) by the columns col1..col2.</summary>
        public void Sort(SortFlags order, int col1, int col2) { Row.Grid.SortNode(Row.Index, order, col1, col2); }
    }
    public class GridTree
    {
        private readonly C1FlexGrid mGrid; private int mColumn = -1;
        internal GridTree(C1FlexGrid grid) { mGrid = grid; }
        public int Column { get { return mColumn; } set { mColumn = value; mGrid.Invalidate(); } }
    }
    /// <summary>Sort arrows (drawn once).</summary>
    public class GridGlyphs
    {
        private readonly Dictionary<GlyphEnum, Image> mImages = new Dictionary<GlyphEnum, Image>();
        /// <summary>
        /// This indexer is read-only here, and each arrow is a 9×5 dim-gray triangle drawn on first
        /// use and then cached. In the library the indexer can also be set, so a program can put
        /// its own image in place of a sort glyph.
        /// </summary>
        public Image this[GlyphEnum glyph]
        {
            get
            {
                Image image;
                if (!mImages.TryGetValue(glyph, out image))
                {
                    Bitmap b = new Bitmap(9, 5);
                    using (Graphics g = Graphics.FromImage(b))
                        g.FillPolygon(Brushes.DimGray, glyph == GlyphEnum.Descending ? new[] { new Point(0, 0), new Point(8, 0), new Point(4, 4) } : new[] { new Point(4, 0), new Point(8, 4), new Point(0, 4) });
                    mImages[glyph] = image = b;
                }
                return image;
            }
        }
    }
}

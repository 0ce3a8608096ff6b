// Stand-in for the Aspose.Cells object model the project uses: worksheets, cells, named ranges,
// styles and pictures, held in memory. Workbook.cs reads and writes them as files.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Aspose.Cells.Drawing;

namespace Aspose.Cells
{
    public class WorksheetCollection : IEnumerable<Worksheet>
    {
        internal readonly Workbook Book;
        internal readonly List<Worksheet> Items = new List<Worksheet>();

        internal WorksheetCollection(Workbook book)
        {
            Book = book;
            Names = new NameCollection(book);
        }

        public int Count => Items.Count;

        public NameCollection Names { get; private set; }

        public Worksheet this[int index] => Items[index];

        /// <summary>The sheet of that name, ignoring case, or null.</summary>
        public Worksheet this[string name] =>
            Items.FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));

        public int Add()
        {
            Add(NextName());
            return Items.Count - 1;
        }

        public Worksheet Add(string name)
        {
            var sheet = new Worksheet(Book, name);
            Items.Add(sheet);
            return sheet;
        }

        public Worksheet Insert(int index, SheetType type, string name)
        {
            var sheet = new Worksheet(Book, name) { Type = type };
            Items.Insert(index, sheet);
            return sheet;
        }

        /// <summary>Removes the sheet and every name that points into it.</summary>
        public void RemoveAt(int index)
        {
            var sheet = Items[index];
            Items.RemoveAt(index);
            Book.NameList.RemoveAll(n => n.Sheet == sheet);
        }

        public void Clear()
        {
            Items.Clear();
            Book.NameList.Clear();
        }

        public Range GetRangeByName(string name)
        {
            var def = Book.FindName(name);
            return def == null ? null : new Range(def.Sheet, def.Row, def.Column, def.RowCount, def.ColumnCount, def.Name);
        }

        /// <summary>Every cell-range name of the workbook, in definition order.</summary>
        public Range[] GetNamedRanges()
        {
            return Book.NameList.Select(d => new Range(d.Sheet, d.Row, d.Column, d.RowCount, d.ColumnCount, d.Name)).ToArray();
        }

        public IEnumerator<Worksheet> GetEnumerator() => Items.ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();

        private string NextName()
        {
            int i = Items.Count + 1;
            while (this["Sheet" + i] != null) i++;
            return "Sheet" + i;
        }
    }

    public class NameCollection
    {
        private readonly Workbook m_Book;

        internal NameCollection(Workbook book)
        {
            m_Book = book;
        }

        public void Remove(string name)
        {
            m_Book.NameList.RemoveAll(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase));
        }
    }

    /// <summary>A workbook-level name for a block of cells.</summary>
    internal class NameDef
    {
        public string Name;
        public Worksheet Sheet;
        public int Row, Column, RowCount, ColumnCount;
    }

    public class Protection
    {
        public string Password { get; set; }
    }

    public class Worksheet
    {
        internal Worksheet(Workbook book, string name)
        {
            Workbook = book;
            Name = name;
            Cells = new Cells(this);
            Pictures = new PictureCollection();
        }

        public Workbook Workbook { get; private set; }
        public string Name { get; set; }
        public SheetType Type { get; set; }
        public Cells Cells { get; private set; }
        public PictureCollection Pictures { get; private set; }
        public Protection Protection { get; } = new Protection();
        public int Index => Workbook.Worksheets.Items.IndexOf(this);

        internal ProtectionType ProtectedAs;
        internal readonly Dictionary<int, double> ColumnWidths = new Dictionary<int, double>();
        /// <summary>The sheet's XML as loaded, used as the base of the part when it is written.</summary>
        internal string SheetXml;
        /// <summary>The part this sheet was loaded from, reused on save when the package is the same.</summary>
        internal string SourcePartId;
        internal object SourcePackage;

        /// <summary>Makes this sheet a copy of source: cells, rows, merges, pictures and layout.</summary>
        public void Copy(Worksheet source)
        {
            Cells.Clear();
            Cells.CopyRows(source.Cells, 0, 0, source.Cells.MaxRow + 1);
            Pictures.Items.Clear();
            Pictures.Items.AddRange(source.Pictures.Items.Select(p => p.Clone()));
            SheetXml = source.SheetXml;
            Type = source.Type;
            foreach (var kv in source.ColumnWidths) ColumnWidths[kv.Key] = kv.Value;
        }

        /// <summary>Sizes the column to its longest text, about one width unit a character.</summary>
        public void AutoFitColumn(int column)
        {
            int longest = 0;
            foreach (var cell in Cells.CellMap.Values.Where(c => c.Column == column))
                foreach (var line in (cell.StringValue ?? "").Split('\n'))
                    longest = Math.Max(longest, line.Length);
            ColumnWidths[column] = Math.Min(255, Math.Max(8.43, longest * 1.2 + 2));
        }

        /// <summary>Drops the row's fixed height, so the reader sizes it to its content.</summary>
        public void AutoFitRow(int row)
        {
            RowInfo info;
            if (Cells.RowMap.TryGetValue(row, out info))
            {
                info.Height = null;
                info.CustomHeight = false;
            }
        }

        public void Protect(ProtectionType type)
        {
            ProtectedAs = type;
        }
    }

    internal class RowInfo
    {
        public double? Height;
        public bool CustomHeight;
        public bool Hidden;
        public uint? StyleIndex;
        public Workbook StyleBook;

        public RowInfo Clone() => (RowInfo)MemberwiseClone();
    }

    public class RowCollection
    {
        private readonly Cells m_Cells;

        internal RowCollection(Cells cells)
        {
            m_Cells = cells;
        }

        public void RemoveAt(int index)
        {
            m_Cells.DeleteRow(index);
        }
    }

    public class Cells
    {
        internal readonly Worksheet Sheet;
        internal readonly Dictionary<long, Cell> CellMap = new Dictionary<long, Cell>();
        internal readonly SortedDictionary<int, RowInfo> RowMap = new SortedDictionary<int, RowInfo>();
        internal readonly List<int[]> Merges = new List<int[]>();

        internal Cells(Worksheet sheet)
        {
            Sheet = sheet;
            Rows = new RowCollection(this);
        }

        public RowCollection Rows { get; private set; }

        internal static long Key(int row, int column) => ((long)row << 16) | (uint)column;

        public Cell this[int row, int column]
        {
            get
            {
                Cell cell;
                if (!CellMap.TryGetValue(Key(row, column), out cell))
                {
                    cell = new Cell(this, row, column);
                    CellMap[Key(row, column)] = cell;
                }
                return cell;
            }
        }

        /// <summary>The last row holding a cell or row settings, or -1.</summary>
        public int MaxRow
        {
            get
            {
                int max = CellMap.Count == 0 ? -1 : CellMap.Values.Max(c => c.Row);
                return RowMap.Count == 0 ? max : Math.Max(max, RowMap.Keys.Last());
            }
        }

        internal void Clear()
        {
            CellMap.Clear();
            RowMap.Clear();
            Merges.Clear();
        }

        public Range CreateRange(int firstRow, int firstColumn, int totalRows, int totalColumns)
        {
            return new Range(Sheet, firstRow, firstColumn, totalRows, totalColumns, null);
        }

        /// <summary>Empties the cells of the block, keeping their style.</summary>
        public void ClearRange(int startRow, int startColumn, int endRow, int endColumn)
        {
            foreach (var cell in CellMap.Values.Where(c => c.Row >= startRow && c.Row <= endRow &&
                c.Column >= startColumn && c.Column <= endColumn))
            {
                cell.Value = null;
                cell.Formula = null;
            }
        }

        public void DeleteRow(int rowIndex)
        {
            ShiftRows(rowIndex, -1);
        }

        public void InsertRows(int rowIndex, int totalRows, bool updateReference)
        {
            if (totalRows > 0)
                ShiftRows(rowIndex, totalRows);
        }

        /// <summary>
        /// A positive count opens that many empty rows at index; -1 deletes the row at index. Cells,
        /// row settings, merges, pictures and the names on this sheet move with their rows.
        /// </summary>
        private void ShiftRows(int index, int count)
        {
            var moved = CellMap.Values.ToList();
            CellMap.Clear();
            foreach (var cell in moved)
            {
                if (count < 0 && cell.Row == index) continue;
                if (cell.Row >= index + (count < 0 ? 1 : 0)) cell.Row += count;
                CellMap[Key(cell.Row, cell.Column)] = cell;
            }

            var rows = RowMap.ToList();
            RowMap.Clear();
            foreach (var kv in rows)
            {
                if (count < 0 && kv.Key == index) continue;
                RowMap[kv.Key >= index + (count < 0 ? 1 : 0) ? kv.Key + count : kv.Key] = kv.Value;
            }

            for (int i = Merges.Count - 1; i >= 0; i--)
            {
                var m = Merges[i];
                int first = m[0], last = m[2];
                ShiftSpan(ref first, ref last, index, count);
                if (last < first) Merges.RemoveAt(i);
                else { m[0] = first; m[2] = last; }
            }

            foreach (var pic in Sheet.Pictures.Items)
                if (pic.Row >= index + (count < 0 ? 1 : 0)) pic.Row += count;

            var names = Sheet.Workbook.NameList;
            for (int i = names.Count - 1; i >= 0; i--)
            {
                var n = names[i];
                if (n.Sheet != Sheet) continue;
                int first = n.Row, last = n.Row + n.RowCount - 1;
                ShiftSpan(ref first, ref last, index, count);
                if (last < first) names.RemoveAt(i);
                else { n.Row = first; n.RowCount = last - first + 1; }
            }
        }

        /// <summary>
        /// Moves a row span for an insert (count &gt; 0) before index or the delete (count -1) of
        /// row index. A span that the insert falls inside grows; one that loses a row shrinks.
        /// </summary>
        private static void ShiftSpan(ref int first, ref int last, int index, int count)
        {
            if (count > 0)
            {
                if (first >= index) { first += count; last += count; }
                else if (last >= index) last += count;
            }
            else
            {
                if (first > index) { first--; last--; }
                else if (last >= index) last--;
            }
        }

        /// <summary>
        /// Copies totalRows rows from source starting at sourceRowIndex over the rows starting at
        /// destinationRowIndex: cells, row settings and merges lying inside the copied rows.
        /// </summary>
        public void CopyRows(Cells source, int sourceRowIndex, int destinationRowIndex, int totalRows)
        {
            int offset = destinationRowIndex - sourceRowIndex;
            foreach (var key in CellMap.Where(kv => kv.Value.Row >= destinationRowIndex &&
                kv.Value.Row < destinationRowIndex + totalRows).Select(kv => kv.Key).ToList())
                CellMap.Remove(key);
            foreach (var cell in source.CellMap.Values.Where(c => c.Row >= sourceRowIndex &&
                c.Row < sourceRowIndex + totalRows).ToList())
                this[cell.Row + offset, cell.Column].CopyFrom(cell);
            for (int r = 0; r < totalRows; r++)
            {
                RowInfo info;
                if (source.RowMap.TryGetValue(sourceRowIndex + r, out info))
                    RowMap[destinationRowIndex + r] = info.Clone();
                else
                    RowMap.Remove(destinationRowIndex + r);
            }
            foreach (var m in source.Merges.Where(m => m[0] >= sourceRowIndex && m[2] < sourceRowIndex + totalRows).ToList())
                Merges.Add(new[] { m[0] + offset, m[1], m[2] + offset, m[3] });
        }
    }

    public class Cell
    {
        private readonly Cells m_Cells;

        internal Cell(Cells cells, int row, int column)
        {
            m_Cells = cells;
            Row = row;
            Column = column;
        }

        public int Row { get; internal set; }
        public int Column { get; internal set; }

        /// <summary>A string, double, bool or DateTime, or null when empty.</summary>
        public object Value { get; internal set; }
        internal string Formula;
        internal uint StyleIndex;
        /// <summary>The workbook whose style table StyleIndex indexes.</summary>
        internal Workbook StyleBook;

        public string StringValue => Value is DateTime d ? d.ToString(CultureInfo.CurrentCulture) :
            Convert.ToString(Value, CultureInfo.CurrentCulture) ?? "";

        public void PutValue(string stringValue)
        {
            PutValue(stringValue, false);
        }

        /// <summary>
        /// Stores the text; with isConverted, text that reads as a number, a truth value or a date
        /// is stored as that value, and a date gets a date format.
        /// </summary>
        public void PutValue(string stringValue, bool isConverted)
        {
            Formula = null;
            Value = stringValue;
            if (!isConverted || string.IsNullOrWhiteSpace(stringValue)) return;
            double number;
            bool flag;
            DateTime date;
            if (double.TryParse(stringValue, NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.CurrentCulture, out number))
                Value = number;
            else if (bool.TryParse(stringValue, out flag))
                Value = flag;
            else if (DateTime.TryParse(stringValue, CultureInfo.CurrentCulture, DateTimeStyles.None, out date))
            {
                Value = date;
                var style = GetStyle();
                style.NumberFormatId = 14;
                SetStyle(style);
            }
        }

        /// <summary>Stores the HTML's text: tags dropped, breaks and paragraphs as new lines.</summary>
        public string HtmlString
        {
            get { return System.Net.WebUtility.HtmlEncode(StringValue); }
            set
            {
                string text = Regex.Replace(value ?? "", @"<\s*(br|/p|/div|/li|/h\d)\b[^>]*>", "\n", RegexOptions.IgnoreCase);
                text = Regex.Replace(text, @"<[^>]*>", "");
                PutValue(System.Net.WebUtility.HtmlDecode(text).Trim('\n'), false);
            }
        }

        public Style GetStyle()
        {
            return new Style(StyleBook, StyleIndex);
        }

        public void SetStyle(Style style)
        {
            StyleBook = m_Cells.Sheet.Workbook;
            StyleIndex = StyleBook.Styles.AddStyle(style);
        }

        internal void CopyFrom(Cell other)
        {
            Value = other.Value;
            Formula = other.Formula;
            StyleIndex = other.StyleIndex;
            StyleBook = other.StyleBook;
        }
    }

    public class Range
    {
        private string m_Name;

        internal Range(Worksheet sheet, int firstRow, int firstColumn, int rowCount, int columnCount, string name)
        {
            Worksheet = sheet;
            FirstRow = firstRow;
            FirstColumn = firstColumn;
            RowCount = rowCount;
            ColumnCount = columnCount;
            m_Name = name;
        }

        public Worksheet Worksheet { get; private set; }
        public int FirstRow { get; private set; }
        public int FirstColumn { get; private set; }
        public int RowCount { get; private set; }
        public int ColumnCount { get; private set; }

        /// <summary>Setting a name defines it for this block, replacing a name already so called.</summary>
        public string Name
        {
            get { return m_Name; }
            set
            {
                var names = Worksheet.Workbook.NameList;
                names.RemoveAll(n => string.Equals(n.Name, value, StringComparison.OrdinalIgnoreCase));
                names.Add(new NameDef { Name = value, Sheet = Worksheet, Row = FirstRow, Column = FirstColumn, RowCount = RowCount, ColumnCount = ColumnCount });
                m_Name = value;
            }
        }

        /// <summary>The cell at the offset from the top-left of the range.</summary>
        public Cell this[int rowOffset, int columnOffset] => Worksheet.Cells[FirstRow + rowOffset, FirstColumn + columnOffset];

        /// <summary>Copies the source block's cells over this one, cell for cell.</summary>
        public void Copy(Range range)
        {
            for (int r = 0; r < Math.Min(RowCount, range.RowCount); r++)
                for (int c = 0; c < Math.Min(ColumnCount, range.ColumnCount); c++)
                {
                    Cell source;
                    if (range.Worksheet.Cells.CellMap.TryGetValue(Cells.Key(range.FirstRow + r, range.FirstColumn + c), out source))
                        this[r, c].CopyFrom(source);
                    else
                        Worksheet.Cells.CellMap.Remove(Cells.Key(FirstRow + r, FirstColumn + c));
                }
        }
    }

    public class Font
    {
        public System.Drawing.Color Color { get; set; }
        public double Size { get; set; }
        public string Name { get; set; }
    }

    /// <summary>A cell's look: based on a style of the workbook it came from, with changes.</summary>
    public class Style
    {
        internal readonly Workbook BaseBook;
        internal readonly uint BaseIndex;
        internal uint? NumberFormatId;

        internal Style(Workbook baseBook, uint baseIndex)
        {
            BaseBook = baseBook;
            BaseIndex = baseIndex;
        }

        public BackgroundType Pattern { get; set; }
        public System.Drawing.Color BackgroundColor { get; set; }
        public Font Font { get; } = new Font();
    }

    public class SaveOptions
    {
    }

    public class PdfSaveOptions : SaveOptions
    {
        public Rendering.PdfCompliance Compliance { get; set; }
    }
}

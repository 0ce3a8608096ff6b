// Stand-in for Aspose.Cells.Workbook. .xlsx/.xlsm files are read and written with the Open XML
// SDK (a loaded file is the base of every save, so parts the model does not hold are kept);
// .xls is read and written with NPOI; .ods is written directly; PDF and XPS are plain renderings
// of the cell text.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using AsposeStandIn;
using Aspose.Cells.Drawing;
using X = DocumentFormat.OpenXml.Spreadsheet;

namespace Aspose.Cells
{
    public class Workbook : IDisposable
    {
        internal readonly List<NameDef> NameList = new List<NameDef>();
        /// <summary>Names that are not a plain block of cells (print areas, formulas), kept as loaded.</summary>
        internal readonly List<KeyValuePair<X.DefinedName, Worksheet>> RawNames = new List<KeyValuePair<X.DefinedName, Worksheet>>();
        internal StyleTable Styles;
        private byte[] m_Template;
        private readonly object m_PackageId = new object();
        private bool m_FullCalcOnLoad;

        public Workbook()
        {
            Init();
            Worksheets.Add();
        }

        public Workbook(string file)
        {
            Init();
            Load(File.ReadAllBytes(file));
        }

        public Workbook(Stream stream)
        {
            Init();
            var ms = new MemoryStream();
            stream.CopyTo(ms);
            Load(ms.ToArray());
        }

        private void Init()
        {
            Worksheets = new WorksheetCollection(this);
            Styles = new StyleTable(this, null);
            CustomDocumentProperties = new Properties.CustomDocumentPropertyCollection();
            BuiltInDocumentProperties = new Properties.BuiltInDocumentPropertyCollection();
        }

        public WorksheetCollection Worksheets { get; private set; }
        public bool HasMacro { get; private set; }
        public Properties.CustomDocumentPropertyCollection CustomDocumentProperties { get; private set; }
        public Properties.BuiltInDocumentPropertyCollection BuiltInDocumentProperties { get; private set; }

        internal NameDef FindName(string name) =>
            NameList.FirstOrDefault(n => string.Equals(n.Name, name, StringComparison.OrdinalIgnoreCase));

        /// <summary>
        /// No formula engine is here: the saved file is marked for a full recalculation when it is
        /// opened.
        /// </summary>
        public void CalculateFormula()
        {
            // Unlike Aspose.Cells, which evaluates every formula and stores the results in the
            // cells, this stub computes nothing. Cell values stay as they were loaded or set, and
            // only the flag read by WriteOpenXml is raised, so a saved .xlsx or .xlsm asks the
            // spreadsheet application to recalculate when the file is opened. Other save formats
            // ignore the flag and use the values as they stand.
            m_FullCalcOnLoad = true;
        }

        /// <summary>Appends copies of the other workbook's sheets, with their names.</summary>
        public void Combine(Workbook secondWorkbook)
        {
            foreach (var source in secondWorkbook.Worksheets.Items.ToList())
            {
                string name = source.Name;
                for (int i = 2; Worksheets[name] != null; i++)
                    name = source.Name + " (" + i + ")";
                var sheet = Worksheets.Add(name);
                sheet.Copy(source);
                foreach (var def in secondWorkbook.NameList.Where(n => n.Sheet == source))
                    if (FindName(def.Name) == null)
                        NameList.Add(new NameDef { Name = def.Name, Sheet = sheet, Row = def.Row, Column = def.Column, RowCount = def.RowCount, ColumnCount = def.ColumnCount });
            }
        }

        public void Save(string fileName, SaveFormat saveFormat)
        {
            using (var fs = File.Create(fileName))
                Save(fs, saveFormat);
        }

        public void Save(string fileName, SaveOptions saveOptions)
        {
            // The options are ignored and a PDF is always written, whatever format they name.
            // Aspose.Cells saves in the format the options object stands for, so XLSX options give
            // a workbook there.
            Save(fileName, SaveFormat.Pdf);
        }

        public void Save(Stream stream, SaveFormat saveFormat)
        {
            // A format not listed below, such as CSV or HTML, falls through this switch and leaves
            // the stream empty without an error. Aspose.Cells writes those formats.
            switch (saveFormat)
            {
                case SaveFormat.Xlsx:
                case SaveFormat.Xlsm:
                    WriteOpenXml(stream, saveFormat == SaveFormat.Xlsm);
                    break;
                case SaveFormat.Excel97To2003:
                    XlsIo.Write(this, stream);
                    break;
                case SaveFormat.Ods:
                    PlainFiles.WriteOds(stream, Worksheets.Items.Select(s => new KeyValuePair<string, List<List<object>>>(s.Name, Grid(s))).ToList());
                    break;
                case SaveFormat.Pdf:
                    PlainFiles.WritePdf(stream, TextPages());
                    break;
                case SaveFormat.Xps:
                    PlainFiles.WriteXps(stream, TextPages().Count);
                    break;
            }
        }

        public void Dispose()
        {
        }

        /// <summary>The sheet's values as rows of cells from A1, empty cells as null.</summary>
        internal static List<List<object>> Grid(Worksheet sheet)
        {
            var rows = new List<List<object>>();
            foreach (var cell in sheet.Cells.CellMap.Values.Where(c => c.Value != null))
            {
                while (rows.Count <= cell.Row) rows.Add(new List<object>());
                var row = rows[cell.Row];
                while (row.Count <= cell.Column) row.Add(null);
                row[cell.Column] = cell.Value;
            }
            return rows;
        }

        /// <summary>One page of text lines a sheet: the sheet name, then each row's cells.</summary>
        private List<List<string>> TextPages()
        {
            return Worksheets.Items.Select(s =>
            {
                var lines = new List<string> { s.Name, "" };
                lines.AddRange(Grid(s).Select(r => string.Join("    ", r.Select(v =>
                    v is DateTime d ? d.ToString(CultureInfo.CurrentCulture) : Convert.ToString(v, CultureInfo.CurrentCulture)))));
                return lines;
            }).ToList();
        }

        #region Reading

        private void Load(byte[] data)
        {
            if (data.Length >= 4 && data[0] == 0xD0 && data[1] == 0xCF && data[2] == 0x11 && data[3] == 0xE0)
            {
                XlsIo.Read(this, data);
                return;
            }

            // Any data that does not start with the OLE compound-file signature is opened as an
            // Open XML package. So CSV, ODS or other files that Aspose.Cells can load fail in
            // SpreadsheetDocument.Open here.
            m_Template = data;
            using (var doc = SpreadsheetDocument.Open(new MemoryStream(data, false), false))
            {
                var wbPart = doc.WorkbookPart;
                HasMacro = wbPart.VbaProjectPart != null;
                if (wbPart.WorkbookStylesPart?.Stylesheet != null)
                    Styles = new StyleTable(this, (X.Stylesheet)wbPart.WorkbookStylesPart.Stylesheet.CloneNode(true));
                var strings = wbPart.SharedStringTablePart?.SharedStringTable?.Elements<X.SharedStringItem>()
                    .Select(i => string.Concat(i.Descendants<X.Text>().Where(t => !(t.Parent is X.PhoneticRun)).Select(t => t.Text))).ToList()
                    ?? new List<string>();

                var sheetsByIndex = new List<Worksheet>();
                foreach (var entry in wbPart.Workbook.Sheets.Elements<X.Sheet>())
                {
                    var sheet = Worksheets.Add(entry.Name?.Value ?? "Sheet" + (Worksheets.Count + 1));
                    sheet.SourcePartId = entry.Id?.Value;
                    sheet.SourcePackage = m_PackageId;
                    sheetsByIndex.Add(sheet);
                    var part = wbPart.GetPartById(entry.Id) as WorksheetPart;
                    if (part == null)
                    {
                        sheet.Type = SheetType.Chart;
                        continue;
                    }
                    ReadSheet(sheet, part.Worksheet, strings);
                }

                if (wbPart.Workbook.DefinedNames != null)
                    foreach (var dn in wbPart.Workbook.DefinedNames.Elements<X.DefinedName>())
                        ReadName(dn, sheetsByIndex);

                foreach (var prop in OfficeProperties.ReadCustom(doc.CustomFilePropertiesPart))
                    CustomDocumentProperties.Add(prop.Key, Convert.ToString(prop.Value, CultureInfo.InvariantCulture));
                BuiltInDocumentProperties.Author = doc.PackageProperties.Creator;
                BuiltInDocumentProperties.Title = doc.PackageProperties.Title;
                BuiltInDocumentProperties.Company = doc.ExtendedFilePropertiesPart?.Properties?.Company?.Text;
            }
        }

        private void ReadSheet(Worksheet sheet, X.Worksheet ws, List<string> strings)
        {
            sheet.SheetXml = ws.OuterXml;
            var data = ws.GetFirstChild<X.SheetData>();
            int rowIndex = -1;
            if (data != null)
                foreach (var row in data.Elements<X.Row>())
                {
                    rowIndex = row.RowIndex != null ? (int)row.RowIndex.Value - 1 : rowIndex + 1;
                    if (row.Height != null || row.Hidden != null || row.CustomFormat != null)
                        sheet.Cells.RowMap[rowIndex] = new RowInfo
                        {
                            Height = row.Height?.Value,
                            CustomHeight = row.CustomHeight?.Value ?? false,
                            Hidden = row.Hidden?.Value ?? false,
                            StyleIndex = (row.CustomFormat?.Value ?? false) ? row.StyleIndex?.Value : null,
                            StyleBook = this
                        };
                    int column = -1;
                    foreach (var c in row.Elements<X.Cell>())
                    {
                        int r = rowIndex;
                        if (c.CellReference != null) CellRef.Parse(c.CellReference.Value, out r, out column);
                        else column++;
                        var cell = sheet.Cells[r, column];
                        cell.StyleIndex = c.StyleIndex?.Value ?? 0;
                        cell.StyleBook = this;
                        cell.Formula = c.CellFormula?.Text is string f && f.Length > 0 ? f : null;
                        cell.Value = ReadValue(c, strings);
                    }
                }

            var merges = ws.GetFirstChild<X.MergeCells>();
            if (merges != null)
                foreach (var m in merges.Elements<X.MergeCell>())
                {
                    int r1, c1, r2, c2;
                    var parts = (m.Reference?.Value ?? "").Split(':');
                    if (parts.Length == 2 && CellRef.Parse(parts[0], out r1, out c1) && CellRef.Parse(parts[1], out r2, out c2))
                        sheet.Cells.Merges.Add(new[] { r1, c1, r2, c2 });
                }
        }

        private static object ReadValue(X.Cell c, List<string> strings)
        {
            string raw = c.CellValue?.Text;
            var type = c.DataType?.Value;
            if (type == X.CellValues.InlineString)
                return c.InlineString?.InnerText;
            if (raw == null)
                return null;
            if (type == X.CellValues.SharedString)
            {
                int i;
                return int.TryParse(raw, out i) && i >= 0 && i < strings.Count ? strings[i] : "";
            }
            if (type == X.CellValues.Boolean)
                return raw == "1";
            if (type == X.CellValues.String || type == X.CellValues.Error)
                return raw;
            // Numbers come back as double even when the cell's style is a date format. For such
            // cells Aspose.Cells gives a DateTime value.
            double d;
            return double.TryParse(raw, NumberStyles.Float, CultureInfo.InvariantCulture, out d) ? (object)d : raw;
        }

        private void ReadName(X.DefinedName dn, List<Worksheet> sheetsByIndex)
        {
            Worksheet local = dn.LocalSheetId != null && dn.LocalSheetId.Value < sheetsByIndex.Count ? sheetsByIndex[(int)dn.LocalSheetId.Value] : null;
            string name = dn.Name?.Value ?? "";
            Worksheet sheet;
            int r1, c1, r2, c2;
            if (local == null && !name.StartsWith("_xlnm.", StringComparison.OrdinalIgnoreCase) &&
                CellRef.ParseArea(dn.Text, n => Worksheets[n], out sheet, out r1, out c1, out r2, out c2))
                NameList.Add(new NameDef { Name = name, Sheet = sheet, Row = r1, Column = c1, RowCount = r2 - r1 + 1, ColumnCount = c2 - c1 + 1 });
            else
                RawNames.Add(new KeyValuePair<X.DefinedName, Worksheet>((X.DefinedName)dn.CloneNode(true), local));
        }

        #endregion

        #region Writing

        private void WriteOpenXml(Stream output, bool macroEnabled)
        {
            var ms = new MemoryStream();
            SpreadsheetDocument doc;
            if (m_Template != null)
            {
                ms.Write(m_Template, 0, m_Template.Length);
                ms.Position = 0;
                doc = SpreadsheetDocument.Open(ms, true);
            }
            else
            {
                doc = SpreadsheetDocument.Create(ms, SpreadsheetDocumentType.Workbook);
                doc.AddWorkbookPart().Workbook = new X.Workbook(new X.Sheets());
            }

            using (doc)
            {
                var wanted = macroEnabled ? SpreadsheetDocumentType.MacroEnabledWorkbook : SpreadsheetDocumentType.Workbook;
                if (!macroEnabled && doc.WorkbookPart.VbaProjectPart != null)
                    doc.WorkbookPart.DeletePart(doc.WorkbookPart.VbaProjectPart);
                if (doc.DocumentType != wanted)
                    doc.ChangeDocumentType(wanted);

                var wbPart = doc.WorkbookPart;
                var book = wbPart.Workbook;
                var oldSheets = book.Sheets.Elements<X.Sheet>().ToList();
                var claimed = new HashSet<string>();
                var sheets = new X.Sheets();
                uint sheetId = 1;
                var written = new List<Worksheet>();

                foreach (var sheet in Worksheets.Items)
                {
                    WorksheetPart part = null;
                    string relId = null;
                    if (sheet.SourcePackage == m_PackageId && sheet.SourcePartId != null && claimed.Add(sheet.SourcePartId))
                    {
                        relId = sheet.SourcePartId;
                        var existing = wbPart.GetPartById(relId);
                        part = existing as WorksheetPart;
                        if (part == null)
                        {
                            // A chart sheet of the loaded file, kept as it is.
                            sheets.Append(new X.Sheet { Name = sheet.Name, SheetId = sheetId++, Id = relId });
                            written.Add(sheet);
                            continue;
                        }
                    }
                    else if (sheet.Type == SheetType.Chart)
                        continue;
                    else
                    {
                        part = wbPart.AddNewPart<WorksheetPart>();
                        relId = wbPart.GetIdOfPart(part);
                        part.Worksheet = sheet.SheetXml != null ? StripRelationships(new X.Worksheet(sheet.SheetXml)) : new X.Worksheet(new X.SheetData());
                    }
                    WriteSheet(part, sheet);
                    sheets.Append(new X.Sheet { Name = sheet.Name, SheetId = sheetId++, Id = relId });
                    written.Add(sheet);
                }

                foreach (var old in oldSheets)
                    if (!claimed.Contains(old.Id.Value))
                        wbPart.DeletePart(old.Id.Value);
                if (book.Sheets != null)
                    book.ReplaceChild(sheets, book.Sheets);
                else
                    book.Append(sheets);

                var views = book.BookViews?.Elements<X.WorkbookView>();
                if (views != null)
                    foreach (var view in views)
                    {
                        // Clearing these makes the saved file open on its first sheet, with that
                        // sheet leftmost in the tab bar. Aspose.Cells keeps the workbook's active
                        // sheet when it saves.
                        view.ActiveTab = null;
                        view.FirstSheet = null;
                    }

                WriteNames(book, written);

                if (wbPart.CalculationChainPart != null)
                    wbPart.DeletePart(wbPart.CalculationChainPart);
                if (m_FullCalcOnLoad)
                {
                    var calc = book.GetFirstChild<X.CalculationProperties>();
                    if (calc == null)
                    {
                        calc = new X.CalculationProperties();
                        var after = (OpenXmlElement)book.GetFirstChild<X.DefinedNames>() ?? book.Sheets;
                        after.InsertAfterSelf(calc);
                    }
                    calc.FullCalculationOnLoad = true;
                }

                var stylesPart = wbPart.WorkbookStylesPart ?? wbPart.AddNewPart<WorkbookStylesPart>();
                stylesPart.Stylesheet = (X.Stylesheet)Styles.Sheet.CloneNode(true);

                WriteProperties(doc);
                book.Save();
            }
            ms.Position = 0;
            ms.CopyTo(output);
        }

        private static readonly string[] s_SheetOrder =
        {
            "sheetPr", "dimension", "sheetViews", "sheetFormatPr", "cols", "sheetData", "sheetCalcPr",
            "sheetProtection", "protectedRanges", "scenarios", "autoFilter", "sortState", "dataConsolidate",
            "customSheetViews", "mergeCells", "phoneticPr", "conditionalFormatting", "dataValidations",
            "hyperlinks", "printOptions", "pageMargins", "pageSetup", "headerFooter", "rowBreaks", "colBreaks",
            "customProperties", "cellWatches", "ignoredErrors", "smartTags", "drawing", "legacyDrawing",
            "legacyDrawingHF", "drawingHF", "picture", "oleObjects", "controls", "webPublishItems", "tableParts", "extLst"
        };

        /// <summary>Puts the element where the schema orders it, replacing one of its kind.</summary>
        private static void Place(X.Worksheet ws, OpenXmlElement element)
        {
            foreach (var old in ws.ChildElements.Where(e => e.LocalName == element.LocalName).ToList())
                old.Remove();
            int order = Array.IndexOf(s_SheetOrder, element.LocalName);
            var before = ws.ChildElements.FirstOrDefault(e => Array.IndexOf(s_SheetOrder, e.LocalName) > order);
            if (before != null) ws.InsertBefore(element, before);
            else ws.Append(element);
        }

        /// <summary>A copied sheet's XML loses the elements that point to parts of its old sheet.</summary>
        private static X.Worksheet StripRelationships(X.Worksheet ws)
        {
            const string relNs = "http://schemas.openxmlformats.org/officeDocument/2006/relationships";
            foreach (var e in ws.Descendants().Where(d => d.GetAttributes().Any(a => a.NamespaceUri == relNs)).ToList())
                if (e.Parent != null) e.Remove();
            return ws;
        }

        private void WriteSheet(WorksheetPart part, Worksheet sheet)
        {
            var ws = part.Worksheet;
            foreach (var dim in ws.Elements<X.SheetDimension>().ToList()) dim.Remove();

            var data = new X.SheetData();
            var rows = sheet.Cells.CellMap.Values.GroupBy(c => c.Row).ToDictionary(g => g.Key, g => g.OrderBy(c => c.Column).ToList());
            foreach (int r in rows.Keys.Union(sheet.Cells.RowMap.Keys).OrderBy(k => k))
            {
                var row = new X.Row { RowIndex = (uint)(r + 1) };
                RowInfo info;
                if (sheet.Cells.RowMap.TryGetValue(r, out info))
                {
                    if (info.Height.HasValue) row.Height = info.Height.Value;
                    if (info.CustomHeight) row.CustomHeight = true;
                    if (info.Hidden) row.Hidden = true;
                    if (info.StyleIndex.HasValue)
                    {
                        row.StyleIndex = Styles.Import(info.StyleBook, info.StyleIndex.Value);
                        row.CustomFormat = true;
                    }
                }
                List<Cell> cells;
                if (rows.TryGetValue(r, out cells))
                    foreach (var cell in cells)
                        row.Append(WriteCell(cell));
                data.Append(row);
            }
            var oldData = ws.GetFirstChild<X.SheetData>();
            if (oldData != null) ws.ReplaceChild(data, oldData);
            else Place(ws, data);

            foreach (var old in ws.Elements<X.MergeCells>().ToList()) old.Remove();
            if (sheet.Cells.Merges.Count > 0)
            {
                var merges = new X.MergeCells { Count = (uint)sheet.Cells.Merges.Count };
                foreach (var m in sheet.Cells.Merges)
                    merges.Append(new X.MergeCell { Reference = CellRef.Format(m[0], m[1]) + ":" + CellRef.Format(m[2], m[3]) });
                Place(ws, merges);
            }

            if (sheet.ColumnWidths.Count > 0)
                WriteColumnWidths(ws, sheet.ColumnWidths);

            if (sheet.ProtectedAs != ProtectionType.None)
            {
                var protection = new X.SheetProtection { Sheet = true, Objects = true, Scenarios = true };
                if (!string.IsNullOrEmpty(sheet.Protection.Password))
                    protection.Password = LegacyPasswordHash(sheet.Protection.Password);
                Place(ws, protection);
            }

            if (sheet.Pictures.Items.Count > 0)
                SpreadsheetPictures.Write(part, sheet.Pictures.Items, e => Place(ws, e));
        }

        private OpenXmlElement WriteCell(Cell cell)
        {
            var c = new X.Cell { CellReference = CellRef.Format(cell.Row, cell.Column) };
            uint style = Styles.Import(cell.StyleBook, cell.StyleIndex);
            if (style != 0) c.StyleIndex = style;
            if (cell.Formula != null) c.CellFormula = new X.CellFormula(cell.Formula);
            switch (cell.Value)
            {
                case null:
                    break;
                case string s:
                    if (cell.Formula != null)
                    {
                        c.DataType = X.CellValues.String;
                        c.CellValue = new X.CellValue(s);
                    }
                    else
                    {
                        c.DataType = X.CellValues.InlineString;
                        c.InlineString = new X.InlineString(new X.Text(s) { Space = SpaceProcessingModeValues.Preserve });
                    }
                    break;
                case bool b:
                    c.DataType = X.CellValues.Boolean;
                    c.CellValue = new X.CellValue(b ? "1" : "0");
                    break;
                case DateTime d:
                    c.CellValue = new X.CellValue(d.ToOADate().ToString("R", CultureInfo.InvariantCulture));
                    break;
                default:
                    c.CellValue = new X.CellValue(Convert.ToDouble(cell.Value, CultureInfo.InvariantCulture).ToString("R", CultureInfo.InvariantCulture));
                    break;
            }
            return c;
        }

        /// <summary>Sets the width of each listed column, splitting a shared column entry as needed.</summary>
        private static void WriteColumnWidths(X.Worksheet ws, Dictionary<int, double> widths)
        {
            var cols = ws.GetFirstChild<X.Columns>() ?? new X.Columns();
            if (cols.Parent == null) Place(ws, cols);
            foreach (var kv in widths)
            {
                uint n = (uint)kv.Key + 1;
                var existing = cols.Elements<X.Column>().FirstOrDefault(col => col.Min <= n && col.Max >= n);
                var column = new X.Column { Min = n, Max = n, Width = kv.Value, CustomWidth = true };
                if (existing != null)
                {
                    column.Style = existing.Style;
                    if (existing.Max > n)
                    {
                        var after = (X.Column)existing.CloneNode(true);
                        after.Min = n + 1;
                        existing.InsertAfterSelf(after);
                    }
                    existing.InsertAfterSelf(column);
                    if (existing.Min < n) existing.Max = n - 1;
                    else existing.Remove();
                }
                else
                {
                    var before = cols.Elements<X.Column>().FirstOrDefault(col => col.Min > n);
                    if (before != null) cols.InsertBefore(column, before);
                    else cols.Append(column);
                }
            }
        }

        /// <summary>The 16-bit sheet-protection password hash of ECMA-376 Part 4, as hex.</summary>
        private static string LegacyPasswordHash(string password)
        {
            int hash = 0;
            for (int i = password.Length - 1; i >= 0; i--)
            {
                hash = ((hash >> 14) & 0x01) | ((hash << 1) & 0x7fff);
                hash ^= password[i];
            }
            hash = ((hash >> 14) & 0x01) | ((hash << 1) & 0x7fff);
            hash ^= password.Length;
            hash ^= 0xCE4B;
            return hash.ToString("X4");
        }

        private void WriteNames(X.Workbook book, List<Worksheet> written)
        {
            var names = new X.DefinedNames();
            foreach (var def in NameList.Where(n => written.Contains(n.Sheet)))
                names.Append(new X.DefinedName(CellRef.FormatArea(def.Sheet.Name, def.Row, def.Column, def.Row + def.RowCount - 1, def.Column + def.ColumnCount - 1)) { Name = def.Name });
            foreach (var raw in RawNames)
            {
                if (raw.Value != null && !written.Contains(raw.Value)) continue;
                var dn = (X.DefinedName)raw.Key.CloneNode(true);
                dn.LocalSheetId = raw.Value == null ? null : new UInt32Value((uint)written.IndexOf(raw.Value));
                names.Append(dn);
            }
            book.DefinedNames?.Remove();
            if (names.HasChildren)
            {
                var after = (OpenXmlElement)book.GetFirstChild<X.ExternalReferences>() ?? (OpenXmlElement)book.GetFirstChild<X.FunctionGroups>() ?? book.Sheets;
                after.InsertAfterSelf(names);
            }
        }

        private void WriteProperties(SpreadsheetDocument doc)
        {
            if (BuiltInDocumentProperties.Author != null) doc.PackageProperties.Creator = BuiltInDocumentProperties.Author;
            if (BuiltInDocumentProperties.Title != null) doc.PackageProperties.Title = BuiltInDocumentProperties.Title;
            if (BuiltInDocumentProperties.Company != null)
            {
                var ext = doc.ExtendedFilePropertiesPart ?? doc.AddExtendedFilePropertiesPart();
                if (ext.Properties == null) ext.Properties = new DocumentFormat.OpenXml.ExtendedProperties.Properties();
                ext.Properties.Company = new DocumentFormat.OpenXml.ExtendedProperties.Company(BuiltInDocumentProperties.Company);
                ext.Properties.Save();
            }
            if (CustomDocumentProperties.Count > 0)
                OfficeProperties.WriteCustom(doc.CustomFilePropertiesPart ?? doc.AddCustomFilePropertiesPart(), CustomDocumentProperties.Items.Select(p => new KeyValuePair<string, object>(p.Name, p.Value)));
        }

        #endregion
    }

    /// <summary>A1-style cell references.</summary>
    internal static class CellRef
    {
        private static readonly Regex s_Ref = new Regex(@"^\$?([A-Za-z]{1,3})\$?(\d+)$");

        public static bool Parse(string reference, out int row, out int column)
        {
            row = column = 0;
            var m = s_Ref.Match(reference ?? "");
            if (!m.Success) return false;
            foreach (char ch in m.Groups[1].Value.ToUpperInvariant())
                column = column * 26 + (ch - 'A' + 1);
            column--;
            row = int.Parse(m.Groups[2].Value, CultureInfo.InvariantCulture) - 1;
            return true;
        }

        public static string Column(int column)
        {
            string s = "";
            for (int n = column + 1; n > 0; n = (n - 1) / 26)
                s = (char)('A' + (n - 1) % 26) + s;
            return s;
        }

        public static string Format(int row, int column) => Column(column) + (row + 1).ToString(CultureInfo.InvariantCulture);

        public static string FormatArea(string sheet, int r1, int c1, int r2, int c2)
        {
            string a = "$" + Column(c1) + "$" + (r1 + 1);
            string b = "$" + Column(c2) + "$" + (r2 + 1);
            return "'" + sheet.Replace("'", "''") + "'!" + a + (a == b ? "" : ":" + b);
        }

        /// <summary>Reads Sheet!$A$1:$B$2, 'My sheet'!A1 or a whole row/column span such as Sheet!$3:$4.</summary>
        public static bool ParseArea(string text, Func<string, Worksheet> findSheet, out Worksheet sheet, out int r1, out int c1, out int r2, out int c2)
        {
            sheet = null; r1 = c1 = r2 = c2 = 0;
            var m = Regex.Match(text ?? "", @"^(?:'((?:[^']|'')+)'|([^'!]+))!(\$?[A-Za-z]*\$?\d*)(?::(\$?[A-Za-z]*\$?\d*))?$");
            if (!m.Success) return false;
            sheet = findSheet(m.Groups[1].Success ? m.Groups[1].Value.Replace("''", "'") : m.Groups[2].Value);
            if (sheet == null) return false;
            string first = m.Groups[3].Value, last = m.Groups[4].Success ? m.Groups[4].Value : first;
            return Corner(first, true, out r1, out c1) && Corner(last, false, out r2, out c2);
        }

        private static bool Corner(string s, bool start, out int row, out int column)
        {
            if (Parse(s, out row, out column)) return true;
            string plain = s.Replace("$", "");
            if (plain.Length == 0) return false;
            if (plain.All(char.IsDigit))
            {
                row = int.Parse(plain, CultureInfo.InvariantCulture) - 1;
                column = start ? 0 : 16383;
                return true;
            }
            if (plain.All(char.IsLetter) && Parse(plain + "1", out row, out column))
            {
                row = start ? 0 : 1048575;
                return true;
            }
            return false;
        }
    }
}

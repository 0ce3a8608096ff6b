// Part of the Aspose.Cells stand-in: a workbook's style table (the Open XML stylesheet). Cells
// copied from another workbook keep a reference to that workbook's style, which is copied into
// this table when the workbook is written.
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using X = DocumentFormat.OpenXml.Spreadsheet;

namespace Aspose.Cells
{
    /// <summary>
    /// Wraps the stylesheet, making a minimal one when none is given. Import copies a foreign cell
    /// format with its cloned font, fill, border and custom number format, and caches the result
    /// per source and index. AddStyle clones that format, overrides its font, solid fill and number
    /// format, and then appends it. Every append rewrites the list's count.
    /// </summary>
    internal class StyleTable
    {
        private readonly Workbook m_Book;
        private readonly Dictionary<KeyValuePair<Workbook, uint>, uint> m_Imported = new Dictionary<KeyValuePair<Workbook, uint>, uint>();
        public readonly X.Stylesheet Sheet;

        public StyleTable(Workbook book, X.Stylesheet sheet)
        {
            m_Book = book;
            Sheet = sheet ?? new X.Stylesheet(
                new X.Fonts(new X.Font(new X.FontSize { Val = 11 }, new X.FontName { Val = "Calibri" })),
                new X.Fills(new X.Fill(new X.PatternFill { PatternType = X.PatternValues.None }),
                    new X.Fill(new X.PatternFill { PatternType = X.PatternValues.Gray125 })),
                new X.Borders(new X.Border(new X.LeftBorder(), new X.RightBorder(), new X.TopBorder(), new X.BottomBorder(), new X.DiagonalBorder())),
                new X.CellStyleFormats(new X.CellFormat { NumberFormatId = 0, FontId = 0, FillId = 0, BorderId = 0 }),
                new X.CellFormats(new X.CellFormat { NumberFormatId = 0, FontId = 0, FillId = 0, BorderId = 0, FormatId = 0 }),
                new X.CellStyles(new X.CellStyle { Name = "Normal", FormatId = 0, BuiltinId = 0 }));
            foreach (var part in new OpenXmlElement[] { Fonts, Fills, Borders, Formats })
                if (part == null) throw new System.InvalidOperationException("The workbook's style table is incomplete");
        }

        private X.Fonts Fonts => Sheet.Fonts;
        private X.Fills Fills => Sheet.Fills;
        private X.Borders Borders => Sheet.Borders;
        private X.CellFormats Formats => Sheet.CellFormats;

        private X.CellFormat Format(uint index)
        {
            var all = Formats.Elements<X.CellFormat>().ToList();
            return all[index < all.Count ? (int)index : 0];
        }

        private static uint Append<T>(OpenXmlCompositeElement list, T item) where T : OpenXmlElement
        {
            list.Append(item);
            uint count = (uint)list.Elements<T>().Count();
            list.SetAttribute(new OpenXmlAttribute("count", "", count.ToString()));
            return count - 1;
        }

        /// <summary>The index in this table of style index of workbook source (this one when null).</summary>
        public uint Import(Workbook source, uint index)
        {
            if (source == null || source == m_Book)
                return index < Formats.Elements<X.CellFormat>().Count() ? index : 0;
            uint result;
            var key = new KeyValuePair<Workbook, uint>(source, index);
            if (m_Imported.TryGetValue(key, out result)) return result;

            var src = source.Styles;
            var xf = (X.CellFormat)src.Format(index).CloneNode(true);
            xf.FontId = Append(Fonts, src.Fonts.Elements<X.Font>().ElementAt((int)(xf.FontId?.Value ?? 0)).CloneNode(true));
            xf.FillId = Append(Fills, src.Fills.Elements<X.Fill>().ElementAt((int)(xf.FillId?.Value ?? 0)).CloneNode(true));
            xf.BorderId = Append(Borders, src.Borders.Elements<X.Border>().ElementAt((int)(xf.BorderId?.Value ?? 0)).CloneNode(true));
            xf.FormatId = 0;
            uint numFmt = xf.NumberFormatId?.Value ?? 0;
            var custom = src.Sheet.NumberingFormats?.Elements<X.NumberingFormat>().FirstOrDefault(f => f.NumberFormatId?.Value == numFmt);
            if (custom != null)
                xf.NumberFormatId = AddNumberFormat(custom.FormatCode?.Value);
            result = Append(Formats, xf);
            m_Imported[key] = result;
            return result;
        }

        private uint AddNumberFormat(string code)
        {
            var formats = Sheet.NumberingFormats;
            if (formats == null)
            {
                formats = new X.NumberingFormats();
                Sheet.InsertAt(formats, 0);
            }
            var same = formats.Elements<X.NumberingFormat>().FirstOrDefault(f => f.FormatCode?.Value == code);
            if (same != null) return same.NumberFormatId.Value;
            // A new custom id is one past the highest existing id and never below 164. For
            // example, 164 and 170 give 171.
            uint id = System.Math.Max(164u, formats.Elements<X.NumberingFormat>().Select(f => f.NumberFormatId.Value + 1).DefaultIfEmpty(164u).Max());
            Append(formats, new X.NumberingFormat { NumberFormatId = id, FormatCode = code });
            return id;
        }

        private static readonly string[] s_FontOrder =
            { "b", "i", "strike", "condense", "extend", "outline", "shadow", "u", "vertAlign", "sz", "color", "name", "family", "charset", "scheme" };

        private static X.Color Rgb(System.Drawing.Color c)
        {
            return new X.Color { Rgb = c.ToArgb().ToString("X8") };
        }

        /// <summary>Adds the style's look as a new entry and returns its index.</summary>
        public uint AddStyle(Style style)
        {
            var xf = (X.CellFormat)Format(Import(style.BaseBook, style.BaseIndex)).CloneNode(true);
            var f = style.Font;
            if (f.Name != null || f.Size > 0 || !f.Color.IsEmpty)
            {
                var font = (X.Font)Fonts.Elements<X.Font>().ElementAt((int)(xf.FontId?.Value ?? 0)).CloneNode(true);
                if (f.Name != null) { font.RemoveAllChildren<X.FontName>(); font.Append(new X.FontName { Val = f.Name }); }
                if (f.Size > 0) { font.RemoveAllChildren<X.FontSize>(); font.Append(new X.FontSize { Val = f.Size }); }
                if (!f.Color.IsEmpty) { font.RemoveAllChildren<X.Color>(); font.Append(Rgb(f.Color)); }
                // Appended name, size or color elements land at the end, so the children are
                // re-sorted into the schema's order.
                var children = font.ChildElements.OrderBy(e => Array.IndexOf(s_FontOrder, e.LocalName)).Select(e => e.CloneNode(true)).ToList();
                font.RemoveAllChildren();
                foreach (var child in children) font.Append(child);
                xf.FontId = Append(Fonts, font);
                xf.ApplyFont = true;
            }
            if (style.Pattern == BackgroundType.Solid)
            {
                var pattern = new X.PatternFill { PatternType = X.PatternValues.Solid };
                pattern.Append(new X.ForegroundColor { Rgb = style.BackgroundColor.ToArgb().ToString("X8") });
                xf.FillId = Append(Fills, new X.Fill(pattern));
                xf.ApplyFill = true;
            }
            if (style.NumberFormatId.HasValue)
            {
                xf.NumberFormatId = style.NumberFormatId.Value;
                xf.ApplyNumberFormat = true;
            }
            return Append(Formats, xf);
        }
    }
}

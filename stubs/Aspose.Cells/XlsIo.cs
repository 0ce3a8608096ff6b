// Part of the Aspose.Cells stand-in: reading and writing the binary .xls format through NPOI.
// Values, formulas and names are carried; formatting is not.
using System;
using System.IO;
using System.Linq;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;

namespace Aspose.Cells
{
    internal static class XlsIo
    {
        public static void Read(Workbook book, byte[] data)
        {
            var xls = new HSSFWorkbook(new MemoryStream(data));
            for (int i = 0; i < xls.NumberOfSheets; i++)
            {
                var source = xls.GetSheetAt(i);
                var sheet = book.Worksheets.Add(source.SheetName);
                for (int r = source.FirstRowNum; r <= source.LastRowNum; r++)
                {
                    var row = source.GetRow(r);
                    if (row == null) continue;
                    foreach (var c in row.Cells)
                    {
                        var cell = sheet.Cells[c.RowIndex, c.ColumnIndex];
                        var type = c.CellType;
                        if (type == CellType.Formula)
                        {
                            cell.Formula = c.CellFormula;
                            type = c.CachedFormulaResultType;
                        }
                        cell.Value = type == CellType.Numeric ? (object)c.NumericCellValue :
                            type == CellType.Boolean ? (object)c.BooleanCellValue :
                            type == CellType.String ? c.StringCellValue : null;
                    }
                }
            }
            for (int i = 0; i < xls.NumberOfNames; i++)
            {
                var name = xls.GetNameAt(i);
                Worksheet sheet;
                int r1, c1, r2, c2;
                // Names scoped to one sheet, and names that are not a single area, are skipped, so
                // they are lost; Aspose.Cells keeps them in its name list.
                if (!name.IsFunctionName && name.SheetIndex < 0 &&
                    CellRef.ParseArea(name.RefersToFormula, n => book.Worksheets[n], out sheet, out r1, out c1, out r2, out c2))
                    book.NameList.Add(new NameDef { Name = name.NameName, Sheet = sheet, Row = r1, Column = c1, RowCount = r2 - r1 + 1, ColumnCount = c2 - c1 + 1 });
            }
        }

        public static void Write(Workbook book, Stream stream)
        {
            var xls = new HSSFWorkbook();
            var dateStyle = xls.CreateCellStyle();
            dateStyle.DataFormat = 14;
            foreach (var sheet in book.Worksheets.Items)
            {
                var target = xls.CreateSheet(sheet.Name);
                foreach (var cell in sheet.Cells.CellMap.Values.OrderBy(c => c.Row).ThenBy(c => c.Column))
                {
                    if (cell.Value == null && cell.Formula == null) continue;
                    var row = target.GetRow(cell.Row) ?? target.CreateRow(cell.Row);
                    var c = row.CreateCell(cell.Column);
                    if (cell.Formula != null)
                    {
                        try
                        {
                            c.SetCellFormula(cell.Formula);
                            continue;
                        }
                        catch (Exception)
                        {
                            // A formula NPOI cannot parse keeps its last value instead.
                        }
                    }
                    switch (cell.Value)
                    {
                        case string s: c.SetCellValue(s); break;
                        case bool b: c.SetCellValue(b); break;
                        case DateTime d: c.SetCellValue(d); c.CellStyle = dateStyle; break;
                        case null: break;
                        default: c.SetCellValue(Convert.ToDouble(cell.Value)); break;
                    }
                }
            }
            foreach (var def in book.NameList.Where(n => book.Worksheets.Items.Contains(n.Sheet)))
            {
                var name = xls.CreateName();
                name.NameName = def.Name;
                name.RefersToFormula = CellRef.FormatArea(def.Sheet.Name, def.Row, def.Column, def.Row + def.RowCount - 1, def.Column + def.ColumnCount - 1);
            }
            xls.Write(stream);
        }
    }
}

/*
 * Builds small Office documents in memory for the generation tests. Each method writes into a
 * MemoryStream and returns it open, rewound to position 0, so Aspose can load it from the start.
 * The Open XML package is closed by its using block before rewinding, because its parts are
 * written to the stream when the package is disposed. Pptx starts from a blank deck saved by
 * Aspose.Slides and then adds a text shape to the first slide with the Open XML SDK.
 */
using System.IO;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using S = DocumentFormat.OpenXml.Spreadsheet;
using W = DocumentFormat.OpenXml.Wordprocessing;
using D = DocumentFormat.OpenXml.Drawing;
using P = DocumentFormat.OpenXml.Presentation;

namespace Cybevex.Generation.Tests
{
    /// <summary>Small templates made with the Open XML SDK.</summary>
    internal static class Templates
    {
        /// <summary>A letter line "Dear {{Name}}" and a one-row table repeated by {{#Items}}.</summary>
        public static Stream Docx()
        {
            // Not disposed here: ownership passes to the caller along with the returned stream.
            var stream = new MemoryStream();
            using (var doc = WordprocessingDocument.Create(stream, WordprocessingDocumentType.Document))
            {
                // The opening marker, the item placeholder and the closing marker sit in one text
                // run of a single cell, so the repeat covers exactly this row.
                var row = new W.TableRow(new W.TableCell(new W.Paragraph(new W.Run(new W.Text("{{#Items}}{{Item}}{{/Items}}")))));
                doc.AddMainDocumentPart().Document = new W.Document(new W.Body(
                    new W.Paragraph(new W.Run(new W.Text("Dear {{Name}}") { Space = SpaceProcessingModeValues.Preserve })),
                    new W.Table(row),
                    new W.Paragraph()));
            }
            stream.Position = 0;
            return stream;
        }

        /// <summary>One sheet whose cell B2 is the named range "Customer".</summary>
        public static Stream Xlsx()
        {
            var stream = new MemoryStream();
            using (var doc = SpreadsheetDocument.Create(stream, SpreadsheetDocumentType.Workbook))
            {
                var book = doc.AddWorkbookPart();
                var sheet = book.AddNewPart<WorksheetPart>();
                // Only A2 is written, as an inline string label. B2, the target of the defined
                // name, does not exist until generation fills it.
                sheet.Worksheet = new S.Worksheet(new S.SheetData(new S.Row(new S.Cell { CellReference = "A2", DataType = S.CellValues.String, CellValue = new S.CellValue("Customer") }) { RowIndex = 2 }));
                book.Workbook = new S.Workbook(
                    new S.Sheets(new S.Sheet { Name = "Sheet1", SheetId = 1, Id = book.GetIdOfPart(sheet) }),
                    new S.DefinedNames(new S.DefinedName("Sheet1!$B$2") { Name = "Customer" }));
            }
            stream.Position = 0;
            return stream;
        }

        /// <summary>The stand-in's blank deck with a text box holding <paramref name="text"/>.</summary>
        public static Stream Pptx(string text)
        {
            var stream = new MemoryStream();
            // The Aspose deck supplies the slide parts that the Open XML code below edits. The
            // package is opened on the same stream for writing.
            new Aspose.Slides.Presentation().Save(stream, Aspose.Slides.Export.SaveFormat.Pptx);
            using (var doc = PresentationDocument.Open(stream, true))
            {
                // Takes the first slide part in enumeration order to receive the text box.
                var slide = doc.PresentationPart.SlideParts.GetEnumerator();
                slide.MoveNext();
                // The new shape holds a single paragraph with a single run, so the whole text is
                // one piece that a placeholder search can match.
                slide.Current.Slide.CommonSlideData.ShapeTree.Append(new P.Shape(
                    new P.NonVisualShapeProperties(
                        new P.NonVisualDrawingProperties { Id = 10U, Name = "Text" },
                        new P.NonVisualShapeDrawingProperties(new D.ShapeLocks { NoGrouping = true }),
                        new P.ApplicationNonVisualDrawingProperties()),
                    new P.ShapeProperties(new D.Transform2D(new D.Offset { X = 0, Y = 0 }, new D.Extents { Cx = 4000000, Cy = 1000000 })),
                    new P.TextBody(new D.BodyProperties(), new D.ListStyle(), new D.Paragraph(new D.Run(new D.Text(text))))));
            }
            stream.Position = 0;
            return stream;
        }
    }
}

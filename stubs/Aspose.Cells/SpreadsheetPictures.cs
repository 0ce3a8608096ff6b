// Part of the Aspose.Cells stand-in: writes the pictures added to a sheet into its drawing part.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Aspose.Cells.Drawing;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using A = DocumentFormat.OpenXml.Drawing;
using Xdr = DocumentFormat.OpenXml.Drawing.Spreadsheet;

namespace Aspose.Cells
{
    /// <summary>
    /// Adds one image part and one one-cell anchor per picture to the sheet's drawing part,
    /// creating and linking that part on first use. Sizes go from points to EMU at 12700 per point,
    /// ids continue after the highest one present, and the image type is guessed from the leading
    /// bytes, with PNG as the fallback.
    /// </summary>
    internal static class SpreadsheetPictures
    {
        public static void Write(WorksheetPart part, List<Picture> pictures, Action<OpenXmlElement> placeInSheet)
        {
            var drawings = part.DrawingsPart;
            if (drawings == null)
            {
                drawings = part.AddNewPart<DrawingsPart>();
                placeInSheet(new DocumentFormat.OpenXml.Spreadsheet.Drawing { Id = part.GetIdOfPart(drawings) });
            }
            if (drawings.WorksheetDrawing == null)
                drawings.WorksheetDrawing = new Xdr.WorksheetDrawing();
            var ws = drawings.WorksheetDrawing;
            uint id = ws.Descendants<Xdr.NonVisualDrawingProperties>().Select(p => p.Id?.Value ?? 0).DefaultIfEmpty(0u).Max();

            foreach (var pic in pictures)
            {
                var image = drawings.AddImagePart(ImageType(pic.Data));
                image.FeedData(new MemoryStream(pic.Data));
                long cx = (long)(pic.WidthPt * 12700), cy = (long)(pic.HeightPt * 12700);
                id++;
                ws.Append(new Xdr.OneCellAnchor(
                    new Xdr.FromMarker(new Xdr.ColumnId(pic.Column.ToString()), new Xdr.ColumnOffset("0"),
                        new Xdr.RowId(pic.Row.ToString()), new Xdr.RowOffset("0")),
                    new Xdr.Extent { Cx = cx, Cy = cy },
                    new Xdr.Picture(
                        new Xdr.NonVisualPictureProperties(
                            new Xdr.NonVisualDrawingProperties { Id = id, Name = "Picture " + id, Description = pic.AlternativeText },
                            new Xdr.NonVisualPictureDrawingProperties(new A.PictureLocks { NoChangeAspect = true })),
                        new Xdr.BlipFill(new A.Blip { Embed = drawings.GetIdOfPart(image) }, new A.Stretch(new A.FillRectangle())),
                        new Xdr.ShapeProperties(
                            new A.Transform2D(new A.Offset { X = 0, Y = 0 }, new A.Extents { Cx = cx, Cy = cy }),
                            new A.PresetGeometry(new A.AdjustValueList()) { Preset = A.ShapeTypeValues.Rectangle })),
                    new Xdr.ClientData()));
            }
            ws.Save();
        }

        internal static PartTypeInfo ImageType(byte[] data)
        {
            if (data.Length > 3 && data[0] == 0x89 && data[1] == 'P') return ImagePartType.Png;
            if (data.Length > 2 && data[0] == 0xFF && data[1] == 0xD8) return ImagePartType.Jpeg;
            if (data.Length > 2 && data[0] == 'G' && data[1] == 'I') return ImagePartType.Gif;
            if (data.Length > 2 && data[0] == 'B' && data[1] == 'M') return ImagePartType.Bmp;
            if (data.Length > 2 && (data[0] == 'I' || data[0] == 'M') && data[1] == data[0]) return ImagePartType.Tiff;
            return ImagePartType.Png;
        }
    }
}

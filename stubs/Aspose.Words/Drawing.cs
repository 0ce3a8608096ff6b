// Stand-in for Aspose.Words.Drawing (Shape, ShapeType, HorizontalAlignment). A shape is a run
// holding a drawing: a DrawingML picture (images) or a VML shape (text boxes, whose w:txbxContent
// paragraphs are the shape's child nodes). Sizes are in points.
using System;
using System.Drawing;
using System.Globalization;
using System.Linq;
using DocumentFormat.OpenXml;
using V = DocumentFormat.OpenXml.Vml;
using W = DocumentFormat.OpenXml.Wordprocessing;
using Dw = DocumentFormat.OpenXml.Drawing.Wordprocessing;
using A = DocumentFormat.OpenXml.Drawing;

namespace Aspose.Words.Drawing
{
    public enum ShapeType { TextBox = 202 }

    public enum HorizontalAlignment { Right }

    public class Shape : CompositeNode
    {
        private const double EmuPerPoint = 12700;

        internal Shape()
        {
        }

        public Shape(Document doc, ShapeType shapeType)
        {
            // The shape type argument is ignored: every shape made here is a floating VML text box
            // of zero size with empty text content, while Aspose.Words builds a shape of the type
            // passed.
            Bind(doc, new W.Run(new W.Picture(
                "<w:pict xmlns:w=\"http://schemas.openxmlformats.org/wordprocessingml/2006/main\" xmlns:v=\"urn:schemas-microsoft-com:vml\">" +
                "<v:shape type=\"#_x0000_t202\" style=\"position:absolute;width:0pt;height:0pt\"><v:textbox><w:txbxContent/></v:textbox></v:shape></w:pict>")));
        }

        public override NodeType NodeType => NodeType.Shape;

        internal override OpenXmlElement Box => El.Descendants<W.TextBoxContent>().FirstOrDefault();

        private V.Shape Vml => El.Descendants<V.Shape>().FirstOrDefault();

        public double Width
        {
            get => Size(true);
            set => Size(true, value);
        }

        public double Height
        {
            get => Size(false);
            set => Size(false, value);
        }

        public string AlternativeText
        {
            set
            {
                var docPr = El.Descendants<Dw.DocProperties>().FirstOrDefault();
                if (docPr != null) docPr.Description = value;
                else if (Vml != null) Vml.Alternate = value;
            }
        }

        public HorizontalAlignment HorizontalAlignment
        {
            // The value passed is ignored and "right" is always written into the VML style; a
            // DrawingML picture gets nothing. Aspose.Words sets the given alignment on any shape.
            set => VmlStyle("mso-position-horizontal", "right");
        }

        public Color FillColor
        {
            set
            {
                if (Vml != null) Vml.FillColor = $"#{value.R:X2}{value.G:X2}{value.B:X2}";
            }
        }

        public int ZOrder
        {
            set => VmlStyle("z-index", value.ToString(CultureInfo.InvariantCulture));
        }

        private double Size(bool width)
        {
            var extent = El.Descendants<Dw.Extent>().FirstOrDefault();
            if (extent != null) return (width ? extent.Cx.Value : extent.Cy.Value) / EmuPerPoint;
            string value = VmlStyle(width ? "width" : "height", null) ?? "0pt";
            return double.TryParse(value.Replace("pt", ""), NumberStyles.Float, CultureInfo.InvariantCulture, out double points) ? points : 0;
        }

        private void Size(bool width, double points)
        {
            long emu = (long)Math.Round(points * EmuPerPoint);
            foreach (var extent in El.Descendants<Dw.Extent>())
            {
                if (width) extent.Cx = emu; else extent.Cy = emu;
            }
            foreach (var extent in El.Descendants<A.Extents>())
            {
                if (width) extent.Cx = emu; else extent.Cy = emu;
            }
            VmlStyle(width ? "width" : "height", points.ToString(CultureInfo.InvariantCulture) + "pt");
        }

        /// <summary>Reads (value null) or sets one entry of the VML shape's style.</summary>
        private string VmlStyle(string key, string value)
        {
            var shape = Vml;
            if (shape == null) return null;
            var entries = (shape.Style?.Value ?? "").Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(e => e.Split(new[] { ':' }, 2)).Where(e => e.Length == 2).ToList();
            var entry = entries.FirstOrDefault(e => e[0].Trim() == key);
            if (value == null) return entry?[1].Trim();
            if (entry != null) entry[1] = value; else entries.Add(new[] { key, value });
            shape.Style = string.Join(";", entries.Select(e => e[0] + ":" + e[1]));
            return value;
        }
    }
}

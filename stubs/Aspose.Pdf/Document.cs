// Stand-in for Aspose.Pdf.Document and its pages, held as a PDFsharp document. Text stamps added
// through page headers are drawn in Helvetica when the document is saved; XPS output holds blank
// pages (no renderer here).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using AsposeStandIn;
using PdfSharp.Drawing;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;

namespace Aspose.Pdf
{
    public enum SaveFormat
    {
        Pdf,
        Xps
    }

    public class License
    {
        /// <summary>Reads the stream it is given and unlocks nothing.</summary>
        public void SetLicense(Stream stream)
        {
            stream.CopyTo(Stream.Null);
        }
    }

    public class PageInfo
    {
        public double Width { get; set; } = 595;
        public double Height { get; set; } = 842;
        public bool IsLandscape { get; set; }
    }

    public class Rectangle
    {
        public Rectangle(double llx, double lly, double urx, double ury)
        {
            LLX = llx;
            LLY = lly;
            URX = urx;
            URY = ury;
        }

        public double LLX { get; private set; }
        public double LLY { get; private set; }
        public double URX { get; private set; }
        public double URY { get; private set; }
    }

    /// <summary>An image given by its data; pages take the stream itself.</summary>
    public class Image
    {
        public Stream ImageStream { get; set; }
    }

    public class Document : IDisposable
    {
        internal PdfDocument Pdf;

        public Document()
        {
            Pdf = new PdfDocument();
            Init();
        }

        public Document(string filename)
        {
            Pdf = PdfFiles.Open(File.ReadAllBytes(filename), PdfDocumentOpenMode.Modify);
            Init();
        }

        /// <summary>Reads the whole stream, from its start when it can seek.</summary>
        public Document(Stream input)
        {
            Pdf = PdfFiles.Open(PdfFiles.ReadAll(input), PdfDocumentOpenMode.Modify);
            Init();
        }

        private void Init()
        {
            Pages = new PageCollection(this);
            Form = new Forms.Form(this);
        }

        public PageCollection Pages { get; private set; }
        public Forms.Form Form { get; private set; }
        public PageInfo PageInfo { get; } = new PageInfo();

        public void Save(string outputFileName)
        {
            using (var fs = File.Create(outputFileName))
                Save(fs);
        }

        /// <summary>Writes the document at the stream's current position.</summary>
        public void Save(Stream outputStream)
        {
            Save(outputStream, SaveFormat.Pdf);
        }

        public void Save(Stream outputStream, SaveFormat format)
        {
            if (format == SaveFormat.Xps)
            {
                PlainFiles.WriteXps(outputStream, Pdf.PageCount);
                return;
            }
            foreach (var page in Pages)
                page.DrawStamps();
            if (Pdf.PageCount == 0)
                Pdf.AddPage();
            // Written apart first, so the file's offsets count from its own header even when the
            // stream already holds other bytes.
            var ms = new MemoryStream();
            Pdf.Save(ms, false);
            var bytes = ms.ToArray();
            outputStream.Write(bytes, 0, bytes.Length);
            // PDFsharp saves a document once only; the saved file is opened again to stay editable.
            Pdf.Dispose();
            Pdf = PdfFiles.Open(bytes, PdfDocumentOpenMode.Modify);
        }

        public void Dispose()
        {
            Pdf?.Dispose();
            Pdf = null;
        }
    }

    public class PageCollection : IEnumerable<Page>
    {
        private readonly Document m_Owner;

        internal PageCollection(Document owner)
        {
            m_Owner = owner;
        }

        public int Count => m_Owner.Pdf.PageCount;

        /// <summary>A new empty page of the document's page size.</summary>
        public Page Add()
        {
            var page = m_Owner.Pdf.AddPage();
            page.Width = XUnit.FromPoint(m_Owner.PageInfo.Width);
            page.Height = XUnit.FromPoint(m_Owner.PageInfo.Height);
            return Page.For(page, m_Owner);
        }

        /// <summary>Appends copies of the other document's pages.</summary>
        public void Add(PageCollection pages)
        {
            var ms = new MemoryStream();
            // Saving the other document draws its pending header stamps into it and replaces its
            // PDF with a reopened copy, so Page objects taken from it earlier no longer point at
            // its pages; Aspose.Pdf copies pages without changing the source.
            pages.m_Owner.Save(ms);
            using (var source = PdfFiles.Open(ms.ToArray(), PdfDocumentOpenMode.Import))
                foreach (PdfPage page in source.Pages)
                    m_Owner.Pdf.AddPage(page);
        }

        public IEnumerator<Page> GetEnumerator() =>
            m_Owner.Pdf.Pages.Cast<PdfPage>().Select(p => Page.For(p, m_Owner)).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class Page
    {
        private static readonly ConditionalWeakTable<PdfPage, Page> s_Pages = new ConditionalWeakTable<PdfPage, Page>();
        private readonly PdfPage m_Page;
        private readonly Document m_Owner;

        private Page(PdfPage page, Document owner)
        {
            m_Page = page;
            m_Owner = owner;
        }

        internal static Page For(PdfPage page, Document owner) => s_Pages.GetValue(page, p => new Page(p, owner));

        public PageInfo PageInfo { get; } = new PageInfo();
        public HeaderFooter Header { get; set; }

        public Rectangle Rect => new Rectangle(0, 0, m_Page.Width.Point, m_Page.Height.Point);

        public void SetPageSize(double width, double height)
        {
            m_Page.Width = XUnit.FromPoint(width);
            m_Page.Height = XUnit.FromPoint(height);
        }

        /// <summary>Draws the image, read from the stream's start, fitted into the rectangle.</summary>
        public void AddImage(Stream imageStream, Rectangle imageRect)
        {
            if (imageStream.CanSeek) imageStream.Position = 0;
            var data = new MemoryStream();
            imageStream.CopyTo(data);
            data.Position = 0;
            using (var image = LoadImage(data))
            using (var gfx = XGraphics.FromPdfPage(m_Page))
            {
                double boxW = imageRect.URX - imageRect.LLX, boxH = imageRect.URY - imageRect.LLY;
                double scale = Math.Min(boxW / image.PointWidth, boxH / image.PointHeight);
                double w = image.PointWidth * scale, h = image.PointHeight * scale;
                double x = imageRect.LLX + (boxW - w) / 2;
                double top = m_Page.Height.Point - imageRect.URY + (boxH - h) / 2;
                gfx.DrawImage(image, x, top, w, h);
            }
        }

        /// <summary>PDFsharp reads PNG, JPEG and BMP; other formats go through System.Drawing as PNG.</summary>
        private static XImage LoadImage(MemoryStream data)
        {
            try
            {
                return XImage.FromStream(data);
            }
            catch (InvalidOperationException)
            {
                data.Position = 0;
                var png = new MemoryStream();
                using (var bitmap = System.Drawing.Image.FromStream(data))
                    bitmap.Save(png, System.Drawing.Imaging.ImageFormat.Png);
                png.Position = 0;
                return XImage.FromStream(png);
            }
        }

        /// <summary>Draws the header's text fragments not drawn yet at the top of the page.</summary>
        internal void DrawStamps()
        {
            var fragments = Header?.Paragraphs.Items.OfType<Text.TextFragment>().Where(f => !f.Drawn).ToList();
            if (fragments == null || fragments.Count == 0) return;
            var lines = fragments.SelectMany(f => f.Text.Replace("\r\n", "\n").Split('\n').Select(l => new KeyValuePair<Text.TextFragment, string>(f, l)))
                .Where(l => l.Value.Length > 0).ToList();
            const double size = 10, leading = 12, margin = 20;
            double width = m_Page.Width.Point, y = m_Page.Height.Point - margin - size;
            var content = new StringBuilder("Q q\n");
            foreach (var line in lines)
            {
                var f = line.Key;
                // The width is estimated at 0.52 of the font size per character rather than
                // measured, so right- and center-aligned text lands only near where Aspose.Pdf,
                // which measures glyphs, puts it. For example, a 20-character line at size 10
                // counts as 104 points, so on a 595-point page right alignment starts at x = 595 -
                // 20 - 104 = 471.
                double textWidth = line.Value.Length * size * 0.52;
                double x = f.HorizontalAlignment == HorizontalAlignment.Right ? width - margin - textWidth :
                    f.HorizontalAlignment == HorizontalAlignment.Center ? (width - textWidth) / 2 : margin;
                var bg = f.TextState.BackgroundColor;
                if (bg != null)
                    content.Append(bg.Operator("rg")).Append(' ').Append(Num(x - 2)).Append(' ').Append(Num(y - 3)).Append(' ')
                        .Append(Num(textWidth + 4)).Append(' ').Append(Num(leading)).Append(" re f\n");
                // Characters above U+00FF are written as '?' and control characters as spaces, and
                // the font is always Helvetica at 10 points; Aspose.Pdf takes the font and size
                // from the fragment's text state and can show any character its font holds.
                content.Append("BT /FStamp ").Append(Num(size)).Append(" Tf ").Append((f.TextState.ForegroundColor ?? Color.Black).Operator("rg"))
                    .Append(' ').Append(Num(x)).Append(' ').Append(Num(y)).Append(" Td (").Append(PdfFiles.Escape(line.Value)).Append(") Tj ET\n");
                y -= leading;
            }
            content.Append("Q");

            var resources = m_Page.Resources;
            var fonts = resources.Elements.GetDictionary("/Font");
            if (fonts == null)
            {
                fonts = new PdfDictionary(m_Owner.Pdf);
                resources.Elements["/Font"] = fonts;
            }
            var font = new PdfDictionary(m_Owner.Pdf);
            font.Elements.SetName("/Type", "/Font");
            font.Elements.SetName("/Subtype", "/Type1");
            font.Elements.SetName("/BaseFont", "/Helvetica");
            font.Elements.SetName("/Encoding", "/WinAnsiEncoding");
            m_Owner.Pdf.Internals.AddObject(font);
            fonts.Elements["/FStamp"] = font.Reference;

            var enc = Encoding.GetEncoding(1252);
            m_Page.Contents.PrependContent().CreateStream(enc.GetBytes("q\n"));
            m_Page.Contents.AppendContent().CreateStream(enc.GetBytes(content.ToString()));
            foreach (var f in fragments) f.Drawn = true;
        }

        private static string Num(double d) => d.ToString("0.##", CultureInfo.InvariantCulture);
    }

    public enum HorizontalAlignment
    {
        None,
        Left,
        Center,
        Right
    }

    public class Color
    {
        private readonly double m_R, m_G, m_B;

        private Color(double r, double g, double b)
        {
            m_R = r;
            m_G = g;
            m_B = b;
        }

        /// <summary>
        /// Only these three colours exist here, and Black is internal; Aspose.Pdf.Color offers many
        /// more named colours and FromRgb.
        /// </summary>
        public static Color White { get; } = new Color(1, 1, 1);
        public static Color Red { get; } = new Color(1, 0, 0);
        internal static Color Black { get; } = new Color(0, 0, 0);

        internal string Operator(string op) =>
            string.Format(CultureInfo.InvariantCulture, "{0} {1} {2} {3}", m_R, m_G, m_B, op);
    }

    public abstract class BaseParagraph
    {
        public HorizontalAlignment HorizontalAlignment { get; set; }
    }

    public class Paragraphs
    {
        internal readonly List<BaseParagraph> Items = new List<BaseParagraph>();

        public void Add(BaseParagraph paragraph)
        {
            Items.Add(paragraph);
        }
    }

    public class HeaderFooter
    {
        public Paragraphs Paragraphs { get; } = new Paragraphs();
    }

    /// <summary>The document information dictionary: standard entries and custom keys.</summary>
    public class DocumentInfo
    {
        private readonly PdfDocumentInformation m_Info;

        public DocumentInfo(Document document)
        {
            m_Info = document.Pdf.Info;
        }

        public string Author { get => m_Info.Author; set => m_Info.Author = value; }
        public string Title { get => m_Info.Title; set => m_Info.Title = value; }
        public string Subject { get => m_Info.Subject; set => m_Info.Subject = value; }
        public string Keywords { get => m_Info.Keywords; set => m_Info.Keywords = value; }
        public DateTime CreationDate { get => m_Info.CreationDate; set => m_Info.CreationDate = value; }
        public DateTime ModDate { get => m_Info.ModificationDate; set => m_Info.ModificationDate = value; }

        public bool ContainsKey(string key) => m_Info.Elements.ContainsKey(PdfFiles.Name(key));

        public void Add(string key, string value)
        {
            if (ContainsKey(key)) throw new ArgumentException("An entry with the same key already exists: " + key);
            m_Info.Elements.SetString(PdfFiles.Name(key), value);
        }
    }

    internal static class PdfFiles
    {
        public static byte[] ReadAll(Stream input)
        {
            if (input.CanSeek) input.Position = 0;
            var ms = new MemoryStream();
            input.CopyTo(ms);
            return ms.ToArray();
        }

        /// <summary>
        /// Opens PDF data. Data holding other bytes before the PDF (a stream the PDF was written
        /// after) is read from its last PDF header that opens.
        /// </summary>
        public static PdfDocument Open(byte[] data, PdfDocumentOpenMode mode)
        {
            var starts = new List<int>();
            var marker = Encoding.ASCII.GetBytes("%PDF-");
            for (int i = 0; i <= data.Length - marker.Length; i++)
                if (data[i] == marker[0] && data[i + 1] == marker[1] && data[i + 2] == marker[2] && data[i + 3] == marker[3] && data[i + 4] == marker[4])
                    starts.Add(i);
            Exception first = null;
            foreach (int start in starts.AsEnumerable().Reverse())
            {
                try
                {
                    return PdfReader.Open(new MemoryStream(data, start, data.Length - start), mode);
                }
                catch (Exception ex)
                {
                    first = first ?? ex;
                }
            }
            throw new InvalidDataException("The data is not a PDF document", first);
        }

        /// <summary>A PDF name for the key: a slash, then the key with spaces and delimiters escaped.</summary>
        public static string Name(string key)
        {
            var sb = new StringBuilder("/");
            foreach (char c in key)
                sb.Append(c <= ' ' || c > '~' || "()<>[]{}/%#".IndexOf(c) >= 0 ? "#" + ((int)c & 0xFF).ToString("X2") : c.ToString());
            return sb.ToString();
        }

        public static string Escape(string s)
        {
            var sb = new StringBuilder();
            foreach (char c in s)
            {
                if (c == '(' || c == ')' || c == '\\') sb.Append('\\');
                sb.Append(c < ' ' ? ' ' : c > '\u00ff' ? '?' : c);
            }
            return sb.ToString();
        }
    }
}

namespace Aspose.Pdf.Text
{
    public class TextState
    {
        public Color BackgroundColor { get; set; }
        public Color ForegroundColor { get; set; }
    }

    public class TextFragment : BaseParagraph
    {
        public TextFragment(string text)
        {
            Text = text ?? "";
        }

        public string Text { get; set; }
        public TextState TextState { get; } = new TextState();
        internal bool Drawn;
    }
}

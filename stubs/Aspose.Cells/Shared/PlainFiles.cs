// Shared by the Aspose.Cells, Aspose.Slides and Aspose.Pdf stand-ins: plain output in formats that
// would otherwise need a renderer. A PDF holds the text lines in a standard font; an XPS holds
// blank pages, one for each page of the source; ODS and ODP hold the values and text only.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security;
using System.Text;

namespace AsposeStandIn
{
    /// <summary>
    /// Builds each format as literal text. For a PDF, lines are wrapped at 95 characters and cut
    /// into 50-line sheets, and every source page gives at least one sheet. Objects are numbered
    /// catalog 1, page tree 2 and font 3, then a page and content pair for each sheet. The xref
    /// table is built from the byte offsets recorded as each object is written. ODS and ODP content
    /// is zipped behind an uncompressed mimetype entry.
    /// </summary>
    internal static class PlainFiles
    {
        private const int LinesPerPage = 50;
        private const int CharsPerLine = 95;

        /// <summary>A PDF with each page's lines in 11pt Helvetica; long pages run onto more pages.</summary>
        public static void WritePdf(Stream output, List<List<string>> pages)
        {
            var sheets = new List<List<string>>();
            foreach (var page in pages.DefaultIfEmpty(new List<string>()))
            {
                var lines = page.SelectMany(Wrap).ToList();
                for (int i = 0; i == 0 || i < lines.Count; i += LinesPerPage)
                    sheets.Add(lines.Skip(i).Take(LinesPerPage).ToList());
            }

            var enc = Encoding.GetEncoding(1252);
            var body = new MemoryStream();
            var offsets = new List<long>();
            Action<string> obj = text =>
            {
                offsets.Add(body.Length);
                var b = enc.GetBytes(offsets.Count + " 0 obj\n" + text + "\nendobj\n");
                body.Write(b, 0, b.Length);
            };
            var head = enc.GetBytes("%PDF-1.4\n%\u00e2\u00e3\u00cf\u00d3\n");
            body.Write(head, 0, head.Length);

            // Sheet i's page object is 4 + 2i and its content stream is 5 + 2i, so two sheets give
            // Kids [4 0 R 6 0 R].
            int first = 4;
            obj("<< /Type /Catalog /Pages 2 0 R >>");
            obj("<< /Type /Pages /Count " + sheets.Count + " /Kids [" +
                string.Join(" ", sheets.Select((s, i) => (first + i * 2) + " 0 R")) + "] >>");
            obj("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>");
            foreach (var lines in sheets)
            {
                var content = new StringBuilder("BT /F1 11 Tf 14 TL 50 792 Td\n");
                foreach (var line in lines)
                    content.Append("T* (").Append(Escape(line)).Append(") Tj\n");
                content.Append("ET");
                // When this runs, offsets.Count objects are already written, so the page becomes
                // object Count + 1 and its content stream Count + 2. For the first sheet that is 4
                // and 5.
                obj("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " + (offsets.Count + 2) + " 0 R >>");
                obj("<< /Length " + enc.GetByteCount(content.ToString()) + " >>\nstream\n" + content + "\nendstream");
            }

            long xref = body.Length;
            var tail = new StringBuilder("xref\n0 " + (offsets.Count + 1) + "\n0000000000 65535 f \n");
            foreach (var o in offsets) tail.Append(o.ToString("D10", CultureInfo.InvariantCulture)).Append(" 00000 n \n");
            tail.Append("trailer\n<< /Size " + (offsets.Count + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
            var t = enc.GetBytes(tail.ToString());
            body.Write(t, 0, t.Length);
            body.Position = 0;
            body.CopyTo(output);
        }

        private static IEnumerable<string> Wrap(string line)
        {
            line = (line ?? "").Replace("\t", "    ");
            foreach (var part in line.Split('\n'))
            {
                var rest = part.TrimEnd('\r');
                do
                {
                    yield return rest.Length > CharsPerLine ? rest.Substring(0, CharsPerLine) : rest;
                    rest = rest.Length > CharsPerLine ? rest.Substring(CharsPerLine) : "";
                } while (rest.Length > 0);
            }
        }

        private static string Escape(string s)
        {
            var sb = new StringBuilder();
            var enc = Encoding.GetEncoding(1252, EncoderFallback.ReplacementFallback, DecoderFallback.ReplacementFallback);
            // The round trip through Windows-1252 turns characters that encoding lacks into '?'.
            // After that, control characters become spaces and the PDF string delimiters are
            // escaped.
            foreach (char c in enc.GetString(enc.GetBytes(s)))
            {
                if (c == '(' || c == ')' || c == '\\') sb.Append('\\');
                sb.Append(c < ' ' ? ' ' : c);
            }
            return sb.ToString();
        }

        /// <summary>An XPS package of blank US Letter pages (no fonts are here to draw text with).</summary>
        public static void WriteXps(Stream output, int pageCount)
        {
            const string ns = "http://schemas.microsoft.com/xps/2005/06";
            pageCount = Math.Max(1, pageCount);
            using (var zip = new ZipArchive(new NonClosing(output), ZipArchiveMode.Create))
            {
                Entry(zip, "[Content_Types].xml", "<?xml version=\"1.0\" encoding=\"utf-8\"?><Types xmlns=\"http://schemas.openxmlformats.org/package/2006/content-types\">" +
                    "<Default Extension=\"rels\" ContentType=\"application/vnd.openxmlformats-package.relationships+xml\"/>" +
                    "<Default Extension=\"fdseq\" ContentType=\"application/vnd.ms-package.xps-fixeddocumentsequence+xml\"/>" +
                    "<Default Extension=\"fdoc\" ContentType=\"application/vnd.ms-package.xps-fixeddocument+xml\"/>" +
                    "<Default Extension=\"fpage\" ContentType=\"application/vnd.ms-package.xps-fixedpage+xml\"/></Types>");
                Entry(zip, "_rels/.rels", "<?xml version=\"1.0\" encoding=\"utf-8\"?><Relationships xmlns=\"http://schemas.openxmlformats.org/package/2006/relationships\">" +
                    "<Relationship Id=\"R0\" Type=\"http://schemas.microsoft.com/xps/2005/06/fixedrepresentation\" Target=\"/FixedDocSeq.fdseq\"/></Relationships>");
                Entry(zip, "FixedDocSeq.fdseq", "<FixedDocumentSequence xmlns=\"" + ns + "\"><DocumentReference Source=\"/Documents/1/FixedDoc.fdoc\"/></FixedDocumentSequence>");
                Entry(zip, "Documents/1/FixedDoc.fdoc", "<FixedDocument xmlns=\"" + ns + "\">" +
                    string.Concat(Enumerable.Range(1, pageCount).Select(i => "<PageContent Source=\"/Documents/1/Pages/" + i + ".fpage\"/>")) + "</FixedDocument>");
                for (int i = 1; i <= pageCount; i++)
                    Entry(zip, "Documents/1/Pages/" + i + ".fpage", "<FixedPage Width=\"816\" Height=\"1056\" xmlns=\"" + ns + "\" xml:lang=\"und\"/>");
            }
        }

        /// <summary>An OpenDocument spreadsheet holding the sheets' values.</summary>
        public static void WriteOds(Stream output, List<KeyValuePair<string, List<List<object>>>> sheets)
        {
            var body = new StringBuilder();
            foreach (var sheet in sheets)
            {
                body.Append("<table:table table:name=\"").Append(X(sheet.Key)).Append("\">");
                int columns = Math.Max(1, sheet.Value.Select(r => r.Count).DefaultIfEmpty(0).Max());
                body.Append("<table:table-column table:number-columns-repeated=\"").Append(columns).Append("\"/>");
                foreach (var row in sheet.Value.DefaultIfEmpty(new List<object>()))
                {
                    body.Append("<table:table-row>");
                    foreach (var v in row.DefaultIfEmpty(null))
                        body.Append(OdsCell(v));
                    body.Append("</table:table-row>");
                }
                body.Append("</table:table>");
            }
            WriteOdf(output, "application/vnd.oasis.opendocument.spreadsheet", "<office:spreadsheet>" + body + "</office:spreadsheet>", null);
        }

        private static string OdsCell(object v)
        {
            var inv = CultureInfo.InvariantCulture;
            switch (v)
            {
                case null: return "<table:table-cell/>";
                case bool b: return "<table:table-cell office:value-type=\"boolean\" office:boolean-value=\"" + (b ? "true" : "false") + "\"><text:p>" + (b ? "TRUE" : "FALSE") + "</text:p></table:table-cell>";
                case DateTime d: return "<table:table-cell office:value-type=\"date\" office:date-value=\"" + d.ToString("yyyy-MM-ddTHH:mm:ss", inv) + "\"><text:p>" + X(d.ToString(inv)) + "</text:p></table:table-cell>";
                case string s: return "<table:table-cell office:value-type=\"string\">" + Paragraphs(s) + "</table:table-cell>";
                default:
                    string n = Convert.ToDouble(v, inv).ToString("R", inv);
                    return "<table:table-cell office:value-type=\"float\" office:value=\"" + n + "\"><text:p>" + n + "</text:p></table:table-cell>";
            }
        }

        /// <summary>An OpenDocument presentation: one page a slide, its text in one frame.</summary>
        public static void WriteOdp(Stream output, List<KeyValuePair<string, List<string>>> slides)
        {
            var body = new StringBuilder();
            int n = 0;
            foreach (var slide in slides)
            {
                n++;
                body.Append("<draw:page draw:name=\"").Append(X(string.IsNullOrEmpty(slide.Key) ? "page" + n : slide.Key)).Append("\" draw:master-page-name=\"Default\">");
                body.Append("<draw:frame svg:x=\"1cm\" svg:y=\"1cm\" svg:width=\"26cm\" svg:height=\"17cm\"><draw:text-box>");
                foreach (var p in slide.Value) body.Append("<text:p>").Append(X(p)).Append("</text:p>");
                body.Append("</draw:text-box></draw:frame></draw:page>");
            }
            string styles = "<office:automatic-styles><style:page-layout style:name=\"PM1\"><style:page-layout-properties fo:page-width=\"28cm\" fo:page-height=\"21cm\"/></style:page-layout></office:automatic-styles>" +
                "<office:master-styles><style:master-page style:name=\"Default\" style:page-layout-name=\"PM1\"/></office:master-styles>";
            WriteOdf(output, "application/vnd.oasis.opendocument.presentation", "<office:presentation>" + body + "</office:presentation>", styles);
        }

        private const string OdfNs = " xmlns:office=\"urn:oasis:names:tc:opendocument:xmlns:office:1.0\" xmlns:style=\"urn:oasis:names:tc:opendocument:xmlns:style:1.0\"" +
            " xmlns:text=\"urn:oasis:names:tc:opendocument:xmlns:text:1.0\" xmlns:table=\"urn:oasis:names:tc:opendocument:xmlns:table:1.0\"" +
            " xmlns:draw=\"urn:oasis:names:tc:opendocument:xmlns:drawing:1.0\" xmlns:fo=\"urn:oasis:names:tc:opendocument:xmlns:xsl-fo-compatible:1.0\"" +
            " xmlns:svg=\"urn:oasis:names:tc:opendocument:xmlns:svg-compatible:1.0\" office:version=\"1.2\"";

        private static void WriteOdf(Stream output, string mimeType, string body, string styles)
        {
            using (var zip = new ZipArchive(new NonClosing(output), ZipArchiveMode.Create))
            {
                // ODF needs the mimetype entry to come first and to be stored without compression.
                using (var w = new StreamWriter(zip.CreateEntry("mimetype", CompressionLevel.NoCompression).Open(), new UTF8Encoding(false)))
                    w.Write(mimeType);
                Entry(zip, "META-INF/manifest.xml", "<?xml version=\"1.0\" encoding=\"UTF-8\"?><manifest:manifest xmlns:manifest=\"urn:oasis:names:tc:opendocument:xmlns:manifest:1.0\" manifest:version=\"1.2\">" +
                    "<manifest:file-entry manifest:full-path=\"/\" manifest:media-type=\"" + mimeType + "\"/>" +
                    "<manifest:file-entry manifest:full-path=\"content.xml\" manifest:media-type=\"text/xml\"/>" +
                    (styles != null ? "<manifest:file-entry manifest:full-path=\"styles.xml\" manifest:media-type=\"text/xml\"/>" : "") + "</manifest:manifest>");
                Entry(zip, "content.xml", "<?xml version=\"1.0\" encoding=\"UTF-8\"?><office:document-content" + OdfNs + "><office:body>" + body + "</office:body></office:document-content>");
                if (styles != null)
                    Entry(zip, "styles.xml", "<?xml version=\"1.0\" encoding=\"UTF-8\"?><office:document-styles" + OdfNs + ">" + styles + "</office:document-styles>");
            }
        }

        private static string Paragraphs(string s) =>
            string.Concat((s ?? "").Replace("\r\n", "\n").Split('\n').Select(p => "<text:p>" + X(p) + "</text:p>"));

        private static string X(string s) => SecurityElement.Escape(s ?? "");

        private static void Entry(ZipArchive zip, string name, string text)
        {
            using (var w = new StreamWriter(zip.CreateEntry(name).Open(), new UTF8Encoding(false)))
                w.Write(text);
        }

        /// <summary>Lets a zip archive be closed without closing the caller's stream.</summary>
        private class NonClosing : Stream
        {
            private readonly Stream m_Inner;
            public NonClosing(Stream inner) { m_Inner = inner; }
            public override bool CanRead => false;
            public override bool CanSeek => false;
            public override bool CanWrite => true;
            public override long Length => throw new NotSupportedException();
            public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
            public override void Flush() => m_Inner.Flush();
            public override int Read(byte[] buffer, int offset, int count) => throw new NotSupportedException();
            public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
            public override void SetLength(long value) => throw new NotSupportedException();
            public override void Write(byte[] buffer, int offset, int count) => m_Inner.Write(buffer, offset, count);
        }
    }
}

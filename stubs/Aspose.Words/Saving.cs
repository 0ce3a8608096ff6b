// Stand-in for Aspose.Words.SaveFormat and Aspose.Words.Saving. Word 2007+ formats are written
// through the Open XML SDK (see Document.Save). Every other format needs a renderer or a binary
// writer, so it is plain: the document's text only - PDF (text lines, unencrypted), XPS (blank
// pages), PostScript, RTF (also used for .doc, which Word opens), ODT, MHTML and plain text.
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security;
using System.Text;
using AsposeStandIn;
using Aspose.Words.Saving;

namespace Aspose.Words
{
    /// <summary>
    /// Only ten formats exist here, while Aspose's SaveFormat also has HTML, EPUB, image formats
    /// and others.
    /// </summary>
    public enum SaveFormat { Doc, Docx, Docm, Rtf, Odt, Pdf, Xps, Ps, Mhtml, Text }

    internal static class PlainText
    {
        /// <summary>The text of a node: one line a paragraph, field codes, comments and (below a section) headers left out.</summary>
        public static string Of(Node root)
        {
            var sb = new StringBuilder();
            var inCode = new Stack<bool>();
            void Walk(Node node)
            {
                switch (node)
                {
                    case FieldChar f:
                        if (f.NodeType == NodeType.FieldStart) inCode.Push(true);
                        else if (inCode.Count > 0) { inCode.Pop(); if (f.NodeType == NodeType.FieldSeparator) inCode.Push(false); }
                        break;
                    case Run r:
                        if (!inCode.Contains(true)) sb.Append(r.Text);
                        break;
                    case Comment _:
                        break;
                    case HeaderFooter _ when node != root:
                        break;
                    case CompositeNode c:
                        foreach (var k in c.Kids()) Walk(k);
                        if (c is Paragraph) sb.Append("\r\n");
                        break;
                }
            }
            Walk(root);
            return sb.Replace("\v", "\r\n").Replace("\f", "\r\n").ToString();
        }

        public static void Save(Document doc, Stream output, SaveFormat format)
        {
            string text = Of(doc);
            var lines = text.Split(new[] { "\r\n" }, System.StringSplitOptions.None).ToList();
            if (lines.Count > 0 && lines[lines.Count - 1] == "") lines.RemoveAt(lines.Count - 1);
            switch (format)
            {
                case SaveFormat.Pdf:
                    PlainFiles.WritePdf(output, new List<List<string>> { lines });
                    break;
                case SaveFormat.Xps:
                    PlainFiles.WriteXps(output, (lines.Count + 49) / 50);
                    break;
                case SaveFormat.Ps:
                    var ps = new StringBuilder("%!PS-Adobe-3.0\n/Helvetica findfont 11 scalefont setfont\n");
                    for (int i = 0; i == 0 || i < lines.Count; i += 50)
                    {
                        int y = 770;
                        foreach (var line in lines.Skip(i).Take(50))
                            ps.Append("50 ").Append(y -= 14).Append(" moveto (").Append(line.Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)")).Append(") show\n");
                        ps.Append("showpage\n");
                    }
                    Write(output, ps.Append("%%EOF\n").ToString(), Encoding.GetEncoding(1252));
                    break;
                case SaveFormat.Doc:
                case SaveFormat.Rtf:
                    var rtf = new StringBuilder(@"{\rtf1\ansi\deff0{\fonttbl{\f0 Times New Roman;}}\f0\fs24 ");
                    foreach (var line in lines)
                    {
                        foreach (char c in line)
                        {
                            if (c == '\\' || c == '{' || c == '}') rtf.Append('\\').Append(c);
                            else if (c > 127) rtf.Append(@"\u").Append((short)c).Append('?');
                            else rtf.Append(c);
                        }
                        rtf.Append(@"\par ");
                    }
                    Write(output, rtf.Append('}').ToString(), Encoding.ASCII);
                    break;
                case SaveFormat.Odt:
                    WriteOdt(output, lines);
                    break;
                case SaveFormat.Mhtml:
                    Write(output, "MIME-Version: 1.0\r\nContent-Type: multipart/related; boundary=\"part\"; type=\"text/html\"\r\n\r\n--part\r\n" +
                        "Content-Type: text/html; charset=\"utf-8\"\r\nContent-Transfer-Encoding: 8bit\r\n\r\n<html><body>" +
                        string.Concat(lines.Select(l => "<p>" + SecurityElement.Escape(l) + "</p>")) + "</body></html>\r\n--part--\r\n", new UTF8Encoding(false));
                    break;
                default:
                    Write(output, text, new UTF8Encoding(false));
                    break;
            }
        }

        private static void Write(Stream output, string text, Encoding encoding)
        {
            var bytes = encoding.GetBytes(text);
            output.Write(bytes, 0, bytes.Length);
        }

        private static void WriteOdt(Stream output, List<string> lines)
        {
            const string ns = " xmlns:office=\"urn:oasis:names:tc:opendocument:xmlns:office:1.0\" xmlns:text=\"urn:oasis:names:tc:opendocument:xmlns:text:1.0\" office:version=\"1.2\"";
            using (var ms = new MemoryStream())
            {
                using (var zip = new ZipArchive(ms, ZipArchiveMode.Create, true))
                {
                    void Entry(string name, string content, CompressionLevel level)
                    {
                        using (var w = new StreamWriter(zip.CreateEntry(name, level).Open(), new UTF8Encoding(false))) w.Write(content);
                    }
                    Entry("mimetype", "application/vnd.oasis.opendocument.text", CompressionLevel.NoCompression);
                    Entry("META-INF/manifest.xml", "<?xml version=\"1.0\" encoding=\"UTF-8\"?><manifest:manifest xmlns:manifest=\"urn:oasis:names:tc:opendocument:xmlns:manifest:1.0\" manifest:version=\"1.2\">" +
                        "<manifest:file-entry manifest:full-path=\"/\" manifest:media-type=\"application/vnd.oasis.opendocument.text\"/>" +
                        "<manifest:file-entry manifest:full-path=\"content.xml\" manifest:media-type=\"text/xml\"/></manifest:manifest>", CompressionLevel.Optimal);
                    Entry("content.xml", "<?xml version=\"1.0\" encoding=\"UTF-8\"?><office:document-content" + ns + "><office:body><office:text>" +
                        string.Concat(lines.Select(l => "<text:p>" + SecurityElement.Escape(l) + "</text:p>")) + "</office:text></office:body></office:document-content>", CompressionLevel.Optimal);
                }
                ms.WriteTo(output);
            }
        }
    }
}

namespace Aspose.Words.Saving
{
    public enum OoxmlCompliance { Ecma376_2006, Iso29500_2008_Transitional }

    public enum PdfCompliance { PdfA1b }

    public enum PdfCustomPropertiesExport { Metadata }

    public enum PdfEncryptionAlgorithm { RC4_128 }

    public enum PdfPermissions { Printing }

    public class SaveOptions
    {
        public SaveFormat SaveFormat { get; set; }

        public static SaveOptions CreateSaveOptions(SaveFormat saveFormat)
        {
            // Only PDF and Docx or Docm get a subclass here, and every other format gets a plain
            // SaveOptions; Aspose returns each format's own options class, such as RtfSaveOptions
            // or TxtSaveOptions.
            SaveOptions options = saveFormat == SaveFormat.Pdf ? new PdfSaveOptions()
                : saveFormat == SaveFormat.Docx || saveFormat == SaveFormat.Docm ? new OoxmlSaveOptions() : new SaveOptions();
            options.SaveFormat = saveFormat;
            return options;
        }
    }

    public class OoxmlSaveOptions : SaveOptions
    {
        public OoxmlSaveOptions()
        {
            SaveFormat = SaveFormat.Docx;
        }

        /// <summary>Kept for the caller; both compliance levels give the same transitional markup here.</summary>
        public OoxmlCompliance Compliance { get; set; }
    }

    /// <summary>The PDF written is plain (see Saving.cs): the settings below are kept but change nothing in it.</summary>
    public class PdfSaveOptions : SaveOptions
    {
        public PdfSaveOptions()
        {
            SaveFormat = SaveFormat.Pdf;
        }

        public PdfEncryptionDetails EncryptionDetails { get; set; }

        public PdfCompliance Compliance { get; set; }

        public OutlineOptions OutlineOptions { get; } = new OutlineOptions();

        public PdfCustomPropertiesExport CustomPropertiesExport { get; set; }

        public bool EmbedFullFonts { get; set; }

        public bool ExportDocumentStructure { get; set; }
    }

    public class OutlineOptions
    {
        public int HeadingsOutlineLevels { get; set; }

        public int ExpandedOutlineLevels { get; set; }
    }

    public class PdfEncryptionDetails
    {
        /// <summary>
        /// The passwords and algorithm are dropped in this stub, while Aspose's class keeps them as
        /// properties and uses them to encrypt the PDF.
        /// </summary>
        public PdfEncryptionDetails(string userPassword, string ownerPassword, PdfEncryptionAlgorithm encryptionAlgorithm)
        {
        }

        public PdfPermissions Permissions { get; set; }
    }
}

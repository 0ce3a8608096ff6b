/*
 * Lists the fill-in points a template offers: JSON schema fields, mustache tags in plain text,
 * Word and PowerPoint content, Word bookmarks, slide names, worksheets and named ranges, PDF form
 * fields and XSD element paths, plus the custom styles of Word documents. Each format has a
 * byte-array overload that wraps the bytes in a MemoryStream and passes the stream, or the Aspose
 * object loaded from it, to a second overload that does the work. Plain text, Word and PowerPoint
 * all send their extracted text through the private GetTagList, which uses the instance's shared
 * regex to find {{...}} tags and pair block openers with closers. The Word, PowerPoint and plain
 * style-name readers log and swallow errors and return whatever they gathered, while the other
 * readers let exceptions reach the caller.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Schema;
using Aspose.Words;
using Aspose.Pdf;
using NLog;
using Talrarix.XmlHandling;
using Cybevex.JsonHandling;
using Cybevex.Model;
using Newtonsoft.Json.Schema;
using Aspose.Cells;
using Aspose.Slides;
using Aspose.Slides.Util;
using Document = Aspose.Words.Document;
using Style = Aspose.Words.Style;
using StyleType = Aspose.Words.StyleType;
using Underline = Aspose.Words.Underline;
using HeaderFooter = Aspose.Words.HeaderFooter;
using SaveFormat = Aspose.Words.SaveFormat;
using NodeType = Aspose.Words.NodeType;
using Workbook = Aspose.Cells.Workbook;

namespace Cybevex.DocumentInfo
{
    public partial class Inspector
    {
        /// <summary>
        /// Compiled once per instance and reused by every GetTagList call; the lazy .*? stops at
        /// the first closing braces, and because '.' does not match a newline, a tag cannot span
        /// two lines.
        /// </summary>
        private Regex m_MustacheRegex;
        private static readonly Logger m_Log = LogManager.GetCurrentClassLogger();

        public Inspector()
        {
            // The shortest possible match is "{{}}", so GetTagList can always read index 2 of a
            // match without going out of range.
            m_MustacheRegex = new Regex(@"\{\{.*?}}", RegexOptions.Compiled);

            // Runs in the constructor so that licensing is set before any method of this instance
            // loads an Aspose document.
            License.LicenseOptions.SetLicense();
        }

        public List<PlaceholderReference> GetJsonPlaceholderList(byte[] docBytes)
        {
            using (var docStream = new MemoryStream(docBytes))
            {
                return GetJsonPlaceholderList(docStream);
            }
        }

        /// <summary>
        /// Reads the whole stream as a JSON schema; empty or whitespace-only input yields an empty
        /// list, while invalid schema text makes JSchema.Parse throw to the caller. Disposing the
        /// StreamReader also closes the caller's stream.
        /// </summary>
        public List<PlaceholderReference> GetJsonPlaceholderList(Stream ms)
        {
            var result = new List<PlaceholderReference>();
            var placeholders = new List<JsonField>();

            using (var reader = new StreamReader(ms))
            {
                var jsonText = reader.ReadToEnd();

                if (!string.IsNullOrWhiteSpace(jsonText))
                {
                    var schema = JSchema.Parse(jsonText);
                    // SchemaParsing.ParseElement fills placeholders from the parsed schema, and
                    // only each field's Name is carried into the result.
                    SchemaParsing.ParseElement(string.Empty, schema, placeholders, "$");

                    foreach (var item in placeholders)
                    {
                        var placeholder = new PlaceholderReference();
                        placeholder.Name = item.Name;
                        placeholder.Type = PlaceholderType.Json;

                        result.Add(placeholder);
                    }
                }
            }

            return result;
        }

        public List<PlaceholderReference> GetTextPlaceholderList(byte[] docBytes)
        {
            using (var docStream = new MemoryStream(docBytes))
            {
                return GetTextPlaceholderList(docStream);
            }
        }

        /// <summary>
        /// Disposing the reader closes the passed stream as well, so callers cannot reuse it after
        /// this call.
        /// </summary>
        public List<PlaceholderReference> GetTextPlaceholderList(Stream ms)
        {
            var result = new List<PlaceholderReference>();

            // read text file into string.
            using (var reader = new StreamReader(ms))
            {
                GetTagList(reader.ReadToEnd(), result);
            }

            return result;
        }

        public List<PlaceholderReference> GetDocPlaceholderList(byte[] docBytes)
        {
            using (var docStream = new MemoryStream(docBytes))
            {
                return GetDocPlaceholderList(new Document(docStream));
            }
        }

        /// <summary>
        /// Bookmarks are listed first and the mustache tags from the document text follow them.
        /// Nothing removes a tag that has the same name as a bookmark. If anything throws, the
        /// error is logged and the entries gathered up to that point are returned.
        /// </summary>
        public List<PlaceholderReference> GetDocPlaceholderList(Document doc)
        {
            var result = new List<PlaceholderReference>();

            try
            {
                string placeholder = null;

                // The second argument makes the search deep, so bookmarks nested anywhere in the
                // document are found, not just direct children.
                foreach (BookmarkStart item in doc.GetChildNodes(NodeType.BookmarkStart, true))
                {
                    placeholder = item.Name;

                    // Remove the systematic bookmarks that are created for items such as TOC and Headings.
                    if (!placeholder.StartsWith("_", StringComparison.Ordinal))
                    {
                        result.Add(new PlaceholderReference() { Name = placeholder, Type = PlaceholderType.Bookmark });
                    }
                }

                using (var tempDoc = new MemoryStream())
                {
                    // Saving as plain text flattens the body into one string, which is the only
                    // form GetTagList can scan.
                    doc.Save(tempDoc, SaveFormat.Text);

                    if (doc.FirstSection.PageSetup.DifferentFirstPageHeaderFooter)
                    {
                        // leaveOpen is true so disposing the writer does not close tempDoc, which
                        // is still read below. The encoding writes no byte-order mark, which would
                        // otherwise land in the middle of the text, and throws on invalid
                        // characters.
                        using (var writer = new StreamWriter(
                            tempDoc,
                            new UTF8Encoding(false, true),
                            1024,
                            true))
                        {
                            // Aspose Word will not get the Tags from a different first page Header/Footer collection
                            // but we can convert the collection an string and then look at the strings for tags.
                            foreach (HeaderFooter item in doc.FirstSection.HeadersFooters)
                            {
                                // The header and footer text is written at the stream's current
                                // position, so it becomes part of the text scanned together with
                                // the body.
                                writer.Write(item.ToString(SaveFormat.Text));
                            }

                            writer.Flush();
                        }
                    }

                    // Both the save and the writer leave the position past the written data;
                    // without rewinding, the reader would see nothing.
                    tempDoc.Position = 0;

                    using (StreamReader reader = new StreamReader(tempDoc))
                    {
                        GetTagList(reader.ReadToEnd(), result);
                    }
                }
            }
            catch (Exception ex)
            {
                m_Log.Log(LogLevel.Error, ex, "Error getting placeholders from Word document");
            }

            return result;
        }

        public List<PlaceholderReference> GetPptPlaceholderList(byte[] docBytes)
        {
            using (var docStream = new MemoryStream(docBytes))
            {
                return GetPptPlaceholderList(new Presentation(docStream));
            }
        }

        /// <summary>
        /// Tags are read from every text frame first, then each slide with a non-blank name is
        /// added as a Slide placeholder. Errors are logged, and whatever was collected before the
        /// failure is returned.
        /// </summary>
        public List<PlaceholderReference> GetPptPlaceholderList(Presentation ppt)
        {
            var result = new List<PlaceholderReference>();

            var text = new StringBuilder();

            try
            {
                // The false argument leaves master slides out, so only text on the presentation's
                // own slides is scanned.
                foreach (var item in SlideUtil.GetAllTextFrames(ppt, false))
                {
                    // AppendLine puts a line break after each frame, and since the regex does not
                    // cross line breaks, text from two frames can never join into one false tag.
                    text.AppendLine(item.Text);
                }

                GetTagList(text.ToString(), result);

                foreach (var item in ppt.Slides)
                {
                    if (!string.IsNullOrWhiteSpace(item.Name))
                    {
                        result.Add(new PlaceholderReference()
                        {
                            Name = item.Name,
                            Type = PlaceholderType.Slide
                        });
                    }
                }
            }
            catch (Exception ex)
            {
                m_Log.Log(LogLevel.Error, ex, "Error getting placeholders from presentation");
            }

            return result;
        }

        public List<PlaceholderReference> GetExcelPlaceholderList(byte[] docBytes)
        {
            using (var docStream = new MemoryStream(docBytes))
            {
                return GetExcelPlaceholderList(new Workbook(docStream));
            }
        }

        /// <summary>
        /// Worksheet names come first, then named ranges. Neither group is de-duplicated, and this
        /// method has no try/catch, so Aspose errors reach the caller.
        /// </summary>
        public List<PlaceholderReference> GetExcelPlaceholderList(Workbook workbook)
        {
            var result = new List<PlaceholderReference>();

            foreach (var item in workbook.Worksheets)
            {
                result.Add(new PlaceholderReference()
                {
                    Name = item.Name,
                    Type = PlaceholderType.Worksheet
                });
            }

            var ranges = workbook.Worksheets.GetNamedRanges();
            // A workbook without named ranges can give null here, and the check keeps that case
            // from throwing.
            if (ranges != null)
            {
                for (int i = 0; i < ranges.Length; i++)
                {
                    result.Add(new PlaceholderReference()
                    {
                        Name = ranges[i].Name,
                        Type = PlaceholderType.NamedRange
                    });
                }
            }

            return result;
        }

        public List<PlaceholderReference> GetPdfPlaceholderList(byte[] docBytes)
        {
            using (var docStream = new MemoryStream(docBytes))
            {
                return GetPdfPlaceholderList(new Aspose.Pdf.Document(docStream));
            }
        }

        /// <summary>
        /// Each form field of the PDF, by its full name.
        /// </summary>
        public List<PlaceholderReference> GetPdfPlaceholderList(Aspose.Pdf.Document pdf)
        {
            var result = new List<PlaceholderReference>();
            foreach (var field in pdf.Form.Fields)
            {
                result.Add(new PlaceholderReference() { Name = field.FullName, Type = PlaceholderType.PdfField });
            }

            return result;
        }

        public List<PlaceholderReference> GetXsdPlaceholderList(
            byte[] docBytes)
        {
            using (var xsd = new MemoryStream(docBytes))
            {
                return GetXsdPlaceholderList(xsd);
            }
        }

        /// <summary>
        /// Reads the schema, builds a namespace map, picks a root element and flattens the elements
        /// under it into Xml or XmlRepeat placeholders. A schema with no global elements returns an
        /// empty list, and schema errors surface as exceptions because no validation handler is
        /// passed.
        /// </summary>
        public List<PlaceholderReference> GetXsdPlaceholderList(
            Stream xsd)
        {
            // Keyed by namespace URI with the prefix as value, except the "" key added below,
            // which maps the empty prefix to the default namespace URI.
            var xmlns = new Dictionary<string, string>();

            var schemas = new XmlSchemaSet();
            var result = new List<PlaceholderReference>();
            XmlSchema schema = null;
            using (XmlReader reader = XmlReader.Create(xsd))
            {
                schema = XmlSchema.Read(reader, null);
                if (schema.TargetNamespace != null)
                {
                    // The target namespace maps to itself, and because it is added first, the
                    // ContainsKey test below stops any declared prefix from replacing it.
                    xmlns.Add(schema.TargetNamespace, schema.TargetNamespace);
                }
                
                schemas.Add(schema);
            }

            // Compiling resolves types and references across the set before XsdParsing walks it; a
            // schema that does not compile throws here.
            schemas.Compile();

            foreach (var ns in schema.Namespaces.ToArray())
            {
                // Only declarations with both a URI and a prefix are taken, and the first prefix
                // seen for a URI wins.
                if (!string.IsNullOrEmpty(ns.Namespace) && !string.IsNullOrEmpty(ns.Name) && !xmlns.ContainsKey(ns.Namespace))
                {
                    xmlns.Add(ns.Namespace, ns.Name);
                }
            }
            
            var defaultNamespaceUri = schema.Namespaces.ToArray().FirstOrDefault(ns => ns.Name == "");
            if (defaultNamespaceUri != null && !xmlns.ContainsKey(""))
            {
                xmlns.Add("", defaultNamespaceUri.Namespace);
            }

            var fields = new List<XmlField>();

            // The index returned here selects the root below, so it must fall within the schema's
            // global elements.
            int foundBestRoot = XsdParsing.FindBestRootIndex(schemas, schema.TargetNamespace, xmlns);

            if (schema.Elements.Count > 0)
            {
                var mainNode = schema.Elements.Values
                    .OfType<XmlSchemaElement>()
                    .ToArray()[foundBestRoot];

                XsdParsing.ParseElement(
                    schemas,
                    mainNode,
                    schema.TargetNamespace,
                    fields,
                    new List<string>(),
                    XsdParsing.GetNodeDisplayName(mainNode.QualifiedName, xmlns),
                    xmlns,
                    new List<string>(),
                    true,
                    false);

                result.Clear();
                foreach (var item in fields)
                {
                    var placeholder = new PlaceholderReference();
                    placeholder.Name = item.Name;
                    placeholder.Type = PlaceholderType.Xml;
                    // Every field carries the schema's target namespace, which is null for a
                    // schema without one.
                    placeholder.SchemaNamespace = schema.TargetNamespace;

                    if (item.IsRepeated)
                    {
                        placeholder.Type = PlaceholderType.XmlRepeat;
                    }

                    result.Add(placeholder);
                }
            }

            return result;
        }

        /// <summary>
        /// Appends the tags found in sourceText to placeholderList without checking entries already
        /// there. A plain tag is listed once, case-insensitively. A block is listed as its opening
        /// form only once a matching closer is seen. Unmatched closers and openers are listed as
        /// Broken. For example, "{{#A}}{{x}}{{/a}}{{/a}}" gives {{x}} as Mustache, then {{#a}} as
        /// Mustache when the first closer pairs with {{#A}}, and the second closer finds no open
        /// tag, so it changes that same entry to Broken.
        /// </summary>
        private void GetTagList(
            string sourceText,
            List<PlaceholderReference> placeholderList)
        {
            // Holds lower-cased tag text, so {{Name}} and {{NAME}} count as one placeholder.
            var foundTags = new HashSet<string>();
            var tagList = new List<PlaceholderReference>();
            var unclosedTags = new List<string>();

            foreach (Match item in m_MustacheRegex.Matches(sourceText))
            {
                var placeholder = item.Value;

                var lowerInputString = placeholder.ToLowerInvariant();

                // Index 2 is the first character after the opening braces, where '#' marks a block
                // opener and '/' a block closer.
                switch (lowerInputString[2])
                {
                    case '#':
                        // Openers are not listed yet; they wait here until a closer pairs with
                        // them or the final loop marks them Broken.
                        unclosedTags.Add(placeholder);
                        break;
                    case '/':

                        // The closer is rewritten to the opener form so it can be matched against
                        // unclosedTags, and a listed block always shows as {{#...}} in the
                        // closer's letter case.
                        placeholder = "{{#" + placeholder.Substring(3);
                        lowerInputString = placeholder.ToLowerInvariant();

                        var openIndex = unclosedTags.FindIndex(tag =>
                            tag.Equals(placeholder, StringComparison.OrdinalIgnoreCase));

                        if (openIndex > -1)
                        {
                            // Blanking the slot, rather than removing it, keeps the other indexes
                            // stable and stops a later closer from pairing with the same opener;
                            // the final loop skips blank slots.
                            unclosedTags[openIndex] = String.Empty;
                            if (!foundTags.Contains(lowerInputString))
                            {
                                foundTags.Add(lowerInputString);
                                tagList.Add(new PlaceholderReference() { Name = placeholder, Type = PlaceholderType.Mustache });
                            }
                        }
                        else
                        {
                            // Orphaned end tag.
                            var existing = tagList.FirstOrDefault(tag => tag.Name.Equals(placeholder, StringComparison.OrdinalIgnoreCase));
                            if (existing == null)
                            {
                                tagList.Add(new PlaceholderReference() { Name = placeholder, Type = PlaceholderType.Broken });
                            }
                            else
                            {
                                existing.Type = PlaceholderType.Broken;
                            }
                        }

                        break;
                    default:

                        // Check if the item is already in the list and if so don't add again.
                        // this check also needs to be done for block tags as well to remove duplicates.
                        if (!foundTags.Contains(lowerInputString))
                        {
                            foundTags.Add(lowerInputString);

                            tagList.Add(new PlaceholderReference() { Name = placeholder, Type = PlaceholderType.Mustache });
                        }

                        break;
                }
            }

            // Any opener still left here never met a closer, so it is added as Broken, or an entry
            // of the same name is changed to Broken.
            foreach (var orphanedTag in unclosedTags.Where(tag => tag != String.Empty))
            {
                // Unclosed start tag.
                var existing = tagList.FirstOrDefault(tag => tag.Name.Equals(orphanedTag, StringComparison.OrdinalIgnoreCase));
                if (existing == null)
                {
                    tagList.Add(new PlaceholderReference() { Name = orphanedTag, Type = PlaceholderType.Broken });
                }
                else
                {
                    existing.Type = PlaceholderType.Broken;
                }
            }

            placeholderList.AddRange(tagList);
        }

        /// <summary>
        /// All documents are loaded before any style is read, so one unreadable document throws
        /// here, before any style is gathered.
        /// </summary>
        public string[] GetCustomStyles(IEnumerable<DocumentBinary> documents)
        {
            var workingDocs = new List<Document>();

            foreach (var docBin in documents)
            {
                using (var docBuf = new MemoryStream(docBin.Document))
                {
                    workingDocs.Add(new Document(docBuf));
                }
            }

            return GetCustomStyles(workingDocs);
        }

        /// <summary>
        /// Collects custom paragraph and character styles from every document. Errors are logged
        /// and the names gathered so far are still returned.
        /// </summary>
        public string[] GetCustomStyles(IEnumerable<Document> documents)
        {
            List<string> styles = new List<string>();

            // Get all styles.
            try
            {
                foreach (var item in documents)
                {
                    foreach (Style style in item.Styles)
                    {
                        if (!style.BuiltIn && ((style.Type == StyleType.Paragraph) || (style.Type == StyleType.Character)))
                        {
                            // We need to bypass linked character styles.
                            if (string.IsNullOrEmpty(style.LinkedStyleName) || !style.Name.EndsWith(" Char", StringComparison.Ordinal))
                                styles.Add(style.Name);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                m_Log.Log(LogLevel.Error, ex, "Error getting custom styles");
            }

            // order the list of styles alphabetically and then eliminate duplicates.
            // These steps are done to ensure sure the styles are presented to the user in the same order each time.
            return styles.Distinct().OrderBy(s => s).ToArray();
        }

        public StyleDetail[] GetCustomStylesDetail(IEnumerable<DocumentBinary> documents)
        {
            var workingDocs = new List<Document>();

            foreach (var docBin in documents)
            {
                using (var docBuf = new MemoryStream(docBin.Document))
                {
                    workingDocs.Add(new Document(docBuf));
                }
            }

            return GetCustomStylesDetail(workingDocs);
        }

        /// <summary>
        /// Same filter as GetCustomStyles, but each style becomes a StyleDetail, and with no
        /// try/catch any failure reaches the caller. Duplicate removal relies on StyleDetail's own
        /// equality.
        /// </summary>
        public StyleDetail[] GetCustomStylesDetail(IEnumerable<Document> documents)
        {
            var results = new List<StyleDetail>();

            // Get all styles.
            foreach (var item in documents)
            {
                foreach (Style style in item.Styles)
                {
                    if (!style.BuiltIn && ((style.Type == StyleType.Paragraph) || (style.Type == StyleType.Character)))
                    {
                        // We need to bypass linked character styles.
                        if (string.IsNullOrEmpty(style.LinkedStyleName) || !style.Name.EndsWith(" Char", StringComparison.Ordinal))
                        {
                            int color = style.Font.Color.ToArgb();
                            // A zero ARGB value has alpha zero, so an unset colour would read as
                            // fully transparent; it is replaced with opaque black (0xFF000000).
                            if (color == 0)
                                color = -16777216; // black

                            results.Add(new StyleDetail()
                            {
                                Title = style.Name,
                                FontName = style.Font.Name,
                                FontColour = color,
                                Size = (float)style.Font.Size,
                                Bold = style.Font.Bold,
                                Underline = style.Font.Underline != Underline.None,
                                Italic = style.Font.Italic
                            });
                        }
                    }
                }
            }

            // order the list of styles alphabetically and then eliminate duplicates.
            // These steps are done to ensure sure the styles are presented to the user in the same order each time.
            return results.Distinct().OrderBy(s => s.Title).ToArray();
        }
    }
}

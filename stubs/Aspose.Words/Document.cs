// Stand-in for Aspose.Words.Document and its sections, stories and headers/footers. A document is
// an Open XML package held in memory (plain text is read as one paragraph a line; .doc and .rtf
// files are refused). On loading, the body is split at its section breaks into
// section containers (each holding its w:body, its w:sectPr and copies of its headers and
// footers); saving joins them back into the package. Field results are not recomputed and page
// layout is not done: Word does both when it opens the file.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using AsposeStandIn;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Aspose.Words.Fields;
using Aspose.Words.Saving;
using Aspose.Words.Tables;
using Ap = DocumentFormat.OpenXml.ExtendedProperties;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words
{
    public enum HeaderFooterType { HeaderEven, HeaderPrimary, FooterEven, FooterPrimary, HeaderFirst, FooterFirst }

    /// <summary>
    /// Only NewPage is defined here, while Aspose.Words also has Continuous, NewColumn, EvenPage
    /// and OddPage.
    /// </summary>
    public enum SectionStart { NewPage }

    /// <summary>
    /// Only ReadOnly is defined here, while Aspose.Words also has NoProtection, AllowOnlyRevisions,
    /// AllowOnlyComments and AllowOnlyFormFields.
    /// </summary>
    public enum ProtectionType { ReadOnly }

    /// <summary>
    /// KeepDifferentStyles, which Aspose.Words also offers, is not defined in this stub.
    /// </summary>
    public enum ImportFormatMode { UseDestinationStyles, KeepSourceFormatting }

    public class Document : CompositeNode
    {
        /// <summary>Namespace of the stand-in's own section containers and markers; none of it is saved.</summary>
        internal const string Ns = "urn:cybevex:words-stand-in";
        internal const string RelNs = "http://schemas.openxmlformats.org/officeDocument/2006/relationships";

        internal WordprocessingDocument Pkg;
        internal List<KeyValuePair<string, object>> Custom;

        public Document() : this(Blank())
        {
        }

        public Document(string fileName) : this(File.ReadAllBytes(fileName))
        {
        }

        public Document(Stream stream) : this(ReadAll(stream))
        {
        }

        private Document(byte[] data)
        {
            bool isPackage = data.Length > 1 && data[0] == 'P' && data[1] == 'K';
            // Aspose.Words opens Word 97-2003 and RTF files, but this stub throws
            // NotSupportedException for both.
            if ((data.Length > 3 && data[0] == 0xD0 && data[1] == 0xCF && data[2] == 0x11 && data[3] == 0xE0) || Encoding.ASCII.GetString(data, 0, Math.Min(5, data.Length)) == "{\\rtf")
            {
                throw new NotSupportedException("This stand-in reads Word 2007+ documents (.docx, .docm, .dotx) and plain text only.");
            }
            var bytes = isPackage ? data : Blank();
            var stream = new MemoryStream();
            stream.Write(bytes, 0, bytes.Length);
            Pkg = WordprocessingDocument.Open(stream, true);
            Bind(this, new OpenXmlUnknownElement("cx", "doc", Ns));
            Custom = OfficeProperties.ReadCustom(Pkg.CustomFilePropertiesPart);

            var main = Pkg.MainDocumentPart;
            var body = new W.Body();
            foreach (var e in main.Document.Body.ChildElements.ToList())
            {
                e.Remove();
                if (e is W.SectionProperties last)
                {
                    AddSection(body ?? new W.Body(), last);
                    body = null;
                    continue;
                }
                body = body ?? new W.Body();
                body.AppendChild(e);
                var breakProps = (e as W.Paragraph)?.ParagraphProperties?.SectionProperties;
                if (breakProps != null)
                {
                    breakProps.Remove();
                    AddSection(body, breakProps);
                    body = null;
                }
            }
            if (body != null) AddSection(body, new W.SectionProperties());
            Normalize(El, main);

            if (!isPackage)
            {
                // Plain text: one paragraph a line.
                var target = FirstSection.Body;
                target.El.RemoveAllChildren();
                using (var reader = new StreamReader(new MemoryStream(data), Encoding.UTF8, true))
                {
                    for (string line = reader.ReadLine(); line != null; line = reader.ReadLine())
                    {
                        target.AppendChild(new Paragraph(this)).El.AppendChild(new Run(this, line).El);
                    }
                }
            }
        }

        private static byte[] ReadAll(Stream stream)
        {
            var ms = new MemoryStream();
            stream.CopyTo(ms);
            return ms.ToArray();
        }

        private static byte[] Blank()
        {
            var ms = new MemoryStream();
            using (var doc = WordprocessingDocument.Create(ms, WordprocessingDocumentType.Document))
            {
                var main = doc.AddMainDocumentPart();
                main.Document = new W.Document(new W.Body(new W.Paragraph(), new W.SectionProperties(
                    new W.PageSize { Width = 12240, Height = 15840 },
                    new W.PageMargin { Top = 1440, Right = 1440, Bottom = 1440, Left = 1440, Header = 720, Footer = 720, Gutter = 0 })));
                main.AddNewPart<StyleDefinitionsPart>().Styles = new W.Styles(
                    new W.Style(new W.StyleName { Val = "Normal" }, new W.PrimaryStyle()) { Type = W.StyleValues.Paragraph, StyleId = "Normal", Default = true });
            }
            return ms.ToArray();
        }

        private void AddSection(W.Body body, W.SectionProperties props)
        {
            var box = new OpenXmlUnknownElement("cx", "sect", Ns);
            box.AppendChild(body);
            box.AppendChild(props);
            var main = Pkg.MainDocumentPart;
            foreach (var reference in props.Elements<W.HeaderFooterReferenceType>().ToList())
            {
                reference.Remove();
                var part = main.GetPartById(reference.Id);
                var root = part.RootElement.CloneNode(true);
                var type = reference.Type?.Value ?? W.HeaderFooterValues.Default;
                string kind = reference is W.HeaderReference ? "Header" : "Footer";
                string name = kind + (type == W.HeaderFooterValues.First ? "First" : type == W.HeaderFooterValues.Even ? "Even" : "Primary");
                root.SetAttribute(new OpenXmlAttribute("cx", "t", Ns, name));
                box.AppendChild(root);
                ((HeaderFooter)Of(this, root)).Part = part;
                Normalize(root, part);
            }
            El.AppendChild(box);
        }

        /// <summary>
        /// Hyperlinks and simple fields become field-character runs, as the node tree shows fields;
        /// bookmark marks outside paragraphs (beside tables, rows, cells) are moved into the
        /// nearest paragraph, and each bookmark end is marked with its bookmark's name.
        /// </summary>
        private void Normalize(OpenXmlElement root, OpenXmlPart part)
        {
            foreach (var link in root.Descendants<W.Hyperlink>().ToList())
            {
                string target = link.Id?.Value != null
                    ? part.HyperlinkRelationships.FirstOrDefault(h => h.Id == link.Id.Value)?.Uri.OriginalString
                    : null;
                string instr = target != null ? $" HYPERLINK \"{target}\" " : $" HYPERLINK \\l \"{link.Anchor?.Value}\" ";
                ReplaceWithField(link, instr);
            }
            foreach (var field in root.Descendants<W.SimpleField>().ToList())
            {
                ReplaceWithField(field, field.Instruction?.Value ?? "");
            }
            if (root == El)
            {
                W.Paragraph last = null;
                var waiting = new List<OpenXmlElement>();
                foreach (var e in El.Descendants().ToList())
                {
                    if (e is W.Paragraph para)
                    {
                        foreach (var mark in Enumerable.Reverse(waiting))
                        {
                            mark.Remove();
                            if (para.ParagraphProperties != null) para.ParagraphProperties.InsertAfterSelf(mark); else para.PrependChild(mark);
                        }
                        waiting.Clear();
                        last = para;
                    }
                    else if ((e is W.BookmarkStart || e is W.BookmarkEnd) && (e.Parent is W.Body || e.Parent is W.Table || e.Parent is W.TableRow ||
                        e.Parent is W.TableCell || e.Parent is W.SdtContentBlock || e.Parent is W.SdtContentRow || e.Parent is W.SdtContentCell ||
                        e.Parent is W.Header || e.Parent is W.Footer || e.Parent is W.TextBoxContent))
                    {
                        if (e is W.BookmarkEnd && last != null)
                        {
                            e.Remove();
                            last.AppendChild(e);
                        }
                        else
                        {
                            waiting.Add(e);
                        }
                    }
                }
                foreach (var mark in waiting.Where(m => last != null))
                {
                    mark.Remove();
                    last.AppendChild(mark);
                }
                var names = El.Descendants<W.BookmarkStart>().Where(b => b.Id != null)
                    .GroupBy(b => b.Id.Value).ToDictionary(g => g.Key, g => g.First().Name?.Value ?? "");
                foreach (var end in El.Descendants<W.BookmarkEnd>())
                {
                    names.TryGetValue(end.Id?.Value ?? "", out string name);
                    BookmarkEnd.SetName(end, name ?? "");
                }
            }
        }

        private static void ReplaceWithField(OpenXmlElement element, string instr)
        {
            var result = element.ChildElements.Where(c => c is W.Run).Select(c => c.CloneNode(true)).ToList();
            foreach (var e in DocumentBuilder.FieldElements(instr, result, null)) element.InsertBeforeSelf(e);
            element.Remove();
        }

        public override NodeType NodeType => NodeType.Document;

        public NodeCollection<Section> Sections => new NodeCollection<Section>(this, NodeType.Section);

        public Section FirstSection => Sections[0];

        public StyleCollection Styles => new StyleCollection(this);

        public bool HasMacros => Pkg.MainDocumentPart.VbaProjectPart != null;

        public FieldOptions FieldOptions { get; } = new FieldOptions();

        public CustomDocumentProperties CustomDocumentProperties => new CustomDocumentProperties(Custom);

        public BuiltInDocumentProperties BuiltInDocumentProperties => new BuiltInDocumentProperties(Pkg);

        /// <summary>A copy of the whole document, made by saving and loading it again.</summary>
        public override Node Clone(bool isCloneChildren)
        {
            // isCloneChildren is ignored here, so the copy always carries all content. In
            // Aspose.Words, Clone(false) copies only the node itself, without its children.
            var ms = new MemoryStream();
            Save(ms, SaveFormat.Docx);
            return new Document(ms.ToArray());
        }

        public Node ImportNode(Node srcNode, bool isImportChildren, ImportFormatMode importFormatMode) =>
            new NodeImporter(srcNode.Doc, this, importFormatMode).ImportNode(srcNode, isImportChildren);

        public void Protect(ProtectionType type)
        {
            var part = Pkg.MainDocumentPart.DocumentSettingsPart ?? Pkg.MainDocumentPart.AddNewPart<DocumentSettingsPart>();
            var settings = part.Settings ?? (part.Settings = new W.Settings());
            settings.RemoveAllChildren<W.DocumentProtection>();
            // The type argument is ignored and read-only protection is always written.
            // Aspose.Words applies whichever protection type it is given.
            var protection = new W.DocumentProtection { Edit = W.DocumentProtectionValues.ReadOnly, Enforcement = true };
            if (!settings.AddChild(protection, false)) settings.PrependChild(protection);
        }

        /// <summary>List labels are numbered by Word when it lays the document out; nothing to do here.</summary>
        public void UpdateListLabels()
        {
        }

        /// <summary>Field results are computed by Word when it opens the document; they are left as they are.</summary>
        public void UpdateFields()
        {
        }

        /// <summary>No page layout is made (that is rendering).</summary>
        public void UpdatePageLayout()
        {
        }

        /// <summary>Printing needs a printer and a renderer: nothing is printed.</summary>
        public void Print(System.Drawing.Printing.PrinterSettings printerSettings)
        {
        }

        public void Save(string fileName) => Save(fileName, FormatOf(Path.GetExtension(fileName)));

        public void Save(string fileName, SaveFormat saveFormat) => Save(fileName, SaveOptions.CreateSaveOptions(saveFormat));

        public void Save(string fileName, SaveOptions saveOptions)
        {
            using (var file = File.Create(fileName))
            {
                Save(file, saveOptions);
            }
        }

        public void Save(Stream stream, SaveFormat saveFormat) => Save(stream, SaveOptions.CreateSaveOptions(saveFormat));

        public void Save(Stream stream, SaveOptions saveOptions)
        {
            var format = saveOptions.SaveFormat;
            if (format == SaveFormat.Docx || format == SaveFormat.Docm)
            {
                Flush();
                using (var copy = new MemoryStream())
                {
                    using (var clone = Pkg.Clone(copy, true))
                    {
                        var type = format == SaveFormat.Docm ? WordprocessingDocumentType.MacroEnabledDocument : WordprocessingDocumentType.Document;
                        if (clone.DocumentType != type) clone.ChangeDocumentType(type);
                        // Core properties set since loading are not copied by Clone here, so they are set again.
                        clone.PackageProperties.Creator = Pkg.PackageProperties.Creator;
                        clone.PackageProperties.Title = Pkg.PackageProperties.Title;
                    }
                    copy.WriteTo(stream);
                }
            }
            else
            {
                PlainText.Save(this, stream, format);
            }
        }

        private static SaveFormat FormatOf(string extension)
        {
            switch ((extension ?? "").ToLowerInvariant())
            {
                case ".docm": return SaveFormat.Docm;
                case ".doc": return SaveFormat.Doc;
                case ".pdf": return SaveFormat.Pdf;
                case ".rtf": return SaveFormat.Rtf;
                case ".odt": return SaveFormat.Odt;
                case ".xps": return SaveFormat.Xps;
                case ".mht": case ".mhtml": return SaveFormat.Mhtml;
                case ".ps": return SaveFormat.Ps;
                case ".txt": return SaveFormat.Text;
                default: return SaveFormat.Docx;
            }
        }

        /// <summary>Writes the sections back into the package's main part, header and footer parts.</summary>
        private void Flush()
        {
            var main = Pkg.MainDocumentPart;
            var body = new W.Body();
            var used = new HashSet<OpenXmlPart>();
            var headerRoots = new List<OpenXmlElement>();
            var sections = Sections.Cast<Section>().ToList();
            for (int i = 0; i < sections.Count; i++)
            {
                var section = sections[i];
                var blocks = section.Body?.El.ChildElements.Select(e => e.CloneNode(true)).ToList() ?? new List<OpenXmlElement>();
                var props = (W.SectionProperties)section.Props.CloneNode(true);
                foreach (HeaderFooter hf in section.HeadersFooters)
                {
                    var part = hf.PartIn(this);
                    if (!used.Add(part))
                    {
                        part = hf.IsHeader ? (OpenXmlPart)main.AddNewPart<HeaderPart>() : main.AddNewPart<FooterPart>();
                        used.Add(part);
                    }
                    var root = hf.El.CloneNode(true);
                    root.RemoveAttribute("t", Ns);
                    headerRoots.Add(root);
                    var type = hf.Type.ToString().EndsWith("First") ? W.HeaderFooterValues.First
                        : hf.Type.ToString().EndsWith("Even") ? W.HeaderFooterValues.Even : W.HeaderFooterValues.Default;
                    if (part is HeaderPart hp)
                    {
                        hp.Header = (W.Header)root;
                        props.PrependChild(new W.HeaderReference { Type = type, Id = main.GetIdOfPart(part) });
                    }
                    else
                    {
                        ((FooterPart)part).Footer = (W.Footer)root;
                        props.PrependChild(new W.FooterReference { Type = type, Id = main.GetIdOfPart(part) });
                    }
                }
                if (i < sections.Count - 1)
                {
                    var last = blocks.LastOrDefault() as W.Paragraph;
                    if (last == null) blocks.Add(last = new W.Paragraph());
                    (last.ParagraphProperties ?? (last.ParagraphProperties = new W.ParagraphProperties())).SectionProperties = props;
                    body.Append(blocks);
                }
                else
                {
                    body.Append(blocks);
                    body.AppendChild(props);
                }
            }

            FixForSaving(new[] { body }.Concat(headerRoots).ToList());
            main.Document.ReplaceChild(body, main.Document.Body);
            foreach (var part in main.HeaderParts.Cast<OpenXmlPart>().Concat(main.FooterParts).ToList())
            {
                if (!used.Contains(part)) main.DeletePart(part);
            }
            if (Custom.Count > 0 || Pkg.CustomFilePropertiesPart != null)
            {
                OfficeProperties.WriteCustom(Pkg.CustomFilePropertiesPart ?? Pkg.AddCustomFilePropertiesPart(), Custom);
            }
            Pkg.Save();
        }

        /// <summary>
        /// Gives bookmarks and drawings unique ids, pairs each bookmark end with an open start of its
        /// name (dropping ends that have none) and ends every table cell with a paragraph.
        /// </summary>
        private static void FixForSaving(List<OpenXmlElement> roots)
        {
            int id = 0;
            uint drawingId = 0;
            var open = new Dictionary<string, Queue<string>>(StringComparer.OrdinalIgnoreCase);
            foreach (var e in roots.SelectMany(r => r.Descendants()).ToList())
            {
                if (e is W.BookmarkStart start)
                {
                    start.Id = (++id).ToString();
                    string name = start.Name?.Value ?? "";
                    if (!open.ContainsKey(name)) open[name] = new Queue<string>();
                    open[name].Enqueue(start.Id);
                }
                else if (e is W.BookmarkEnd end)
                {
                    string name = BookmarkEnd.NameOf(end);
                    end.RemoveAttribute("n", Ns);
                    if (open.TryGetValue(name, out var starts) && starts.Count > 0) end.Id = starts.Dequeue();
                    else end.Remove();
                }
                else if (e is DocumentFormat.OpenXml.Drawing.Wordprocessing.DocProperties docPr)
                {
                    docPr.Id = ++drawingId;
                }
                else if (e is W.TableCell cell && !(cell.LastChild is W.Paragraph))
                {
                    cell.AppendChild(new W.Paragraph());
                }
            }
        }

        /// <summary>
        /// Records the differences to another version as tracked changes, paragraph by paragraph:
        /// paragraphs only here are marked deleted, paragraphs only in the other are inserted.
        /// </summary>
        public void Compare(Document document, string author, DateTime dateTime)
        {
            // Aspose.Words finds changes inside paragraphs as well. Here, a paragraph whose text
            // differs at all becomes one whole-paragraph deletion plus one whole-paragraph
            // insertion.
            var mine = GetChildNodes(NodeType.Paragraph, true).Cast<Paragraph>().ToList();
            var theirs = document.GetChildNodes(NodeType.Paragraph, true).Cast<Paragraph>().ToList();
            var a = mine.Select(p => p.GetText()).ToList();
            var b = theirs.Select(p => p.GetText()).ToList();
            var common = new int[a.Count + 1, b.Count + 1];
            for (int i = a.Count - 1; i >= 0; i--)
                for (int j = b.Count - 1; j >= 0; j--)
                    common[i, j] = a[i] == b[j] ? common[i + 1, j + 1] + 1 : Math.Max(common[i + 1, j], common[i, j + 1]);

            int revision = 1000, x = 0, y = 0;
            var importer = new NodeImporter(document, this, ImportFormatMode.UseDestinationStyles);
            Paragraph anchor = null;
            while (x < a.Count || y < b.Count)
            {
                if (x < a.Count && y < b.Count && a[x] == b[y])
                {
                    anchor = mine[x++];
                    y++;
                }
                else if (y < b.Count && (x == a.Count || common[x, y + 1] >= common[x + 1, y]))
                {
                    var added = (Paragraph)importer.ImportNode(theirs[y++], true);
                    if (anchor != null) anchor.ParentNode.InsertAfter(added, anchor);
                    else if (x < a.Count) mine[x].ParentNode.InsertBefore(added, mine[x]);
                    else FirstSection.Body.AppendChild(added);
                    anchor = added;
                    MarkRevision(added, new W.InsertedRun(), new W.Inserted(), author, dateTime, ref revision);
                }
                else
                {
                    anchor = mine[x++];
                    MarkRevision(anchor, new W.DeletedRun(), new W.Deleted(), author, dateTime, ref revision);
                }
            }
        }

        private static void MarkRevision(Paragraph para, W.RunTrackChangeType wrapper, W.TrackChangeType mark, string author, DateTime date, ref int revision)
        {
            var runs = para.El.Elements<W.Run>().ToList();
            if (runs.Count > 0)
            {
                wrapper.Author = author;
                wrapper.Date = date;
                wrapper.Id = (revision++).ToString();
                runs[0].InsertBeforeSelf(wrapper);
                foreach (var run in runs)
                {
                    run.Remove();
                    if (wrapper is W.DeletedRun)
                    {
                        foreach (var t in run.Elements<W.Text>().ToList()) t.InsertBeforeSelf(new W.DeletedText(t.Text) { Space = SpaceProcessingModeValues.Preserve }).Parent.RemoveChild(t);
                        foreach (var c in run.Elements<W.FieldCode>().ToList()) c.InsertBeforeSelf(new W.DeletedFieldCode(c.Text)).Parent.RemoveChild(c);
                    }
                    wrapper.AppendChild(run);
                }
            }
            mark.Author = author;
            mark.Date = date;
            mark.Id = (revision++).ToString();
            var props = para.Props(true);
            var markProps = props.ParagraphMarkRunProperties ?? (props.ParagraphMarkRunProperties = new W.ParagraphMarkRunProperties());
            if (!markProps.AddChild(mark, false)) markProps.PrependChild(mark);
        }
    }

    public class Section : CompositeNode
    {
        public override NodeType NodeType => NodeType.Section;

        public Body Body => (Body)Kids().FirstOrDefault(k => k is Body);

        public NodeCollection<HeaderFooter> HeadersFooters => new NodeCollection<HeaderFooter>(this, NodeType.HeaderFooter);

        public PageSetup PageSetup => new PageSetup(Props);

        internal W.SectionProperties Props =>
            El.GetFirstChild<W.SectionProperties>() ?? El.AppendChild(new W.SectionProperties());
    }

    public class PageSetup
    {
        private readonly W.SectionProperties m_Props;

        internal PageSetup(W.SectionProperties props)
        {
            m_Props = props;
        }

        public SectionStart SectionStart
        {
            set
            {
                m_Props.RemoveAllChildren<W.SectionType>();
                // The assigned value is ignored and the section type is always next page, while
                // Aspose.Words stores the value it is given. This stub also has no getter,
                // although Aspose.Words lets SectionStart be read.
                m_Props.AddChild(new W.SectionType { Val = W.SectionMarkValues.NextPage }, false);
            }
        }

        public bool DifferentFirstPageHeaderFooter
        {
            get
            {
                // This property can only be read here, while Aspose.Words lets it be set as well.
                var title = m_Props.GetFirstChild<W.TitlePage>();
                return title != null && (title.Val == null || title.Val.Value);
            }
        }
    }

    public abstract class Story : CompositeNode
    {
        public NodeCollection<Table> Tables => new NodeCollection<Table>(this, NodeType.Table);
    }

    public class Body : Story
    {
        public override NodeType NodeType => NodeType.Body;
    }

    public class HeaderFooter : Story
    {
        /// <summary>The header or footer part this one was read from or is saved to.</summary>
        internal OpenXmlPart Part;

        public override NodeType NodeType => NodeType.HeaderFooter;

        internal bool IsHeader => El is W.Header;

        internal HeaderFooterType Type =>
            (HeaderFooterType)Enum.Parse(typeof(HeaderFooterType), El.GetAttribute("t", Document.Ns).Value);

        /// <summary>This header's part in the given document, made when it has none there yet.</summary>
        internal OpenXmlPart PartIn(Document doc)
        {
            var main = doc.Pkg.MainDocumentPart;
            if (Part == null || !main.Parts.Any(p => p.OpenXmlPart == Part))
            {
                Part = IsHeader ? (OpenXmlPart)main.AddNewPart<HeaderPart>() : main.AddNewPart<FooterPart>();
            }
            return Part;
        }
    }

    /// <summary>Stand-in for Aspose.Words.License: no licence is accepted, the library stays unlicensed.</summary>
    public class License
    {
        public void SetLicense(Stream stream)
        {
            // The licence stream is read to its end and discarded. Aspose.Words would check the
            // licence and apply it.
            stream?.CopyTo(Stream.Null);
        }
    }

    public class DocumentProperty
    {
        internal DocumentProperty(string name)
        {
            Name = name;
        }

        public string Name { get; }
    }

    public class CustomDocumentProperties
    {
        private readonly List<KeyValuePair<string, object>> m_Items;

        internal CustomDocumentProperties(List<KeyValuePair<string, object>> items)
        {
            m_Items = items;
        }

        public int Count => m_Items.Count;

        public DocumentProperty this[int index] => new DocumentProperty(m_Items[index].Key);

        public void Add(string name, string value)
        {
            m_Items.RemoveAll(p => string.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase));
            m_Items.Add(new KeyValuePair<string, object>(name, value));
        }
    }

    public class BuiltInDocumentProperties
    {
        private readonly WordprocessingDocument m_Pkg;

        internal BuiltInDocumentProperties(WordprocessingDocument pkg)
        {
            m_Pkg = pkg;
        }

        public string Author
        {
            // Author, Title and Company can only be set in this stub, while in Aspose.Words each
            // of them can be read as well.
            set => m_Pkg.PackageProperties.Creator = value;
        }

        public string Title
        {
            set => m_Pkg.PackageProperties.Title = value;
        }

        public string Company
        {
            set
            {
                var part = m_Pkg.ExtendedFilePropertiesPart ?? m_Pkg.AddExtendedFilePropertiesPart();
                var props = part.Properties ?? (part.Properties = new Ap.Properties());
                props.Company = new Ap.Company(value ?? "");
            }
        }
    }
}

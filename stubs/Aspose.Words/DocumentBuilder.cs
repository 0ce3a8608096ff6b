// Stand-in for Aspose.Words.DocumentBuilder: a cursor in a paragraph (before a node, or at the
// paragraph's end) that writes runs, bookmarks, breaks, fields, images and HTML (see Html.cs)
// into the document's own elements. The builder's font starts as the formatting found where the
// cursor is moved to.
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using Aspose.Words.Drawing;
using Aspose.Words.Fields;
using Aspose.Words.Tables;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words
{
    public enum BreakType { ParagraphBreak }

    public partial class DocumentBuilder
    {
        private readonly Document m_Doc;
        private Paragraph m_Para;
        private Node m_Node;
        private W.RunProperties m_Font = new W.RunProperties();

        public DocumentBuilder(Document doc)
        {
            m_Doc = doc;
            MoveToDocumentStart();
        }

        public Font Font => new Font(m_Doc, create => m_Font);

        public ParagraphFormat ParagraphFormat => m_Para.ParagraphFormat;

        public void MoveToDocumentStart()
        {
            var first = (Paragraph)m_Doc.FirstSection.Body.GetChildNodes(NodeType.Paragraph, true)[0]
                ?? (Paragraph)m_Doc.FirstSection.Body.AppendChild(new Paragraph(m_Doc));
            MoveTo(first.FirstChild ?? first);
        }

        /// <summary>To a paragraph: its end. To an inline node: just before it. To another block: the end of its last paragraph.</summary>
        public void MoveTo(Node node)
        {
            if (node is Paragraph para)
            {
                m_Para = para;
                m_Node = null;
            }
            else if (node.GetAncestor(NodeType.Paragraph) is Paragraph parent)
            {
                m_Para = parent;
                m_Node = node;
            }
            else
            {
                MoveTo(((CompositeNode)node).GetChildNodes(NodeType.Paragraph, true)[-1]);
                return;
            }
            var run = node as Run
                ?? (m_Node?.ParentNode.Kids().TakeWhile(k => k != m_Node).OfType<Run>().LastOrDefault())
                ?? m_Para.Kids().OfType<Run>().LastOrDefault();
            var props = ((W.Run)run?.El)?.RunProperties;
            m_Font = props != null ? (W.RunProperties)props.CloneNode(true) : new W.RunProperties();
        }

        public bool MoveToBookmark(string bookmarkName)
        {
            var start = m_Doc.Range.Bookmarks[bookmarkName]?.BookmarkStart;
            if (start == null) return false;
            MoveTo(start.NextSibling ?? start.ParentNode);
            return true;
        }

        /// <summary>To the start of a cell's first paragraph; the table is counted among the tables of the cursor's story.</summary>
        public void MoveToCell(int tableIndex, int rowIndex, int columnIndex, int characterIndex)
        {
            var story = (Story)(m_Para.GetAncestor(NodeType.Body) ?? m_Para.GetAncestor(NodeType.HeaderFooter));
            var cell = story.Tables[tableIndex].Rows[rowIndex].Cells[columnIndex];
            var para = cell.FirstParagraph ?? (Paragraph)cell.AppendChild(new Paragraph(m_Doc));
            MoveTo(para.FirstChild ?? para);
        }

        /// <summary>To the start of the current section's header or footer of that type, made when missing.</summary>
        public void MoveToHeaderFooter(HeaderFooterType headerFooterType)
        {
            var section = (Section)m_Para.GetAncestor(NodeType.Section) ?? m_Doc.FirstSection;
            var hf = section.HeadersFooters.Cast<HeaderFooter>().FirstOrDefault(h => h.Type == headerFooterType);
            if (hf == null)
            {
                var root = headerFooterType.ToString().StartsWith("Header") ? (OpenXmlElement)new W.Header(new W.Paragraph()) : new W.Footer(new W.Paragraph());
                root.SetAttribute(new OpenXmlAttribute("cx", "t", Document.Ns, headerFooterType.ToString()));
                hf = (HeaderFooter)section.AppendChild(Node.Of(m_Doc, root));
            }
            var para = (Paragraph)hf.GetChildNodes(NodeType.Paragraph, false)[0] ?? (Paragraph)hf.AppendChild(new Paragraph(m_Doc));
            MoveTo(para.FirstChild ?? para);
        }

        /// <summary>Puts an inline node at the cursor.</summary>
        public void InsertNode(Node node)
        {
            if (node == m_Node) return;
            if (m_Node?.ParentNode != null) m_Node.ParentNode.InsertBefore(node, m_Node);
            else m_Para.AppendChild(node);
        }

        public void Write(string text)
        {
            var run = new Run(m_Doc, text);
            ((W.Run)run.El).RunProperties = (W.RunProperties)m_Font.CloneNode(true);
            InsertNode(run);
        }

        /// <summary>Starts a bookmark at the cursor; a bookmark of that name has its start moved here.</summary>
        public BookmarkStart StartBookmark(string bookmarkName)
        {
            var start = m_Doc.Range.Bookmarks[bookmarkName]?.BookmarkStart ?? new BookmarkStart(m_Doc, bookmarkName);
            InsertNode(start);
            return start;
        }

        /// <summary>Ends a bookmark at the cursor; an end of that name already there is moved here.</summary>
        public BookmarkEnd EndBookmark(string bookmarkName)
        {
            var end = m_Doc.Range.Bookmarks[bookmarkName]?.BookmarkEnd ?? new BookmarkEnd(m_Doc, bookmarkName);
            InsertNode(end);
            return end;
        }

        /// <summary>Splits the paragraph at the cursor; the cursor goes to the start of the new second part.</summary>
        public void InsertBreak(BreakType breakType)
        {
            var next = (Paragraph)m_Para.Clone(false);
            m_Para.ParentNode.InsertAfter(next, m_Para);
            var top = m_Node?.ParentNode == null ? null : m_Node;
            while (top != null && top.ParentNode != m_Para) top = top.ParentNode;
            if (top != null)
            {
                foreach (var node in m_Para.Kids().SkipWhile(k => k != top).ToList()) next.AppendChild(node);
            }
            m_Para = next;
        }

        /// <summary>A field with the given code; its result ("1") is replaced by Word when it lays the document out.</summary>
        public void InsertField(FieldType fieldType, bool updateField)
        {
            string code = fieldType == FieldType.FieldPage ? " PAGE " : " NUMPAGES ";
            foreach (var e in FieldElements(code, new List<OpenXmlElement> { new W.Run(new W.Text("1")) }, m_Font))
            {
                InsertNode(Node.Of(m_Doc, e));
            }
        }

        /// <summary>The runs of a complex field: begin, code, separator, the result runs, end.</summary>
        internal static IEnumerable<OpenXmlElement> FieldElements(string code, List<OpenXmlElement> result, W.RunProperties props)
        {
            var runs = new List<OpenXmlElement>
            {
                new W.Run(new W.FieldChar { FieldCharType = W.FieldCharValues.Begin }),
                new W.Run(new W.FieldCode(code) { Space = SpaceProcessingModeValues.Preserve }),
                new W.Run(new W.FieldChar { FieldCharType = W.FieldCharValues.Separate }),
            };
            runs.AddRange(result);
            runs.Add(new W.Run(new W.FieldChar { FieldCharType = W.FieldCharValues.End }));
            foreach (var run in runs.OfType<W.Run>().Where(r => props != null && r.RunProperties == null))
            {
                run.RunProperties = (W.RunProperties)props.CloneNode(true);
            }
            return runs;
        }

        public Shape InsertImage(Image image)
        {
            using (var ms = new MemoryStream())
            {
                image.Save(ms, System.Drawing.Imaging.ImageFormat.Png);
                return InsertImage(ms.ToArray());
            }
        }

        /// <summary>An inline picture at its natural size (pixels at the image's resolution).</summary>
        public Shape InsertImage(byte[] imageBytes)
        {
            double width, height;
            PartTypeInfo? type = imageBytes.Length > 3 && imageBytes[0] == 0x89 && imageBytes[1] == 'P' ? ImagePartType.Png
                : imageBytes.Length > 2 && imageBytes[0] == 0xFF && imageBytes[1] == 0xD8 ? ImagePartType.Jpeg
                : imageBytes.Length > 3 && imageBytes[0] == 'G' && imageBytes[1] == 'I' && imageBytes[2] == 'F' ? ImagePartType.Gif : (PartTypeInfo?)null;
            using (var image = Image.FromStream(new MemoryStream(imageBytes)))
            {
                width = image.Width * 72.0 / (image.HorizontalResolution > 0 ? image.HorizontalResolution : 96);
                height = image.Height * 72.0 / (image.VerticalResolution > 0 ? image.VerticalResolution : 96);
                if (type == null)
                {
                    var png = new MemoryStream();
                    image.Save(png, System.Drawing.Imaging.ImageFormat.Png);
                    imageBytes = png.ToArray();
                    type = ImagePartType.Png;
                }
            }

            var hf = (HeaderFooter)m_Para.GetAncestor(NodeType.HeaderFooter);
            var part = hf != null ? hf.PartIn(m_Doc) : m_Doc.Pkg.MainDocumentPart;
            var imagePart = part is HeaderPart hp ? hp.AddImagePart(type.Value) : part is FooterPart fp ? fp.AddImagePart(type.Value) : ((MainDocumentPart)part).AddImagePart(type.Value);
            using (var data = new MemoryStream(imageBytes)) imagePart.FeedData(data);
            string id = part.GetIdOfPart(imagePart);

            var run = new W.Run(new W.Drawing(
                "<w:drawing xmlns:w=\"http://schemas.openxmlformats.org/wordprocessingml/2006/main\"><wp:inline distT=\"0\" distB=\"0\" distL=\"0\" distR=\"0\" " +
                "xmlns:wp=\"http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing\"><wp:extent cx=\"0\" cy=\"0\"/><wp:docPr id=\"1\" name=\"Picture\"/>" +
                "<a:graphic xmlns:a=\"http://schemas.openxmlformats.org/drawingml/2006/main\"><a:graphicData uri=\"http://schemas.openxmlformats.org/drawingml/2006/picture\">" +
                "<pic:pic xmlns:pic=\"http://schemas.openxmlformats.org/drawingml/2006/picture\"><pic:nvPicPr><pic:cNvPr id=\"0\" name=\"Picture\"/><pic:cNvPicPr/></pic:nvPicPr>" +
                "<pic:blipFill><a:blip r:embed=\"" + id + "\" xmlns:r=\"" + Document.RelNs + "\"/><a:stretch><a:fillRect/></a:stretch></pic:blipFill>" +
                "<pic:spPr><a:xfrm><a:off x=\"0\" y=\"0\"/><a:ext cx=\"0\" cy=\"0\"/></a:xfrm><a:prstGeom prst=\"rect\"><a:avLst/></a:prstGeom></pic:spPr></pic:pic>" +
                "</a:graphicData></a:graphic></wp:inline></w:drawing>"));
            var shape = (Shape)Node.Of(m_Doc, run);
            shape.Width = width;
            shape.Height = height;
            InsertNode(shape);
            return shape;
        }
    }
}

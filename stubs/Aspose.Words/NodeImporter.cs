// Stand-in for Aspose.Words.NodeImporter: copies nodes from one document into another. Images and
// other parts the copied markup refers to are copied with it, and so are the styles and list
// definitions it uses that the destination lacks (the destination's own styles are kept).
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words
{
    public class NodeImporter
    {
        private readonly Document m_Src;
        private readonly Document m_Dst;
        private readonly Dictionary<int, int> m_Lists = new Dictionary<int, int>();

        /// <summary>
        /// The importFormatMode argument is ignored. Styles always merge as with
        /// UseDestinationStyles: styles the destination lacks are copied, and styles whose id it
        /// already has are left as they are. Aspose.Words' KeepSourceFormatting would instead keep
        /// the source formatting of clashing styles.
        /// </summary>
        public NodeImporter(Document srcDoc, Document dstDoc, ImportFormatMode importFormatMode)
        {
            m_Src = srcDoc;
            m_Dst = dstDoc;
        }

        public Node ImportNode(Node srcNode, bool isImportChildren)
        {
            var copy = srcNode.CloneElement(isImportChildren);
            var main = m_Dst.Pkg.MainDocumentPart;
            var headers = srcNode is HeaderFooter ? new List<Node> { srcNode } : srcNode is Section s ? s.Kids().OfType<HeaderFooter>().Cast<Node>().ToList() : new List<Node>();
            var headerCopies = copy is W.Header || copy is W.Footer ? new List<OpenXmlElement> { copy }
                : copy.ChildElements.Where(c => c is W.Header || c is W.Footer).ToList();
            for (int i = 0; i < headers.Count && i < headerCopies.Count; i++)
            {
                var target = (HeaderFooter)Node.Of(m_Dst, headerCopies[i]);
                var from = ((HeaderFooter)headers[i]).Part;
                if (from != null) Relink(headerCopies[i], from, target.PartIn(m_Dst), true);
            }
            Relink(copy, m_Src.Pkg.MainDocumentPart, main, false);
            CopyStyles(copy);
            CopyLists(copy);
            return Node.Of(m_Dst, copy);
        }

        /// <summary>
        /// Points the relationship attributes below an element at copies made in the destination
        /// part; headers and footers (relinked to their own parts) are passed over unless inHeader.
        /// </summary>
        private static void Relink(OpenXmlElement e, OpenXmlPart from, OpenXmlPart to, bool inHeader)
        {
            if (!inHeader && (e is W.Header || e is W.Footer)) return;
            foreach (var attr in e.GetAttributes().Where(a => a.NamespaceUri == Document.RelNs).ToList())
            {
                string id = attr.Value, newId = null;
                var part = from.Parts.Where(p => p.RelationshipId == id).Select(p => p.OpenXmlPart).FirstOrDefault();
                if (part != null) newId = to.GetIdOfPart(to.AddPart(part));
                var link = from.HyperlinkRelationships.FirstOrDefault(h => h.Id == id);
                if (link != null) newId = to.AddHyperlinkRelationship(link.Uri, link.IsExternal).Id;
                var external = from.ExternalRelationships.FirstOrDefault(r => r.Id == id);
                if (external != null) newId = to.AddExternalRelationship(external.RelationshipType, external.Uri).Id;
                if (newId != null) e.SetAttribute(new OpenXmlAttribute(attr.Prefix, attr.LocalName, attr.NamespaceUri, newId));
            }
            foreach (var child in e.ChildElements) Relink(child, from, to, inHeader);
        }

        private void CopyStyles(OpenXmlElement root)
        {
            var ids = new Queue<string>(new[] { root }.Concat(root.Descendants())
                .Select(e => (e as W.ParagraphStyleId)?.Val?.Value ?? (e as W.RunStyle)?.Val?.Value ?? (e as W.TableStyle)?.Val?.Value)
                .Where(v => v != null).Distinct());
            var from = Style.StylesPart(m_Src)?.Styles;
            if (from == null || ids.Count == 0) return;
            var part = Style.StylesPart(m_Dst) ?? m_Dst.Pkg.MainDocumentPart.AddNewPart<StyleDefinitionsPart>();
            var to = part.Styles ?? (part.Styles = new W.Styles());
            while (ids.Count > 0)
            {
                string id = ids.Dequeue();
                if (to.Elements<W.Style>().Any(s => s.StyleId?.Value == id)) continue;
                var style = from.Elements<W.Style>().FirstOrDefault(s => s.StyleId?.Value == id);
                if (style == null) continue;
                to.AppendChild(style.CloneNode(true));
                foreach (var next in new[] { style.BasedOn?.Val?.Value, style.LinkedStyle?.Val?.Value, style.NextParagraphStyle?.Val?.Value })
                {
                    if (next != null) ids.Enqueue(next);
                }
            }
        }

        /// <summary>Gives each list the copied paragraphs use its own numbering in the destination.</summary>
        private void CopyLists(OpenXmlElement root)
        {
            var from = m_Src.Pkg.MainDocumentPart.NumberingDefinitionsPart?.Numbering;
            var refs = new[] { root }.Concat(root.Descendants()).OfType<W.NumberingId>().Where(n => n.Val != null && n.Val.Value != 0).ToList();
            if (from == null || refs.Count == 0) return;
            var part = m_Dst.Pkg.MainDocumentPart.NumberingDefinitionsPart ?? m_Dst.Pkg.MainDocumentPart.AddNewPart<NumberingDefinitionsPart>();
            var to = part.Numbering ?? (part.Numbering = new W.Numbering());
            foreach (var reference in refs)
            {
                int srcId = reference.Val.Value;
                if (!m_Lists.TryGetValue(srcId, out int dstId))
                {
                    var instance = from.Elements<W.NumberingInstance>().FirstOrDefault(n => n.NumberID?.Value == srcId);
                    var abstractNum = from.Elements<W.AbstractNum>().FirstOrDefault(a => a.AbstractNumberId?.Value == instance?.AbstractNumId?.Val?.Value);
                    if (instance == null || abstractNum == null) continue;
                    int abstractId = to.Elements<W.AbstractNum>().Select(a => a.AbstractNumberId?.Value ?? 0).DefaultIfEmpty(-1).Max() + 1;
                    dstId = to.Elements<W.NumberingInstance>().Select(n => n.NumberID?.Value ?? 0).DefaultIfEmpty(0).Max() + 1;
                    var newAbstract = (W.AbstractNum)abstractNum.CloneNode(true);
                    newAbstract.AbstractNumberId = abstractId;
                    var lastAbstract = to.Elements<W.AbstractNum>().LastOrDefault();
                    if (lastAbstract != null) lastAbstract.InsertAfterSelf(newAbstract); else to.PrependChild(newAbstract);
                    var newInstance = (W.NumberingInstance)instance.CloneNode(true);
                    newInstance.NumberID = dstId;
                    newInstance.AbstractNumId = new W.AbstractNumId { Val = abstractId };
                    var lastInstance = to.Elements<W.NumberingInstance>().LastOrDefault();
                    if (lastInstance != null) lastInstance.InsertAfterSelf(newInstance); else newAbstract.InsertAfterSelf(newInstance);
                    m_Lists[srcId] = dstId;
                }
                reference.Val = dstId;
            }
        }
    }
}

// Stand-in for Aspose.Words' node tree (Node, CompositeNode, NodeCollection, NodeType). Every node
// wraps one real WordprocessingML element of the document, so moving, cloning and removing nodes
// edits the document itself. While a document is open its sections are held in plain container
// elements (see Document); paragraphs, runs, tables, bookmarks and headers are the real elements.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using DocumentFormat.OpenXml;
using Aspose.Words.Drawing;
using Aspose.Words.Tables;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words
{
    public enum NodeType
    {
        Document, Section, Body, HeaderFooter, Table, Row, Cell, Paragraph, BookmarkStart, BookmarkEnd,
        Run, Shape, Comment, CommentRangeStart, CommentRangeEnd, SmartTag, StructuredDocumentTag,
        FieldStart, FieldSeparator, FieldEnd
    }

    public abstract class Node
    {
        private static readonly ConditionalWeakTable<OpenXmlElement, Node> s_Nodes = new ConditionalWeakTable<OpenXmlElement, Node>();

        internal OpenXmlElement El;
        internal Document Doc;

        internal Node Bind(Document doc, OpenXmlElement el)
        {
            Doc = doc;
            El = el;
            s_Nodes.Add(el, this);
            return this;
        }

        /// <summary>The node wrapping an element (made on first use), or null for elements that are no node.</summary>
        internal static Node Of(Document doc, OpenXmlElement el)
        {
            if (el == null) return null;
            if (s_Nodes.TryGetValue(el, out Node node)) return node;
            return Create(el)?.Bind(doc, el);
        }

        private static Node Create(OpenXmlElement el)
        {
            switch (el)
            {
                case W.Paragraph _: return new Paragraph();
                case W.Run r:
                    if (r.GetFirstChild<W.Drawing>() != null || r.GetFirstChild<W.Picture>() != null ||
                        r.GetFirstChild<W.EmbeddedObject>() != null || r.GetFirstChild<AlternateContent>() != null) return new Shape();
                    if (r.GetFirstChild<W.FieldChar>() != null) return new FieldChar();
                    if (r.GetFirstChild<W.CommentReference>() != null) return new Comment();
                    return new Run();
                case W.BookmarkStart _: return new BookmarkStart();
                case W.BookmarkEnd _: return new BookmarkEnd();
                case W.CommentRangeStart _: return new CommentRangeStart();
                case W.CommentRangeEnd _: return new CommentRangeEnd();
                case W.Table _: return new Table();
                case W.TableRow _: return new Row();
                case W.TableCell _: return new Cell();
                case W.Body _: return new Body();
                case W.Header _:
                case W.Footer _: return new HeaderFooter();
                case W.SdtElement _: return new Container(NodeType.StructuredDocumentTag);
                case OpenXmlUnknownElement u when u.NamespaceUri == Document.Ns && u.LocalName == "sect": return new Section();
            }
            return null;
        }

        public abstract NodeType NodeType { get; }

        public Document Document => Doc;

        public virtual bool IsComposite => false;

        public CompositeNode ParentNode
        {
            get
            {
                for (var p = El.Parent; p != null; p = p.Parent)
                {
                    if (Of(Doc, p) is CompositeNode c) return c;
                }
                return null;
            }
        }

        public Node NextSibling
        {
            get
            {
                for (var s = El.NextSibling(); s != null; s = s.NextSibling())
                {
                    var n = Of(Doc, s);
                    if (n != null) return n;
                }
                return null;
            }
        }

        public Node PreviousSibling
        {
            get
            {
                for (var s = El.PreviousSibling(); s != null; s = s.PreviousSibling())
                {
                    var n = Of(Doc, s);
                    if (n != null) return n;
                }
                return null;
            }
        }

        public Range Range => new Range(this);

        public void Remove()
        {
            if (El.Parent != null) El.Remove();
        }

        /// <summary>A copy in the same document; a shallow copy of a composite keeps only its properties (pPr, trPr, sectPr...).</summary>
        public virtual Node Clone(bool isCloneChildren) => Of(Doc, CloneElement(isCloneChildren));

        internal OpenXmlElement CloneElement(bool deep)
        {
            if (deep || !IsComposite) return El.CloneNode(true);
            var copy = El.CloneNode(false);
            foreach (var child in El.ChildElements)
            {
                if (child.LocalName.EndsWith("Pr") || child.LocalName == "tblPrEx" || child.LocalName == "tblGrid") copy.AppendChild(child.CloneNode(true));
            }
            return copy;
        }

        /// <summary>The last child node (composite nodes only), or null.</summary>
        public Node LastChild => (this as CompositeNode)?.Kids().LastOrDefault();

        /// <summary>(Composite nodes only.) Inserts after refChild, or at the start when refChild is null; a node from elsewhere is moved.</summary>
        public Node InsertAfter(Node newChild, Node refChild)
        {
            if (refChild == null)
            {
                var first = ((CompositeNode)this).FirstChild;
                return first == null ? ((CompositeNode)this).AppendChild(newChild) : ((CompositeNode)this).InsertBefore(newChild, first);
            }
            if (newChild == refChild) return newChild;
            newChild.Remove();
            refChild.El.InsertAfterSelf(newChild.El);
            return newChild;
        }

        public virtual string GetText() => "";

        public CompositeNode GetAncestor(NodeType nodeType)
        {
            for (var p = ParentNode; p != null; p = p.ParentNode)
            {
                if (p.NodeType == nodeType) return p;
            }
            return null;
        }

        /// <summary>The node's text as plain text export gives it (only SaveFormat.Text is served).</summary>
        public string ToString(SaveFormat saveFormat) => PlainText.Of(this);

        /// <summary>All nodes below this one, depth first in document order.</summary>
        internal IEnumerable<Node> Descendants()
        {
            if (!(this is CompositeNode c)) yield break;
            foreach (var child in c.Kids())
            {
                yield return child;
                foreach (var d in child.Descendants()) yield return d;
            }
        }
    }

    public abstract class CompositeNode : Node, IEnumerable<Node>
    {
        /// <summary>The element holding the child nodes (the node's own element for most nodes).</summary>
        internal virtual OpenXmlElement Box => El;

        public override bool IsComposite => true;

        internal List<Node> Kids()
        {
            var box = Box;
            var result = new List<Node>();
            if (box == null) return result;
            foreach (var e in box.ChildElements)
            {
                var n = Of(Doc, e);
                if (n != null) result.Add(n);
            }
            return result;
        }

        public Node FirstChild => Kids().FirstOrDefault();

        public bool HasChildNodes => FirstChild != null;

        public int Count => Kids().Count;

        public NodeCollection ChildNodes => new NodeCollection(this, null, false);

        public NodeCollection GetChildNodes(NodeType nodeType, bool isDeep) => new NodeCollection(this, nodeType, isDeep);

        public int IndexOf(Node child) => Kids().IndexOf(child);

        public override string GetText() => string.Concat(Kids().Select(k => k.GetText()));

        public Node AppendChild(Node newChild)
        {
            newChild.Remove();
            Box.AppendChild(newChild.El);
            return newChild;
        }

        /// <summary>Inserts before refChild, or at the end when refChild is null; a node from elsewhere is moved.</summary>
        public Node InsertBefore(Node newChild, Node refChild)
        {
            if (refChild == null) return AppendChild(newChild);
            if (newChild == refChild) return newChild;
            newChild.Remove();
            refChild.El.InsertBeforeSelf(newChild.El);
            return newChild;
        }

        public Node RemoveChild(Node oldChild)
        {
            oldChild.Remove();
            return oldChild;
        }

        public IEnumerator<Node> GetEnumerator() => Kids().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A live view of a node's children (or descendants) of one type; read again at each use.</summary>
    public class NodeCollection : IEnumerable<Node>
    {
        private readonly CompositeNode m_Parent;
        private readonly NodeType? m_Type;
        private readonly bool m_Deep;

        internal NodeCollection(CompositeNode parent, NodeType? type, bool deep)
        {
            m_Parent = parent;
            m_Type = type;
            m_Deep = deep;
        }

        private List<Node> Items() =>
            (m_Deep ? m_Parent.Descendants() : m_Parent.Kids()).Where(n => m_Type == null || n.NodeType == m_Type).ToList();

        public int Count => Items().Count;

        /// <summary>A negative index counts from the end; an index out of range gives null.</summary>
        public Node this[int index]
        {
            get
            {
                var items = Items();
                if (index < 0) index += items.Count;
                return index >= 0 && index < items.Count ? items[index] : null;
            }
        }

        public int IndexOf(Node node) => Items().IndexOf(node);

        public void Add(Node node) => m_Parent.AppendChild(node);

        public void Insert(int index, Node node)
        {
            var items = Items();
            if (index < 0) index += items.Count;
            if (index < items.Count)
            {
                items[index].ParentNode.InsertBefore(node, items[index]);
            }
            else if (items.Count > 0)
            {
                var last = items[items.Count - 1];
                last.ParentNode.InsertAfter(node, last);
            }
            else
            {
                m_Parent.AppendChild(node);
            }
        }

        public Node[] ToArray() => Items().ToArray();

        public IEnumerator<Node> GetEnumerator() => Items().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A collection whose indexer gives its own node type (sections, rows, cells, paragraphs...).</summary>
    public class NodeCollection<T> : NodeCollection where T : Node
    {
        internal NodeCollection(CompositeNode parent, NodeType type) : base(parent, type, false)
        {
        }

        public new T this[int index] => (T)base[index];
    }

    /// <summary>A content control: the runs or paragraphs of its content are child nodes.</summary>
    internal class Container : CompositeNode
    {
        private readonly NodeType m_Type;

        public Container(NodeType type)
        {
            m_Type = type;
        }

        public override NodeType NodeType => m_Type;

        internal override OpenXmlElement Box =>
            El.ChildElements.FirstOrDefault(c => c.LocalName == "sdtContent");
    }

    /// <summary>A run holding a field character (w:fldChar): the start, separator or end of a field.</summary>
    internal class FieldChar : Node
    {
        public override NodeType NodeType
        {
            get
            {
                var type = El.GetFirstChild<W.FieldChar>().FieldCharType?.Value;
                return type == W.FieldCharValues.Begin ? NodeType.FieldStart
                    : type == W.FieldCharValues.Separate ? NodeType.FieldSeparator : NodeType.FieldEnd;
            }
        }
    }
}

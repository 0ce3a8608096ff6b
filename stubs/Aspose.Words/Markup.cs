// Stand-in for Aspose.Words' bookmarks, comments and styles (BookmarkStart, BookmarkEnd, Bookmark,
// Comment, CommentRangeStart/End, Style, StyleCollection). Bookmarks are the document's
// w:bookmarkStart/w:bookmarkEnd elements, tied by name while the document is open (ids are
// given anew on saving); comments live in the comments part; styles are read from the styles part.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words
{
    public enum StyleType { Paragraph, Character, Table, List }

    public class BookmarkStart : Node
    {
        internal BookmarkStart()
        {
        }

        /// <summary>
        /// Internal here, while Aspose.Words offers this constructor publicly, so code outside the
        /// stub cannot create a bookmark start this way.
        /// </summary>
        internal BookmarkStart(Document doc, string name)
        {
            Bind(doc, new W.BookmarkStart { Name = name, Id = "0" });
        }

        public override NodeType NodeType => NodeType.BookmarkStart;

        public string Name => ((W.BookmarkStart)El).Name?.Value ?? "";

        public Bookmark Bookmark => new Bookmark(this);
    }

    public class BookmarkEnd : Node
    {
        internal BookmarkEnd()
        {
        }

        internal BookmarkEnd(Document doc, string name)
        {
            Bind(doc, new W.BookmarkEnd { Id = "0" });
            SetName((W.BookmarkEnd)El, name);
        }

        public override NodeType NodeType => NodeType.BookmarkEnd;

        public string Name => NameOf((W.BookmarkEnd)El);

        internal static string NameOf(W.BookmarkEnd end) => end.GetAttribute("n", Document.Ns).Value ?? "";

        internal static void SetName(W.BookmarkEnd end, string name) =>
            end.SetAttribute(new OpenXmlAttribute("cx", "n", Document.Ns, name));
    }

    public class Bookmark
    {
        internal Bookmark(BookmarkStart start)
        {
            BookmarkStart = start;
        }

        public string Name => BookmarkStart.Name;

        public BookmarkStart BookmarkStart { get; }

        /// <summary>The first end of this name after the start (or anywhere in the tree), or null.</summary>
        public BookmarkEnd BookmarkEnd
        {
            get
            {
                Node root = BookmarkStart;
                while (root.ParentNode != null) root = root.ParentNode;
                BookmarkEnd before = null;
                bool seen = false;
                foreach (var node in root.Descendants())
                {
                    if (node == BookmarkStart) seen = true;
                    if (node is BookmarkEnd end && string.Equals(end.Name, Name, StringComparison.OrdinalIgnoreCase))
                    {
                        if (seen) return end;
                        before = before ?? end;
                    }
                }
                return before;
            }
        }

        /// <summary>
        /// Replaces what lies between the start and the end with one run of text (formatted as the
        /// first run removed). Bookmark markers inside are kept; a bookmark across paragraphs of one
        /// story leaves them joined into one.
        /// </summary>
        public string Text
        {
            set
            {
                var start = BookmarkStart;
                var end = BookmarkEnd;
                if (end == null || start.ParentNode == null) return;
                Run firstRun = null;
                Action<Node> drop = n =>
                {
                    if (n is BookmarkStart || n is BookmarkEnd) return;
                    if (firstRun == null && n is Run r) firstRun = r;
                    n.Remove();
                };
                var startPara = start.ParentNode;
                var endPara = end.ParentNode;
                if (startPara == endPara)
                {
                    foreach (var n in startPara.Kids().SkipWhile(k => k != start).Skip(1).TakeWhile(k => k != end).ToList()) drop(n);
                }
                else
                {
                    foreach (var n in startPara.Kids().SkipWhile(k => k != start).Skip(1).ToList()) drop(n);
                    foreach (var n in endPara.Kids().TakeWhile(k => k != end).ToList()) drop(n);
                    if (startPara is Paragraph && endPara is Paragraph && startPara.ParentNode == endPara.ParentNode && startPara.ParentNode != null)
                    {
                        foreach (var n in startPara.ParentNode.Kids().SkipWhile(k => k != startPara).Skip(1).TakeWhile(k => k != endPara).ToList()) n.Remove();
                        foreach (var n in endPara.Kids()) startPara.AppendChild(n);
                        endPara.Remove();
                    }
                }
                if (!string.IsNullOrEmpty(value))
                {
                    var run = new Run(start.Doc, value);
                    var props = ((W.Run)firstRun?.El)?.RunProperties;
                    if (props != null) ((W.Run)run.El).RunProperties = (W.RunProperties)props.CloneNode(true);
                    start.ParentNode.InsertAfter(run, start);
                }
            }
        }
    }

    public class BookmarkCollection : IEnumerable<Bookmark>
    {
        private readonly List<Bookmark> m_Items;

        internal BookmarkCollection(IEnumerable<Bookmark> items)
        {
            m_Items = items.ToList();
        }

        /// <summary>The bookmark of this name (compared ignoring case), or null.</summary>
        public Bookmark this[string name] => m_Items.FirstOrDefault(b => string.Equals(b.Name, name, StringComparison.OrdinalIgnoreCase));

        public IEnumerator<Bookmark> GetEnumerator() => m_Items.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A comment: its mark is a run holding a w:commentReference; its paragraphs are in the comments part.</summary>
    public class Comment : CompositeNode
    {
        internal Comment()
        {
        }

        /// <summary>
        /// Unlike Aspose.Words, where a new comment is a detached node until it is inserted, this
        /// constructor at once appends an entry to the comments part. A comment that is never
        /// inserted therefore still leaves a w:comment without paragraphs there.
        /// </summary>
        public Comment(Document doc, string author, string initial, DateTime dateTime)
        {
            var main = doc.Pkg.MainDocumentPart;
            var part = main.WordprocessingCommentsPart ?? main.AddNewPart<WordprocessingCommentsPart>();
            var comments = part.Comments ?? (part.Comments = new W.Comments());
            int id = comments.Elements<W.Comment>().Select(c => int.TryParse(c.Id?.Value, out int i) ? i : 0).DefaultIfEmpty(-1).Max() + 1;
            comments.AppendChild(new W.Comment { Id = id.ToString(), Author = author, Initials = initial, Date = dateTime });
            Bind(doc, new W.Run(new W.CommentReference { Id = id.ToString() }));
        }

        public override NodeType NodeType => NodeType.Comment;

        public int Id => int.Parse(El.GetFirstChild<W.CommentReference>().Id.Value);

        internal override OpenXmlElement Box =>
            Doc.Pkg.MainDocumentPart.WordprocessingCommentsPart?.Comments?.Elements<W.Comment>().FirstOrDefault(c => c.Id?.Value == Id.ToString());

        public NodeCollection<Paragraph> Paragraphs => new NodeCollection<Paragraph>(this, NodeType.Paragraph);

        public Paragraph FirstParagraph => Paragraphs[0];
    }

    public class CommentRangeStart : Node
    {
        internal CommentRangeStart()
        {
        }

        public CommentRangeStart(Document doc, int id)
        {
            Bind(doc, new W.CommentRangeStart { Id = id.ToString() });
        }

        public override NodeType NodeType => NodeType.CommentRangeStart;
    }

    public class CommentRangeEnd : Node
    {
        internal CommentRangeEnd()
        {
        }

        public CommentRangeEnd(Document doc, int id)
        {
            Bind(doc, new W.CommentRangeEnd { Id = id.ToString() });
        }

        public override NodeType NodeType => NodeType.CommentRangeEnd;
    }

    public class Style
    {
        private readonly Document m_Doc;
        private readonly W.Style m_Style;

        internal Style(Document doc, W.Style style)
        {
            m_Doc = doc;
            m_Style = style;
        }

        internal string Id => m_Style.StyleId?.Value;

        public string Name => m_Style.StyleName?.Val?.Value ?? Id;

        public StyleType Type
        {
            get
            {
                var type = m_Style.Type?.Value;
                return type == W.StyleValues.Character ? StyleType.Character
                    : type == W.StyleValues.Table ? StyleType.Table
                    : type == W.StyleValues.Numbering ? StyleType.List : StyleType.Paragraph;
            }
        }

        public bool BuiltIn => !(m_Style.CustomStyle?.Value ?? false);

        public string LinkedStyleName => m_Doc.Styles.ById(m_Style.LinkedStyle?.Val?.Value)?.Name ?? "";

        /// <summary>The style's character formatting with what it inherits (document defaults, base styles); read only.</summary>
        public Font Font
        {
            get
            {
                var merged = new W.RunProperties();
                var chain = new List<OpenXmlElement>();
                for (var s = m_Style; s != null && chain.Count < 20; s = m_Doc.Styles.ById(s.BasedOn?.Val?.Value)?.m_Style)
                {
                    chain.Insert(0, s.StyleRunProperties);
                }
                chain.Insert(0, StylesPart(m_Doc)?.Styles?.DocDefaults?.RunPropertiesDefault?.RunPropertiesBaseStyle);
                foreach (var props in chain.Where(p => p != null))
                {
                    foreach (var child in props.ChildElements)
                    {
                        foreach (var old in merged.ChildElements.Where(c => c.GetType() == child.GetType()).ToList()) old.Remove();
                        merged.AppendChild(child.CloneNode(true));
                    }
                }
                return new Font(m_Doc, create => merged);
            }
        }

        internal static StyleDefinitionsPart StylesPart(Document doc) => doc.Pkg.MainDocumentPart.StyleDefinitionsPart;
    }

    public class StyleCollection : IEnumerable<Style>
    {
        private readonly Document m_Doc;

        internal StyleCollection(Document doc)
        {
            m_Doc = doc;
        }

        private IEnumerable<Style> All() =>
            (Style.StylesPart(m_Doc)?.Styles?.Elements<W.Style>() ?? Enumerable.Empty<W.Style>()).Select(s => new Style(m_Doc, s));

        /// <summary>The style of this name (compared ignoring case), or null.</summary>
        public Style this[string name] => All().FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));

        internal Style ById(string id) => id == null ? null : All().FirstOrDefault(s => s.Id == id);

        public IEnumerator<Style> GetEnumerator() => All().GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

// Stand-in for the Aspose.Slides text model: text frames, paragraphs and portions (runs). Each
// object wraps the Open XML element it stands for, so edits go straight into the slide.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using DocumentFormat.OpenXml;
using A = DocumentFormat.OpenXml.Drawing;

namespace Aspose.Slides
{
    /// <summary>One wrapper for each element, so wrappers compare by reference as the callers expect.</summary>
    internal static class Wrappers
    {
        private static readonly ConditionalWeakTable<object, object> s_Table = new ConditionalWeakTable<object, object>();

        public static T Get<T>(object key, Func<T> create) where T : class
        {
            return (T)s_Table.GetValue(key, k => create());
        }

        /// <summary>Moves child into the place the schema order gives among parent's children.</summary>
        public static void Place(OpenXmlCompositeElement parent, OpenXmlElement child, string[] order)
        {
            foreach (var old in parent.ChildElements.Where(e => e.LocalName == child.LocalName ||
                (SameGroup(e.LocalName, child.LocalName))).ToList())
                old.Remove();
            int rank = Array.IndexOf(order, child.LocalName);
            var before = parent.ChildElements.FirstOrDefault(e => Array.IndexOf(order, e.LocalName) > rank);
            if (before != null) parent.InsertBefore(child, before);
            else parent.Append(child);
        }

        private static readonly string[][] s_Groups =
        {
            new[] { "noFill", "solidFill", "gradFill", "blipFill", "pattFill", "grpFill" },
            new[] { "buNone", "buAutoNum", "buChar", "buBlip" },
            new[] { "buClrTx", "buClr" },
            new[] { "buFontTx", "buFont" },
            new[] { "buSzTx", "buSzPct", "buSzPts" }
        };

        private static bool SameGroup(string a, string b) => s_Groups.Any(g => g.Contains(a) && g.Contains(b));

        public static readonly string[] RunPropertiesOrder =
            { "ln", "noFill", "solidFill", "gradFill", "blipFill", "pattFill", "grpFill", "effectLst", "effectDag", "highlight",
              "uLnTx", "uLn", "uFillTx", "uFill", "latin", "ea", "cs", "sym", "hlinkClick", "hlinkMouseOver", "rtl", "extLst" };

        public static readonly string[] ParagraphPropertiesOrder =
            { "lnSpc", "spcBef", "spcAft", "buClrTx", "buClr", "buSzTx", "buSzPct", "buSzPts", "buFontTx", "buFont",
              "buNone", "buAutoNum", "buChar", "buBlip", "tabLst", "defRPr", "extLst" };

        public static readonly string[] ShapePropertiesOrder =
            { "xfrm", "custGeom", "prstGeom", "noFill", "solidFill", "gradFill", "blipFill", "pattFill", "grpFill", "ln",
              "effectLst", "effectDag", "scene3d", "sp3d", "extLst" };
    }

    public interface IColorFormat
    {
        Color Color { get; set; }
    }

    public interface IFillFormat
    {
        FillType FillType { get; set; }
        IColorFormat SolidFillColor { get; }
    }

    /// <summary>The fill of a shape's or run's properties element (spPr, rPr or ln).</summary>
    internal class FillFormat : IFillFormat, IColorFormat
    {
        private readonly Func<OpenXmlCompositeElement> m_Owner;
        private readonly string[] m_Order;

        public FillFormat(Func<OpenXmlCompositeElement> owner, string[] order)
        {
            m_Owner = owner;
            m_Order = order;
        }

        public FillType FillType
        {
            get
            {
                var owner = m_Owner();
                if (owner.GetFirstChild<A.NoFill>() != null) return FillType.NoFill;
                if (owner.GetFirstChild<A.SolidFill>() != null) return FillType.Solid;
                // Gradient, pattern, picture and group fills read as NotDefined in this stub,
                // while Aspose.Slides reports each of them as its own FillType value.
                return FillType.NotDefined;
            }
            set
            {
                var owner = m_Owner();
                if (value == FillType.NoFill) Wrappers.Place(owner, new A.NoFill(), m_Order);
                else if (value == FillType.Solid && owner.GetFirstChild<A.SolidFill>() == null)
                    Wrappers.Place(owner, new A.SolidFill(new A.RgbColorModelHex { Val = "000000" }), m_Order);
                else if (value == FillType.NotDefined)
                    foreach (var e in owner.ChildElements.Where(c => c is A.NoFill || c is A.SolidFill).ToList()) e.Remove();
            }
        }

        public IColorFormat SolidFillColor => this;

        public Color Color
        {
            get
            {
                // Only a solid fill with an explicit RGB hex colour is read here; a scheme, preset
                // or system colour gives Color.Empty, whereas Aspose.Slides resolves such colours
                // to an actual Color.
                var hex = m_Owner().GetFirstChild<A.SolidFill>()?.GetFirstChild<A.RgbColorModelHex>()?.Val?.Value;
                return hex == null ? Color.Empty : Color.FromArgb(255, Color.FromArgb(Convert.ToInt32(hex, 16)));
            }
            set
            {
                var rgb = new A.RgbColorModelHex { Val = (value.ToArgb() & 0xFFFFFF).ToString("X6") };
                Wrappers.Place(m_Owner(), new A.SolidFill(rgb), m_Order);
            }
        }
    }

    public interface IFontData
    {
        string FontName { get; }
    }

    public class FontData : IFontData
    {
        public FontData(string fontName)
        {
            FontName = fontName;
        }

        public string FontName { get; private set; }
    }

    public interface IPortionFormat
    {
        IFontData LatinFont { get; set; }
        float FontHeight { get; set; }
        IFillFormat FillFormat { get; }
    }

    internal class PortionFormat : IPortionFormat
    {
        private readonly Portion m_Portion;

        public PortionFormat(Portion portion)
        {
            m_Portion = portion;
            FillFormat = new FillFormat(Properties, Wrappers.RunPropertiesOrder);
        }

        private OpenXmlCompositeElement Properties()
        {
            var run = m_Portion.Element;
            var rPr = run.GetFirstChild<A.RunProperties>();
            if (rPr == null) run.InsertAt(rPr = new A.RunProperties(), 0);
            return rPr;
        }

        public IFillFormat FillFormat { get; private set; }

        /// <summary>The run's own Latin font, or null when it inherits one.</summary>
        public IFontData LatinFont
        {
            get
            {
                var latin = m_Portion.Element.GetFirstChild<A.RunProperties>()?.GetFirstChild<A.LatinFont>();
                return latin?.Typeface == null ? null : new FontData(latin.Typeface.Value);
            }
            set
            {
                var rPr = Properties();
                if (value == null) rPr.RemoveAllChildren<A.LatinFont>();
                else Wrappers.Place(rPr, new A.LatinFont { Typeface = value.FontName }, Wrappers.RunPropertiesOrder);
            }
        }

        /// <summary>The run's own size in points, or NaN when it inherits one.</summary>
        public float FontHeight
        {
            get
            {
                var size = m_Portion.Element.GetFirstChild<A.RunProperties>()?.FontSize;
                return size == null ? float.NaN : size.Value / 100f;
            }
            set
            {
                var rPr = (A.RunProperties)Properties();
                rPr.FontSize = float.IsNaN(value) ? null : new Int32Value((int)Math.Round(value * 100));
            }
        }
    }

    public interface IPortion
    {
        string Text { get; set; }
        IPortionFormat PortionFormat { get; }
    }

    /// <summary>A run of text (a:r, or a:fld for a field).</summary>
    public class Portion : IPortion
    {
        internal readonly OpenXmlCompositeElement Element;

        internal Portion(OpenXmlCompositeElement element)
        {
            Element = element;
            PortionFormat = new PortionFormat(this);
        }

        public Portion() : this(new A.Run(new A.RunProperties { Language = "en-US" }, new A.Text("")))
        {
        }

        /// <summary>A detached copy of the run, formatting included.</summary>
        public Portion(Portion portion) : this(Clone(portion.Element))
        {
        }

        private static OpenXmlCompositeElement Clone(OpenXmlCompositeElement e)
        {
            // A copied field becomes a plain run, so the copy does not update as a field.
            if (e is A.Field f)
                return new A.Run(f.GetFirstChild<A.RunProperties>()?.CloneNode(true) ?? new A.RunProperties(), new A.Text(f.Text?.Text ?? ""));
            return (OpenXmlCompositeElement)e.CloneNode(true);
        }

        internal static Portion For(OpenXmlCompositeElement e) => Wrappers.Get(e, () => new Portion(e));

        public IPortionFormat PortionFormat { get; private set; }

        public string Text
        {
            get { return Element.GetFirstChild<A.Text>()?.Text ?? ""; }
            set
            {
                var t = Element.GetFirstChild<A.Text>();
                if (t == null) Element.Append(t = new A.Text());
                t.Text = value ?? "";
            }
        }
    }

    public interface IPortionCollection : IEnumerable<IPortion>
    {
        int Count { get; }
        IPortion this[int index] { get; }
        void Add(IPortion portion);
        void Insert(int index, IPortion portion);
        void RemoveAt(int index);
        bool Remove(IPortion portion);
        void Clear();
    }

    internal class PortionCollection : IPortionCollection
    {
        private readonly A.Paragraph m_Paragraph;

        public PortionCollection(A.Paragraph paragraph)
        {
            m_Paragraph = paragraph;
        }

        private List<OpenXmlCompositeElement> Runs =>
            m_Paragraph.ChildElements.Where(e => e is A.Run || e is A.Field).Cast<OpenXmlCompositeElement>().ToList();

        public int Count => Runs.Count;
        public IPortion this[int index] => Portion.For(Runs[index]);

        public void Add(IPortion portion) => Insert(Count, portion);

        /// <summary>Puts the run at index, before the paragraph's end marks; a run in use elsewhere moves.</summary>
        public void Insert(int index, IPortion portion)
        {
            var e = ((Portion)portion).Element;
            if (e.Parent != null) e.Remove();
            var runs = Runs;
            if (index < runs.Count) m_Paragraph.InsertBefore(e, runs[index]);
            else if (runs.Count > 0) m_Paragraph.InsertAfter(e, runs[runs.Count - 1]);
            else
            {
                var end = m_Paragraph.GetFirstChild<A.EndParagraphRunProperties>();
                if (end != null) m_Paragraph.InsertBefore(e, end);
                else m_Paragraph.Append(e);
            }
        }

        public void RemoveAt(int index) => Runs[index].Remove();

        public bool Remove(IPortion portion)
        {
            var e = ((Portion)portion).Element;
            if (e.Parent != m_Paragraph) return false;
            if (e.Parent != null) e.Remove();
            return true;
        }

        public void Clear()
        {
            foreach (var e in m_Paragraph.ChildElements.Where(c => c is A.Run || c is A.Field || c is A.Break).ToList())
                if (e.Parent != null) e.Remove();
        }

        public IEnumerator<IPortion> GetEnumerator() => Runs.Select(r => (IPortion)Portion.For(r)).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public interface IBulletFormat
    {
        BulletType Type { get; set; }
        char Char { get; set; }
        float Height { get; set; }
        NullableBool IsBulletHardColor { get; set; }
        NullableBool IsBulletHardFont { get; set; }
        short NumberedBulletStartWith { get; set; }
        NumberedBulletStyle NumberedBulletStyle { get; set; }
    }

    public interface IParagraphFormat
    {
        float SpaceAfter { get; set; }
        float SpaceBefore { get; set; }
        IBulletFormat Bullet { get; }
    }

    /// <summary>A paragraph's properties (a:pPr): spacing and bullet.</summary>
    internal class ParagraphFormat : IParagraphFormat, IBulletFormat
    {
        private readonly A.Paragraph m_Paragraph;

        public ParagraphFormat(A.Paragraph paragraph)
        {
            m_Paragraph = paragraph;
        }

        private A.ParagraphProperties Props
        {
            get
            {
                var pPr = m_Paragraph.ParagraphProperties;
                if (pPr == null) m_Paragraph.InsertAt(pPr = new A.ParagraphProperties(), 0);
                return pPr;
            }
        }

        private void Set(OpenXmlElement e) => Wrappers.Place(Props, e, Wrappers.ParagraphPropertiesOrder);

        /// <summary>Spacing in points; NaN when the paragraph inherits it.</summary>
        public float SpaceAfter
        {
            get { return Points(m_Paragraph.ParagraphProperties?.GetFirstChild<A.SpaceAfter>()); }
            // The value is always taken as points and stored as spcPts, and the getter reads only
            // spcPts, so percentage spacing reads as NaN; in Aspose.Slides a positive value means
            // a percentage and a negative one means points.
            set { if (!float.IsNaN(value)) Set(new A.SpaceAfter(new A.SpacingPoints { Val = (int)(value * 100) })); }
        }

        public float SpaceBefore
        {
            get { return Points(m_Paragraph.ParagraphProperties?.GetFirstChild<A.SpaceBefore>()); }
            set { if (!float.IsNaN(value)) Set(new A.SpaceBefore(new A.SpacingPoints { Val = (int)(value * 100) })); }
        }

        private static float Points(OpenXmlElement spacing)
        {
            var pts = spacing?.GetFirstChild<A.SpacingPoints>()?.Val;
            return pts == null ? float.NaN : pts.Value / 100f;
        }

        public IBulletFormat Bullet => this;

        public BulletType Type
        {
            get
            {
                var p = m_Paragraph.ParagraphProperties;
                if (p == null) return BulletType.NotDefined;
                if (p.GetFirstChild<A.NoBullet>() != null) return BulletType.None;
                if (p.GetFirstChild<A.CharacterBullet>() != null) return BulletType.Symbol;
                if (p.GetFirstChild<A.AutoNumberedBullet>() != null) return BulletType.Numbered;
                if (p.GetFirstChild<A.PictureBullet>() != null) return BulletType.Picture;
                return BulletType.NotDefined;
            }
            set
            {
                if (value == Type) return;
                switch (value)
                {
                    case BulletType.None: Set(new A.NoBullet()); break;
                    case BulletType.Symbol: Set(new A.CharacterBullet { Char = "\u2022" }); break;
                    case BulletType.Numbered: Set(new A.AutoNumberedBullet { Type = A.TextAutoNumberSchemeValues.ArabicPeriod }); break;
                    default:
                        foreach (var e in Props.ChildElements.Where(c => c is A.NoBullet || c is A.CharacterBullet || c is A.AutoNumberedBullet).ToList()) e.Remove();
                        break;
                }
            }
        }

        public char Char
        {
            get { var c = m_Paragraph.ParagraphProperties?.GetFirstChild<A.CharacterBullet>()?.Char?.Value; return string.IsNullOrEmpty(c) ? '\0' : c[0]; }
            set { if (value != '\0') Set(new A.CharacterBullet { Char = value.ToString() }); }
        }

        /// <summary>The bullet size in percent of the text; NaN when not set.</summary>
        public float Height
        {
            get { var v = m_Paragraph.ParagraphProperties?.GetFirstChild<A.BulletSizePercentage>()?.Val; return v == null ? float.NaN : v.Value / 1000f; }
            set { if (!float.IsNaN(value)) Set(new A.BulletSizePercentage { Val = (int)(value * 1000) }); }
        }

        public NullableBool IsBulletHardColor
        {
            get { return Hard<A.BulletColor, A.BulletColorText>(); }
            // Only False is acted on, by writing buClrTx here and buFontTx for IsBulletHardFont;
            // True and NotDefined are ignored, while in Aspose.Slides True makes the bullet keep
            // its own colour or font.
            set { if (value == NullableBool.False) Set(new A.BulletColorText()); }
        }

        public NullableBool IsBulletHardFont
        {
            get { return Hard<A.BulletFont, A.BulletFontText>(); }
            set { if (value == NullableBool.False) Set(new A.BulletFontText()); }
        }

        private NullableBool Hard<THard, TFollow>() where THard : OpenXmlElement where TFollow : OpenXmlElement
        {
            var p = m_Paragraph.ParagraphProperties;
            if (p?.GetFirstChild<THard>() != null) return NullableBool.True;
            if (p?.GetFirstChild<TFollow>() != null) return NullableBool.False;
            return NullableBool.NotDefined;
        }

        public short NumberedBulletStartWith
        {
            get { return (short)(m_Paragraph.ParagraphProperties?.GetFirstChild<A.AutoNumberedBullet>()?.StartAt?.Value ?? 1); }
            set { var b = Props.GetFirstChild<A.AutoNumberedBullet>(); if (b != null) b.StartAt = value; }
        }

        private static readonly Dictionary<NumberedBulletStyle, A.TextAutoNumberSchemeValues> s_Schemes = new Dictionary<NumberedBulletStyle, A.TextAutoNumberSchemeValues>
        {
            { NumberedBulletStyle.BulletArabicPeriod, A.TextAutoNumberSchemeValues.ArabicPeriod },
            { NumberedBulletStyle.BulletArabicParenRight, A.TextAutoNumberSchemeValues.ArabicParenR },
            { NumberedBulletStyle.BulletRomanUCPeriod, A.TextAutoNumberSchemeValues.RomanUpperCharacterPeriod },
            { NumberedBulletStyle.BulletRomanLCPeriod, A.TextAutoNumberSchemeValues.RomanLowerCharacterPeriod },
            { NumberedBulletStyle.BulletAlphaUCPeriod, A.TextAutoNumberSchemeValues.AlphaUpperCharacterPeriod },
            { NumberedBulletStyle.BulletAlphaLCPeriod, A.TextAutoNumberSchemeValues.AlphaLowerCharacterPeriod },
            { NumberedBulletStyle.BulletAlphaLCParenRight, A.TextAutoNumberSchemeValues.AlphaLowerCharacterParenR }
        };

        public NumberedBulletStyle NumberedBulletStyle
        {
            get
            {
                var t = m_Paragraph.ParagraphProperties?.GetFirstChild<A.AutoNumberedBullet>()?.Type;
                return t == null ? NumberedBulletStyle.NotDefined : s_Schemes.FirstOrDefault(kv => kv.Value == t.Value).Key;
            }
            set
            {
                var b = Props.GetFirstChild<A.AutoNumberedBullet>();
                // Styles outside the seven mapped in s_Schemes are ignored on set in this stub,
                // while Aspose.Slides accepts every NumberedBulletStyle value.
                if (b != null && s_Schemes.ContainsKey(value)) b.Type = s_Schemes[value];
            }
        }
    }

    public interface IParagraph
    {
        /// <summary>
        /// Text is read-only in this stub, while Aspose.Slides also lets a paragraph's text be set.
        /// </summary>
        string Text { get; }
        IPortionCollection Portions { get; }
        IParagraphFormat ParagraphFormat { get; }
    }

    public class Paragraph : IParagraph
    {
        internal readonly A.Paragraph Element;

        internal Paragraph(A.Paragraph element)
        {
            Element = element;
            Portions = new PortionCollection(element);
            ParagraphFormat = new ParagraphFormat(element);
        }

        public Paragraph() : this(new A.Paragraph())
        {
        }

        /// <summary>A detached copy of the paragraph, runs and formatting included.</summary>
        public Paragraph(Paragraph paragraph) : this((A.Paragraph)paragraph.Element.CloneNode(true))
        {
        }

        internal static Paragraph For(A.Paragraph e) => Wrappers.Get(e, () => new Paragraph(e));

        public string Text => string.Concat(Portions.Select(p => p.Text));
        public IPortionCollection Portions { get; private set; }
        public IParagraphFormat ParagraphFormat { get; private set; }
    }

    public interface IParagraphCollection : IEnumerable<IParagraph>
    {
        int Count { get; }
        IParagraph this[int index] { get; }
        void Add(IParagraph paragraph);
        void Insert(int index, IParagraph paragraph);
        void RemoveAt(int index);
        void Clear();
        void AddFromHtml(string html);
    }

    internal class ParagraphCollection : IParagraphCollection
    {
        private readonly OpenXmlCompositeElement m_Body;

        public ParagraphCollection(OpenXmlCompositeElement body)
        {
            m_Body = body;
        }

        private List<A.Paragraph> Items => m_Body.Elements<A.Paragraph>().ToList();

        public int Count => Items.Count;
        public IParagraph this[int index] => Paragraph.For(Items[index]);

        public void Add(IParagraph paragraph) => Insert(Count, paragraph);

        public void Insert(int index, IParagraph paragraph)
        {
            var e = ((Paragraph)paragraph).Element;
            if (e.Parent != null) e.Remove();
            var items = Items;
            if (index < items.Count) m_Body.InsertBefore(e, items[index]);
            else m_Body.Append(e);
        }

        public void RemoveAt(int index) => Items[index].Remove();

        public void Clear()
        {
            foreach (var p in Items) p.Remove();
        }

        public void AddFromHtml(string html)
        {
            foreach (var p in HtmlText.Parse(html))
                m_Body.Append(p);
        }

        public IEnumerator<IParagraph> GetEnumerator() => Items.Select(p => (IParagraph)Paragraph.For(p)).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public interface ITextFrame
    {
        IParagraphCollection Paragraphs { get; }
        string Text { get; set; }
        IBaseSlide Slide { get; }
    }

    /// <summary>The text body of a shape or table cell.</summary>
    public class TextFrame : ITextFrame
    {
        internal readonly OpenXmlCompositeElement Body;

        internal TextFrame(OpenXmlCompositeElement body, IBaseSlide slide)
        {
            Body = body;
            Slide = slide;
            Paragraphs = new ParagraphCollection(body);
        }

        internal static TextFrame For(OpenXmlCompositeElement body, IBaseSlide slide) => Wrappers.Get(body, () => new TextFrame(body, slide));

        public IParagraphCollection Paragraphs { get; private set; }
        public IBaseSlide Slide { get; private set; }

        /// <summary>The paragraphs' text joined by carriage returns; setting it keeps the first run's look.</summary>
        public string Text
        {
            get { return string.Join("\r", Paragraphs.Select(p => p.Text)); }
            set
            {
                var first = Body.Elements<A.Paragraph>().FirstOrDefault();
                var pPr = first?.ParagraphProperties?.CloneNode(true);
                var rPr = first?.Descendants<A.RunProperties>().FirstOrDefault()?.CloneNode(true);
                foreach (var p in Body.Elements<A.Paragraph>().ToList()) p.Remove();
                foreach (var line in (value ?? "").Replace("\r\n", "\r").Split('\r', '\n'))
                {
                    var p = new A.Paragraph();
                    if (pPr != null) p.Append(pPr.CloneNode(true));
                    p.Append(new A.Run(rPr?.CloneNode(true) ?? new A.RunProperties { Language = "en-US" }, new A.Text(line)));
                    Body.Append(p);
                }
            }
        }
    }
}

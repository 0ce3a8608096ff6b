// Stand-in for Aspose.Words' paragraphs, runs and their formatting (Paragraph, Run, Font,
// ParagraphFormat). Runs read and write the text of their w:r element; formatting reads and
// writes the w:rPr and w:pPr of the real elements (lengths in points).
using System;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using DocumentFormat.OpenXml;
using Aspose.Words.Lists;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words
{
    public enum ParagraphAlignment { Left, Center, Right, Justify }

    public enum LineSpacingRule { AtLeast, Exactly, Multiple }

    public enum OutlineLevel { Level1, Level2, Level3, Level4, Level5, Level6, Level7, Level8, Level9, BodyText }

    public enum StyleIdentifier { Normal = 0, Heading1 = 1, Heading2, Heading3, Heading4, Heading5, Heading6, Heading7, Heading8, Heading9, User = 4094 }

    public enum Underline { None, Single }

    public class Paragraph : CompositeNode
    {
        internal Paragraph()
        {
        }

        public Paragraph(Document doc)
        {
            Bind(doc, new W.Paragraph());
        }

        public override NodeType NodeType => NodeType.Paragraph;

        public NodeCollection<Run> Runs => new NodeCollection<Run>(this, NodeType.Run);

        public ParagraphFormat ParagraphFormat => new ParagraphFormat(this);

        public ListFormat ListFormat => new ListFormat(this);

        public override string GetText() => base.GetText() + "\r";

        internal W.ParagraphProperties Props(bool create)
        {
            var p = (W.Paragraph)El;
            return p.ParagraphProperties ?? (create ? p.ParagraphProperties = new W.ParagraphProperties() : null);
        }
    }

    public class Run : Node
    {
        internal Run()
        {
        }

        public Run(Document doc, string text)
        {
            Bind(doc, new W.Run());
            Text = text;
        }

        public override NodeType NodeType => NodeType.Run;

        public Paragraph ParentParagraph => (Paragraph)GetAncestor(NodeType.Paragraph);

        public Font Font => new Font(Doc, create => ((W.Run)El).RunProperties ?? (create ? ((W.Run)El).RunProperties = new W.RunProperties() : null));

        public override string GetText() => Text;

        /// <summary>The run's text; tabs are "\t", line breaks "\v", page breaks "\f", field codes are included.</summary>
        public string Text
        {
            get
            {
                var sb = new StringBuilder();
                foreach (var e in El.ChildElements)
                {
                    switch (e)
                    {
                        case W.Text t: sb.Append(t.Text); break;
                        case W.FieldCode c: sb.Append(c.Text); break;
                        case W.TabChar _: sb.Append('\t'); break;
                        case W.Break b: sb.Append(b.Type?.Value == W.BreakValues.Page ? '\f' : '\v'); break;
                        case W.CarriageReturn _: sb.Append('\v'); break;
                        case W.NoBreakHyphen _: sb.Append('-'); break;
                    }
                }
                return sb.ToString();
            }
            set
            {
                bool isCode = El.GetFirstChild<W.FieldCode>() != null && El.GetFirstChild<W.Text>() == null;
                foreach (var e in El.ChildElements.Where(e => !(e is W.RunProperties)).ToList()) e.Remove();
                foreach (var part in Regex.Split(value ?? "", "(\r\n|[\t\n\v\r\f])"))
                {
                    switch (part)
                    {
                        case "": break;
                        case "\t": El.AppendChild(new W.TabChar()); break;
                        case "\f": El.AppendChild(new W.Break { Type = W.BreakValues.Page }); break;
                        case "\r\n": case "\n": case "\v": case "\r": El.AppendChild(new W.Break()); break;
                        default:
                            El.AppendChild(isCode ? (OpenXmlElement)new W.FieldCode(part) { Space = SpaceProcessingModeValues.Preserve }
                                : new W.Text(part) { Space = SpaceProcessingModeValues.Preserve });
                            break;
                    }
                }
            }
        }
    }

    /// <summary>Character formatting held in a w:rPr (of a run, a style or a document builder).</summary>
    public class Font
    {
        private readonly Document m_Doc;
        private readonly Func<bool, W.RunProperties> m_Props;

        internal Font(Document doc, Func<bool, W.RunProperties> props)
        {
            m_Doc = doc;
            m_Props = props;
        }

        private W.RunProperties Get => m_Props(false);

        private W.RunProperties Set => m_Props(true);

        internal static bool On(W.OnOffType value) => value != null && (value.Val == null || value.Val.Value);

        public bool Bidi
        {
            get => On(Get?.RightToLeftText);
            set => Set.RightToLeftText = value ? new W.RightToLeftText() : null;
        }

        /// <summary>
        /// This property is set-only here, while Aspose's Font.StyleName can also be read.
        /// </summary>
        public string StyleName
        {
            set => Set.RunStyle = new W.RunStyle { Val = (m_Doc.Styles[value] ?? throw new ArgumentException("No style named " + value)).Id };
        }

        public string Name
        {
            get => Get?.RunFonts?.Ascii?.Value;
            set => Set.RunFonts = new W.RunFonts { Ascii = value, HighAnsi = value, ComplexScript = value, EastAsia = value };
        }

        /// <summary>Size in points; 10 where nothing is set.</summary>
        public double Size
        {
            // Only the run's own w:sz is read, and it is halved, so a Val of 23 gives 11.5. Styles
            // and document defaults are not consulted here, whereas Aspose reports the size
            // inherited through the style chain.
            get => double.TryParse(Get?.FontSize?.Val?.Value, NumberStyles.Float, CultureInfo.InvariantCulture, out double half) ? half / 2 : 10;
            set
            {
                string half = Math.Round(value * 2).ToString(CultureInfo.InvariantCulture);
                Set.FontSize = new W.FontSize { Val = half };
                Set.FontSizeComplexScript = new W.FontSizeComplexScript { Val = half };
            }
        }

        /// <summary>The colour; automatic colour is Color.Empty.</summary>
        public Color Color
        {
            get
            {
                string hex = Get?.Color?.Val?.Value;
                return hex == null || hex.Length != 6 || !int.TryParse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out int rgb)
                    ? Color.Empty : Color.FromArgb(255, Color.FromArgb(rgb));
            }
            set => Set.Color = new W.Color { Val = value.IsEmpty ? "auto" : $"{value.R:X2}{value.G:X2}{value.B:X2}" };
        }

        /// <summary>
        /// Bold and Italic are read-only here and look only at the w:rPr itself, while in Aspose
        /// they can also be set.
        /// </summary>
        public bool Bold => On(Get?.Bold);

        public bool Italic => On(Get?.Italic);

        /// <summary>
        /// Any underline kind other than none reads as Single here, while Aspose's Underline enum
        /// tells double, dotted and other kinds apart.
        /// </summary>
        public Underline Underline =>
            Get?.Underline == null || Get.Underline.Val?.Value == W.UnderlineValues.None ? Underline.None : Underline.Single;
    }

    /// <summary>Paragraph formatting held in a paragraph's w:pPr (lengths in points).</summary>
    public class ParagraphFormat
    {
        private readonly Paragraph m_Para;

        internal ParagraphFormat(Paragraph para)
        {
            m_Para = para;
        }

        /// <summary>
        /// Getters read only the paragraph's own w:pPr, so values that come from its style or from
        /// the document defaults are not seen; Aspose's ParagraphFormat reports formatting
        /// inherited through the style.
        /// </summary>
        private W.ParagraphProperties Get => m_Para.Props(false);

        private W.ParagraphProperties Set => m_Para.Props(true);

        private W.Indentation Indent => Set.Indentation ?? (Set.Indentation = new W.Indentation());

        private W.SpacingBetweenLines Spacing => Set.SpacingBetweenLines ?? (Set.SpacingBetweenLines = new W.SpacingBetweenLines());

        private static double Points(string twips) =>
            double.TryParse(twips, NumberStyles.Float, CultureInfo.InvariantCulture, out double t) ? t / 20 : 0;

        private static string Twips(double points) => Math.Round(points * 20).ToString(CultureInfo.InvariantCulture);

        private static bool On(W.OnOffType value) => Font.On(value);

        public ParagraphAlignment Alignment
        {
            get
            {
                var value = Get?.Justification?.Val?.Value;
                // Only four alignments exist here, so a value such as distribute reads as Left,
                // where Aspose has its own ParagraphAlignment.Distributed.
                return value == W.JustificationValues.Center ? ParagraphAlignment.Center
                    : value == W.JustificationValues.Right || value == W.JustificationValues.End ? ParagraphAlignment.Right
                    : value == W.JustificationValues.Both ? ParagraphAlignment.Justify : ParagraphAlignment.Left;
            }
            set => Set.Justification = new W.Justification
            {
                Val = value == ParagraphAlignment.Center ? W.JustificationValues.Center
                    : value == ParagraphAlignment.Right ? W.JustificationValues.Right
                    : value == ParagraphAlignment.Justify ? W.JustificationValues.Both : W.JustificationValues.Left
            };
        }

        public bool Bidi
        {
            get => On(Get?.BiDi);
            set => Set.BiDi = value ? new W.BiDi() : null;
        }

        public double FirstLineIndent
        {
            get => Get?.Indentation?.Hanging != null ? -Points(Get.Indentation.Hanging) : Points(Get?.Indentation?.FirstLine);
            set
            {
                Indent.FirstLine = value >= 0 ? Twips(value) : null;
                Indent.Hanging = value < 0 ? Twips(-value) : null;
            }
        }

        public double LeftIndent
        {
            get => Points(Get?.Indentation?.Left ?? Get?.Indentation?.Start);
            set => Indent.Left = Twips(value);
        }

        public double RightIndent
        {
            get => Points(Get?.Indentation?.Right ?? Get?.Indentation?.End);
            set => Indent.Right = Twips(value);
        }

        public bool KeepTogether
        {
            get => On(Get?.KeepLines);
            set => Set.KeepLines = value ? new W.KeepLines() : null;
        }

        public bool KeepWithNext
        {
            get => On(Get?.KeepNext);
            set => Set.KeepNext = value ? new W.KeepNext() : null;
        }

        /// <summary>Line spacing in points; with the Multiple rule 12 points is single spacing.</summary>
        public double LineSpacing
        {
            get
            {
                string line = Get?.SpacingBetweenLines?.Line?.Value;
                if (line == null) return 12;
                return LineSpacingRule == LineSpacingRule.Multiple ? Points(line) * 20 / 240 * 12 : Points(line);
            }
            set => Spacing.Line = LineSpacingRule == LineSpacingRule.Multiple ? Math.Round(value / 12 * 240).ToString(CultureInfo.InvariantCulture) : Twips(value);
        }

        public LineSpacingRule LineSpacingRule
        {
            get
            {
                var rule = Get?.SpacingBetweenLines?.LineRule?.Value;
                return rule == W.LineSpacingRuleValues.Exact ? LineSpacingRule.Exactly
                    : rule == W.LineSpacingRuleValues.AtLeast ? LineSpacingRule.AtLeast : LineSpacingRule.Multiple;
            }
            set
            {
                double points = LineSpacing;
                Spacing.LineRule = value == LineSpacingRule.Exactly ? W.LineSpacingRuleValues.Exact
                    : value == LineSpacingRule.AtLeast ? W.LineSpacingRuleValues.AtLeast : W.LineSpacingRuleValues.Auto;
                LineSpacing = points;
            }
        }

        public bool NoSpaceBetweenParagraphsOfSameStyle
        {
            get => On(Get?.ContextualSpacing);
            set => Set.ContextualSpacing = value ? new W.ContextualSpacing() : null;
        }

        public OutlineLevel OutlineLevel
        {
            get => Get?.OutlineLevel?.Val != null && Get.OutlineLevel.Val.Value < 9 ? (OutlineLevel)Get.OutlineLevel.Val.Value : OutlineLevel.BodyText;
            set => Set.OutlineLevel = value == OutlineLevel.BodyText ? null : new W.OutlineLevel { Val = (int)value };
        }

        public bool PageBreakBefore
        {
            get => On(Get?.PageBreakBefore);
            set => Set.PageBreakBefore = value ? new W.PageBreakBefore() : null;
        }

        public double SpaceAfter
        {
            get => Points(Get?.SpacingBetweenLines?.After);
            set => Spacing.After = Twips(value);
        }

        public double SpaceBefore
        {
            get => Points(Get?.SpacingBetweenLines?.Before);
            set => Spacing.Before = Twips(value);
        }

        public bool SpaceAfterAuto
        {
            get => Get?.SpacingBetweenLines?.AfterAutoSpacing?.Value == true;
            set => Spacing.AfterAutoSpacing = value ? (OnOffValue)true : null;
        }

        public bool SpaceBeforeAuto
        {
            get => Get?.SpacingBetweenLines?.BeforeAutoSpacing?.Value == true;
            set => Spacing.BeforeAutoSpacing = value ? (OnOffValue)true : null;
        }

        public Style Style
        {
            get => m_Para.Doc.Styles.ById(Get?.ParagraphStyleId?.Val?.Value ?? "Normal");
            set => Set.ParagraphStyleId = new W.ParagraphStyleId { Val = value.Id };
        }

        public string StyleName
        {
            get => Style?.Name ?? "Normal";
            set => Style = m_Para.Doc.Styles[value] ?? throw new ArgumentException("No style named " + value);
        }

        /// <summary>Normal and the nine headings are told apart; any other style is User.</summary>
        public StyleIdentifier StyleIdentifier
        {
            // Aspose gives built-in styles such as Title or List Paragraph their own identifiers,
            // but here they all read as User.
            get
            {
                string name = (StyleName ?? "").ToLowerInvariant();
                if (name == "normal") return StyleIdentifier.Normal;
                if (name.Length == 9 && name.StartsWith("heading ", StringComparison.Ordinal) && char.IsDigit(name[8]) && name[8] != '0')
                    return (StyleIdentifier)(name[8] - '0');
                return StyleIdentifier.User;
            }
            set
            {
                string name = value == StyleIdentifier.Normal ? "Normal" : "heading " + (int)value;
                Set.ParagraphStyleId = new W.ParagraphStyleId { Val = m_Para.Doc.Styles[name]?.Id ?? name.Replace(" ", "").Replace('h', 'H') };
            }
        }

        public bool SuppressAutoHyphens
        {
            get => On(Get?.SuppressAutoHyphens);
            set => Set.SuppressAutoHyphens = value ? new W.SuppressAutoHyphens() : null;
        }

        public bool WidowControl
        {
            get => On(Get?.WidowControl);
            set => Set.WidowControl = value ? new W.WidowControl() : null;
        }
    }
}

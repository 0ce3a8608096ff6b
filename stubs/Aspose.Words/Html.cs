// Part of the Aspose.Words stand-in: DocumentBuilder.InsertHtml turns simple HTML into paragraphs,
// runs and tables at the cursor. Block elements (p, div, headings, list items...) make paragraphs;
// b/strong, i/em, u, s, sup/sub, code, font and the CSS properties font-weight, font-style,
// text-decoration, color, font-size, font-family and text-align format the text; ul/ol items get
// a bullet or number and an indent; <br> is a line break; links become HYPERLINK fields; tables
// become Word tables; data: images are inserted. Other tags are dropped, entities decoded.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text.RegularExpressions;
using DocumentFormat.OpenXml;
using W = DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words
{
    public partial class DocumentBuilder
    {
        private static readonly Regex s_Token = new Regex(@"<!--.*?-->|<(/?)([a-zA-Z][a-zA-Z0-9]*)((?:[^>""']|""[^""]*""|'[^']*')*)>|<[!?][^>]*>|([^<]+)", RegexOptions.Singleline);
        private static readonly Regex s_Attribute = new Regex(@"([\w-]+)\s*=\s*(?:""([^""]*)""|'([^']*)'|([^\s>]+))");
        private static readonly HashSet<string> s_Blocks = new HashSet<string> { "p", "div", "h1", "h2", "h3", "h4", "h5", "h6", "li", "blockquote", "pre", "address", "center", "section", "article", "header", "footer", "dt", "dd", "ul", "ol" };
        private static readonly HashSet<string> s_Void = new HashSet<string> { "br", "img", "hr", "meta", "link", "input", "col", "wbr", "area", "base" };

        public void InsertHtml(string html) => InsertHtml(html, false);

        /// <summary>Inserts the HTML at the cursor; with useBuilderFormatting its text starts from the builder's font.</summary>
        public void InsertHtml(string html, bool useBuilderFormatting)
        {
            var baseFont = useBuilderFormatting ? (W.RunProperties)m_Font.CloneNode(true) : new W.RunProperties();
            var basePara = m_Para.Props(false)?.CloneNode(true);
            var formats = new List<KeyValuePair<string, Action<W.RunProperties>>>();
            var lists = new Stack<int[]>();
            var tables = new Stack<Tuple<W.Table, Paragraph, Node>>();
            string link = null;
            int skip = 0, pre = 0;
            bool started = m_Node == null ? m_Para.HasChildNodes : m_Node.PreviousSibling != null, pending = false, trim = true;

            void NewParagraph(bool always)
            {
                if (always || pending || started)
                {
                    InsertBreak(BreakType.ParagraphBreak);
                    ((W.Paragraph)m_Para.El).ParagraphProperties = (W.ParagraphProperties)basePara?.CloneNode(true);
                }
                pending = started = false;
                trim = true;
            }

            void AddRun(W.Run run)
            {
                if (pending) NewParagraph(true);
                var props = (W.RunProperties)baseFont.CloneNode(true);
                foreach (var f in formats) f.Value(props);
                run.RunProperties = props;
                if (link == null) InsertNode(Node.Of(m_Doc, run));
                else
                {
                    props.Underline = new W.Underline { Val = W.UnderlineValues.Single };
                    props.Color = new W.Color { Val = "0563C1" };
                    foreach (var e in FieldElements($" HYPERLINK \"{link}\" ", new List<OpenXmlElement> { run }, null)) InsertNode(Node.Of(m_Doc, e));
                }
                started = true;
            }

            foreach (Match token in s_Token.Matches(html ?? ""))
            {
                if (token.Groups[4].Success)
                {
                    if (skip > 0) continue;
                    string text = WebUtility.HtmlDecode(pre > 0 ? token.Value : Regex.Replace(token.Value, @"[ \t\r\n\f]+", " "));
                    if (trim) text = text.TrimStart(' ', '\r', '\n');
                    if (text.Length == 0) continue;
                    trim = false;
                    AddRun((W.Run)new Run(m_Doc, text).El);
                    continue;
                }
                if (!token.Groups[2].Success) continue;
                string tag = token.Groups[2].Value.ToLowerInvariant();
                var attrs = s_Attribute.Matches(token.Groups[3].Value).Cast<Match>()
                    .GroupBy(a => a.Groups[1].Value.ToLowerInvariant())
                    .ToDictionary(g => g.Key, g => g.First().Groups[2].Success ? g.First().Groups[2].Value : g.First().Groups[3].Success ? g.First().Groups[3].Value : g.First().Groups[4].Value);
                bool closing = token.Groups[1].Value == "/";

                // Everything inside script, style, head and title is dropped, and the counter lets
                // nested openings balance. CSS rules in a style element are therefore never
                // applied here, whereas Aspose.Words reads such style sheets.
                if (tag == "script" || tag == "style" || tag == "head" || tag == "title")
                {
                    skip += closing ? -1 : token.Value.EndsWith("/>") ? 0 : 1;
                    continue;
                }
                if (skip > 0) continue;

                if (closing)
                {
                    int at = formats.FindLastIndex(f => f.Key == tag);
                    if (at >= 0) formats.RemoveRange(at, formats.Count - at);
                    if (tag == "a") link = null;
                    else if (tag == "pre") pre = Math.Max(0, pre - 1);
                    else if ((tag == "ul" || tag == "ol") && lists.Count > 0) lists.Pop();
                    if (tag == "td" || tag == "th") pending = false;
                    else if (tag == "table" && tables.Count > 0)
                    {
                        var t = tables.Pop();
                        int columns = t.Item1.Elements<W.TableRow>().Select(r => r.Elements<W.TableCell>().Count()).DefaultIfEmpty(1).Max();
                        foreach (var row in t.Item1.Elements<W.TableRow>().Where(r => !r.Elements<W.TableCell>().Any())) row.AppendChild(new W.TableCell(new W.Paragraph()));
                        t.Item1.InsertAfter(new W.TableGrid(Enumerable.Range(0, Math.Max(1, columns)).Select(i => new W.GridColumn())), t.Item1.GetFirstChild<W.TableProperties>());
                        m_Para = t.Item2;
                        m_Node = t.Item3;
                        pending = started = false;
                        trim = true;
                    }
                    else if (s_Blocks.Contains(tag)) pending = true;
                    continue;
                }

                switch (tag)
                {
                    case "br":
                        AddRun(new W.Run(new W.Break()));
                        trim = true;
                        continue;
                    case "img":
                        // Only data: URIs with base64 content are read, and any other src is
                        // skipped without error. Aspose.Words also loads linked images from files
                        // and web addresses.
                        var data = attrs.TryGetValue("src", out string src) ? Regex.Match(src, @"^data:image/[\w+.-]+;base64,(.*)$", RegexOptions.Singleline) : Match.Empty;
                        if (!data.Success) continue;
                        if (pending) NewParagraph(true);
                        var shape = InsertImage(Convert.FromBase64String(data.Groups[1].Value.Trim()));
                        if (attrs.TryGetValue("width", out string w) && double.TryParse(w, NumberStyles.Float, CultureInfo.InvariantCulture, out double wpx)) shape.Width = wpx * 0.75;
                        if (attrs.TryGetValue("height", out string h) && double.TryParse(h, NumberStyles.Float, CultureInfo.InvariantCulture, out double hpx)) shape.Height = hpx * 0.75;
                        started = true;
                        continue;
                    case "table":
                        NewParagraph(false);
                        var table = new W.Table(new W.TableProperties(
                            new W.TableWidth { Type = W.TableWidthUnitValues.Auto, Width = "0" },
                            new W.TableBorders(new W.TopBorder { Val = W.BorderValues.Single, Size = 4 }, new W.LeftBorder { Val = W.BorderValues.Single, Size = 4 },
                                new W.BottomBorder { Val = W.BorderValues.Single, Size = 4 }, new W.RightBorder { Val = W.BorderValues.Single, Size = 4 },
                                new W.InsideHorizontalBorder { Val = W.BorderValues.Single, Size = 4 }, new W.InsideVerticalBorder { Val = W.BorderValues.Single, Size = 4 })));
                        m_Para.El.InsertBeforeSelf(table);
                        tables.Push(Tuple.Create(table, m_Para, m_Node));
                        continue;
                    case "tr":
                        tables.FirstOrDefault()?.Item1.AppendChild(new W.TableRow());
                        continue;
                    case "td":
                    case "th":
                        var tableRow = tables.FirstOrDefault()?.Item1.Elements<W.TableRow>().LastOrDefault();
                        if (tableRow == null) continue;
                        var cellPara = new W.Paragraph();
                        tableRow.AppendChild(new W.TableCell(cellPara));
                        m_Para = (Paragraph)Node.Of(m_Doc, cellPara);
                        m_Node = null;
                        pending = started = false;
                        trim = true;
                        break;
                    case "a":
                        link = attrs.TryGetValue("href", out string href) ? href.Replace("\"", "%22") : null;
                        break;
                    case "pre":
                        pre++;
                        break;
                    case "ul":
                    case "ol":
                        lists.Push(new[] { tag == "ol" ? 1 : 0, 0 });
                        break;
                }

                if (s_Blocks.Contains(tag) && tag != "ul" && tag != "ol")
                {
                    NewParagraph(false);
                    var props = m_Para.Props(true);
                    if (tag.Length == 2 && tag[0] == 'h' && m_Doc.Styles["heading " + tag[1]] != null)
                    {
                        props.ParagraphStyleId = new W.ParagraphStyleId { Val = m_Doc.Styles["heading " + tag[1]].Id };
                    }
                    string align = attrs.TryGetValue("align", out string a) ? a : Css(attrs, "text-align");
                    if (align != null) m_Para.ParagraphFormat.Alignment = align == "center" ? ParagraphAlignment.Center : align == "right" ? ParagraphAlignment.Right : align == "justify" ? ParagraphAlignment.Justify : ParagraphAlignment.Left;
                    if (tag == "li" && lists.Count > 0)
                    {
                        var list = lists.Peek();
                        m_Para.ParagraphFormat.LeftIndent = 18 * lists.Count;
                        // List items become plain paragraphs that start with a typed bullet or
                        // number, indented 18 points for each open list, rather than Word list
                        // numbering as Aspose.Words makes. For example, the third li of an ol
                        // nested in a ul gets lists.Count 2, so a 36-point indent, and starts with
                        // "3. ".
                        AddRun((W.Run)new Run(m_Doc, list[0] == 1 ? ++list[1] + ". " : "\u2022 ").El);
                    }
                }
                if (!s_Void.Contains(tag) && !token.Value.EndsWith("/>")) formats.Add(new KeyValuePair<string, Action<W.RunProperties>>(tag, FormatOf(tag, attrs)));
            }
        }

        private static string Css(Dictionary<string, string> attrs, string name)
        {
            if (!attrs.TryGetValue("style", out string style)) return null;
            var m = Regex.Match(style, @"(?:^|;)\s*" + name + @"\s*:\s*([^;]+)", RegexOptions.IgnoreCase);
            return m.Success ? m.Groups[1].Value.Trim().ToLowerInvariant() : null;
        }

        private static Action<W.RunProperties> FormatOf(string tag, Dictionary<string, string> attrs)
        {
            var steps = new List<Action<W.RunProperties>>();
            string weight = Css(attrs, "font-weight"), style = Css(attrs, "font-style"), decoration = Css(attrs, "text-decoration") ?? "";
            if (tag == "b" || tag == "strong" || tag == "th" || (tag.Length == 2 && tag[0] == 'h' && char.IsDigit(tag[1])) || weight == "bold" || weight == "bolder" || (int.TryParse(weight, out int wt) && wt >= 600))
                steps.Add(r => r.Bold = new W.Bold());
            if (tag == "i" || tag == "em" || style == "italic")
                steps.Add(r => r.Italic = new W.Italic());
            if (tag == "u" || tag == "ins" || decoration.Contains("underline"))
                steps.Add(r => r.Underline = new W.Underline { Val = W.UnderlineValues.Single });
            if (tag == "s" || tag == "strike" || tag == "del" || decoration.Contains("line-through"))
                steps.Add(r => r.Strike = new W.Strike());
            if (tag == "sup" || tag == "sub")
                steps.Add(r => r.VerticalTextAlignment = new W.VerticalTextAlignment { Val = tag == "sup" ? W.VerticalPositionValues.Superscript : W.VerticalPositionValues.Subscript });
            string family = tag == "code" || tag == "pre" ? "Courier New" : Css(attrs, "font-family") ?? (tag == "font" && attrs.TryGetValue("face", out string face) ? face : null);
            if (family != null)
            {
                family = family.Split(',')[0].Trim(' ', '"', '\'');
                steps.Add(r => r.RunFonts = new W.RunFonts { Ascii = family, HighAnsi = family, ComplexScript = family, EastAsia = family });
            }
            var color = ColorOf(Css(attrs, "color") ?? (tag == "font" && attrs.TryGetValue("color", out string c) ? c : null));
            if (color != null) steps.Add(r => r.Color = new W.Color { Val = color });
            // Only sizes in pt or px are read; em, percentages and keyword sizes are ignored,
            // which Aspose.Words does honour. For example, "16px" gives 16 × 0.75 = 12 points,
            // written as 24 half-points.
            var size = Regex.Match(Css(attrs, "font-size") ?? "", @"^([\d.]+)(pt|px)$");
            if (size.Success && double.TryParse(size.Groups[1].Value, NumberStyles.Float, CultureInfo.InvariantCulture, out double points))
            {
                string half = Math.Round((size.Groups[2].Value == "px" ? points * 0.75 : points) * 2).ToString(CultureInfo.InvariantCulture);
                steps.Add(r => r.FontSize = new W.FontSize { Val = half });
            }
            return r => steps.ForEach(step => step(r));
        }

        private static string ColorOf(string css)
        {
            if (string.IsNullOrEmpty(css)) return null;
            var rgb = Regex.Match(css, @"rgba?\(\s*(\d+)\s*,\s*(\d+)\s*,\s*(\d+)");
            if (rgb.Success) return string.Concat(Enumerable.Range(1, 3).Select(i => Math.Min(255, int.Parse(rgb.Groups[i].Value)).ToString("X2")));
            try
            {
                var color = ColorTranslator.FromHtml(css);
                return $"{color.R:X2}{color.G:X2}{color.B:X2}";
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}

// Part of the Aspose.Slides stand-in: turns simple HTML into text paragraphs. Block elements (p,
// div, headings, list items) and <br> start paragraphs; b/strong, i/em and u set bold, italic and
// underline; ul/ol items get symbol or numbered bullets. Other tags are dropped, entities decoded.
using System.Collections.Generic;
using System.Net;
using System.Text.RegularExpressions;
using A = DocumentFormat.OpenXml.Drawing;

namespace Aspose.Slides
{
    internal static class HtmlText
    {
        /// <summary>
        /// Tag attributes such as style, href or type are matched but never read, so colors, fonts,
        /// sizes and links in the HTML are lost. The HTML import of Aspose.Slides keeps much of
        /// such formatting.
        /// </summary>
        private static readonly Regex s_Token = new Regex(@"<(/?)([a-zA-Z][a-zA-Z0-9]*)[^>]*?(/?)>|<!--.*?-->|<![^>]*>|([^<]+)", RegexOptions.Singleline);

        public static List<A.Paragraph> Parse(string html)
        {
            var result = new List<A.Paragraph>();
            int bold = 0, italic = 0, underline = 0;
            var lists = new Stack<string>();
            A.Paragraph current = null;
            bool skip = false;

            foreach (Match m in s_Token.Matches(html ?? ""))
            {
                if (m.Groups[4].Success)
                {
                    if (skip) continue;
                    string text = WebUtility.HtmlDecode(Regex.Replace(m.Groups[4].Value, @"\s+", " "));
                    if (current == null && text.Trim().Length == 0) continue;
                    if (current == null) result.Add(current = new A.Paragraph());
                    var rPr = new A.RunProperties { Language = "en-US" };
                    if (bold > 0) rPr.Bold = true;
                    if (italic > 0) rPr.Italic = true;
                    if (underline > 0) rPr.Underline = A.TextUnderlineValues.Single;
                    current.Append(new A.Run(rPr, new A.Text(text)));
                    continue;
                }
                if (!m.Groups[2].Success) continue;
                string tag = m.Groups[2].Value.ToLowerInvariant();
                bool close = m.Groups[1].Value == "/";
                int step = close ? -1 : (m.Groups[3].Value == "/" ? 0 : 1);
                switch (tag)
                {
                    case "script":
                    case "style":
                    case "head":
                        skip = !close;
                        break;
                    case "b":
                    case "strong":
                        bold = System.Math.Max(0, bold + step);
                        break;
                    case "i":
                    case "em":
                        italic = System.Math.Max(0, italic + step);
                        break;
                    case "u":
                        underline = System.Math.Max(0, underline + step);
                        break;
                    case "ul":
                    case "ol":
                        if (close) { if (lists.Count > 0) lists.Pop(); }
                        else lists.Push(tag);
                        current = null;
                        break;
                    case "br":
                        result.Add(current = new A.Paragraph());
                        break;
                    case "li":
                        current = null;
                        if (!close)
                        {
                            result.Add(current = new A.Paragraph());
                            var pPr = new A.ParagraphProperties { Level = System.Math.Max(0, lists.Count - 1) };
                            if (lists.Count > 0 && lists.Peek() == "ol")
                                pPr.Append(new A.AutoNumberedBullet { Type = A.TextAutoNumberSchemeValues.ArabicPeriod });
                            else
                                pPr.Append(new A.CharacterBullet { Char = "\u2022" });
                            current.Append(pPr);
                        }
                        break;
                    case "p":
                    case "div":
                    case "h1": case "h2": case "h3": case "h4": case "h5": case "h6":
                    case "tr":
                        current = null;
                        break;
                }
            }
            return result;
        }
    }
}

/*
 * Removes every HTML tag that is not on an allow-list from a string, leaving the text between tags
 * and each accepted tag as it was. A tag-shaped regex finds every "<...>" run, and each match is
 * lowercased and kept if it equals one of a fixed set of bare tags or fits either whitelist
 * pattern; otherwise it is cut out. Text outside tags is never changed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;

namespace Cybevex.Common
{
    public class HtmlParsing
    {
        /// <summary>
        /// Matches "&lt;" plus any non-"&gt;" characters up to either "&gt;" or the end of the
        /// input, so an unclosed tag at the very end is also caught and can be removed.
        /// </summary>
        private static Regex m_Tags = new Regex("<[^>]*(>|$)", RegexOptions.Singleline | RegexOptions.ExplicitCapture);
        /// <summary>
        /// The whole tag must fit, from "&lt;" to "&gt;": an allowed name, then a repeating group
        /// of optional attributes, so attributes may come in any order if each fits one listed
        /// form. Character classes are lowercase only, which works because the tag is lowercased
        /// before testing.
        /// </summary>
        private static Regex m_WhitelistCommon = new Regex("^</?(a|i(mg)?|b(r)?|div|em|font|li|ol|ul|p|s(pan|ub|up|trong)?|t(d|r|h|able|body|head)|h(1|2|3|r)|u)((\\s*href=\"((\\#\\d+|(https?://)|(../)|(file:///)|(/)|(mailto:)|(tel:))+[-a-z0-9+&@#/%?=~_|!:,.;\\(\\)\\$]+)\")?(\\s*target=\"[^\"<>]*\")?(\\s*title=\"[^\"<>]+\")?(\\s*src=\"((https?://)|(../)|(/)|(data:image))+[-a-z0-9+&@#/%?=~_|!:,.;\\(\\)]+\")?(\\s*width=\"\\d{1,3}%?\")?(\\s*height=\"\\d{1,3}%?\")?(\\s*alt=\"[^\"<>]*\")?(\\s*title=\"[^\"<>]*\")?" +
                                                                    "(\\s*class=\"[-a-z0-9;\\s_]*\")?(\\s*style=\"[-a-z0-9#:,;\\s.'!%]*\")?(\\s*align=\"[a-z;]*\")?(\\s*id=\"[-a-z0-9;_]*\")?(\\s*color=\"[a-z0-9;#]*\")?(\\s*size=\"[0-9]*\")?)*\\s*/?>$",
                                                                    RegexOptions.Singleline | RegexOptions.ExplicitCapture | RegexOptions.IgnorePatternWhitespace);
        /// <summary>
        /// A wider allow-list adding tags such as blockquote, pre, code and caption, plus table,
        /// list, data- and aria attributes; a tag passes if either list accepts it.
        /// </summary>
        private static Regex m_WhitelistFull = new Regex("^</?(a|i(mg)?|b(lockquote|r)?|d(iv|d|t|l)|em|font|li|ol|ul|p(re)?|s(pan|ub|up|trong|trike)?|t(d|r|h|able|body|head|foot)|h(1|2|3|r)|c(aption|ode|ite)|u)((\\s*href=\"((\\#\\d+|(https?://)|(../)|(file:///)|(/)|(mailto:)|(tel:))+[-a-z0-9+&@#/%?=~_|!:,.;\\(\\)\\$]+)\")?(\\s*target=\"[^\"<>]*\")?(\\s*title=\"[^\"<>]+\")?(\\s*src=\"((https?://)|(../)|(/)|(data:image))+[-a-z0-9+&@#/%?=~_|!:,.;\\(\\)]+\")?(\\s*width=\"\\d{1,3}%?\")?(\\s*height=\"\\d{1,3}%?\")?(\\s*alt=\"[^\"<>]*\")?(\\s*data-[A-Za-z]*=\"[^\"<>]*\")?" +
                                                                    "(\\s*title=\"[^\"<>]*\")?(\\s*class=\"[-a-z0-9;\\s_]*\")?(\\s*style=\"[-a-z0-9#:,;\\s.'!%]*\")?(\\s*dir=\"[a-z;]*\")?(\\s*align=\"[a-z;]*\")?(\\s*colspan=\"[0-9]*\")?(\\s*summary=\"[a-z0-9;]*\")?(\\s*frame=\"[a-z;]*\")?(\\s*rules=\"[a-z0-9;]*\")?(\\s*lang=\"[a-z;]*\")?(\\s*id=\"[-a-z0-9;_]*\")?(\\s*border=\"[0-9]*\")?(\\s*cellspacing=\"[0-9]*\")?(\\s*cellpadding=\"[0-9]*\")?(\\s*valign=\"[a-z;]*\")?(\\s*nowrap(=\"[a-z]*\")?)?(\\s*bgcolor=\"[a-z0-9;#]*\")?(\\s*data\\-mce\\-style=\"[-a-z0-9#:,;\\s.'!%]*\")?(\\s*data\\-qref=\"[-a-z0-9\\s.\\[\\]|&;+@#/%?=~_!:,\\(\\)\\$]*\")?(\\s*type=\"[0-9a-zA-Z;]*\")?(\\s*start=\"[0-9]*\")?(\\s*color=\"[a-z0-9;#]*\")?(\\s*size=\"[0-9]*\")?(\\s*face=\"[ a-z;]*\")?" +
                                                                    "(\\s*aria-[a-z]*=\"[-0-9a-z\\s]*\")?(\\s*role=\"[0-9a-z\\s]*\")?)*\\s*/?>$",
                                                                    RegexOptions.Singleline | RegexOptions.ExplicitCapture | RegexOptions.IgnorePatternWhitespace);

        public static string Sanitize(string html)
        {
            string tagname = "";

            // Null and empty input both return an empty string.
            if (string.IsNullOrEmpty(html)) { return ""; }

            System.Text.RegularExpressions.MatchCollection tagMatches = m_Tags.Matches(html);
            // Walks the matches backwards because all indexes refer to the original string; with
            // tags at 0 (length 8) and 20, removing 20 first keeps 0 valid, while forward order
            // would leave the second tag really at 12.
            for (int i = tagMatches.Count - 1; i >= 0; i--)
            {
                Match tag = tagMatches[i];
                // The lowercased copy is used only for comparison; the kept tags in html keep
                // their original case.
                tagname = tag.Value.ToLowerInvariant();
                // Exact bare tags are accepted directly; anything with attributes, such as "<b
                // class=\"x\">", falls through to the regexes.
                if (!tagname.Equals("<b>")
                    && !tagname.Equals("</b>")
                    && !tagname.Equals("<strong>")
                    && !tagname.Equals("</strong>")
                    && !tagname.Equals("<p>")
                    && !tagname.Equals("</p>")
                    && !tagname.Equals("<br>")
                    && !tagname.Equals("</span>")
                    && !tagname.Equals("</a>")
                    && !tagname.Equals("</div>")
                    && !tagname.Equals("<i>")
                    && !tagname.Equals("</i>")
                    && !tagname.Equals("<em>")
                    && !tagname.Equals("</em>")
                    && !tagname.Equals("<li>")
                    && !tagname.Equals("</li>")
                    && !tagname.Equals("<ul>")
                    && !tagname.Equals("</ul>")
                    && !tagname.Equals("<ol>")
                    && !tagname.Equals("</ol>")

                    && !m_WhitelistCommon.IsMatch(tagname)
                    && !m_WhitelistFull.IsMatch(tagname)
                )
                {
                    html = html.Remove(tag.Index, tag.Length);
                }
            }

            return html;
        }
    }
}

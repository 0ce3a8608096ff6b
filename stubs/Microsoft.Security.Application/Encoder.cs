// Stand-in for the AntiXSS library's Microsoft.Security.Application.Encoder. The HTML and URL
// methods hand on to the framework's own encoders (System.Net.WebUtility, System.Uri,
// System.Web.HttpUtility; Mono's System.Web has no AntiXssEncoder); JavaScript encoding escapes
// every character but letters, digits and a few safe marks; LDAP filter encoding follows RFC 4515.
using System;
using System.Net;
using System.Text;
using System.Web;

namespace Microsoft.Security.Application
{
    public static class Encoder
    {
        public static string HtmlEncode(string input)
        {
            return WebUtility.HtmlEncode(input ?? string.Empty);
        }

        public static string HtmlAttributeEncode(string input)
        {
            // WebUtility escapes <, >, &, " and ', which covers quoted and unquoted attributes.
            return WebUtility.HtmlEncode(input ?? string.Empty);
        }

        public static string UrlEncode(string input)
        {
            return string.IsNullOrEmpty(input) ? string.Empty : Uri.EscapeDataString(input);
        }

        public static string UrlPathEncode(string input)
        {
            return string.IsNullOrEmpty(input) ? string.Empty : HttpUtility.UrlPathEncode(input);
        }

        public static string JavaScriptEncode(string input)
        {
            return JavaScriptEncode(input, true);
        }

        /// <summary>The encoded text, in single quotes when emitQuotes is set.</summary>
        public static string JavaScriptEncode(string input, bool emitQuotes)
        {
            if (string.IsNullOrEmpty(input)) return emitQuotes ? "''" : string.Empty;
            var sb = new StringBuilder(input.Length * 2);
            foreach (char c in input)
            {
                if (char.IsLetterOrDigit(c) && c < 128 || c == ' ' || c == '.' || c == ',' || c == '-' || c == '_')
                    sb.Append(c);
                else if (c < 256)
                    sb.Append("\\x").Append(((int)c).ToString("x2"));
                else
                    sb.Append("\\u").Append(((int)c).ToString("x4"));
            }
            return emitQuotes ? "'" + sb + "'" : sb.ToString();
        }

        /// <summary>Escapes the characters RFC 4515 reserves in a search filter value.</summary>
        public static string LdapFilterEncode(string input)
        {
            if (string.IsNullOrEmpty(input)) return string.Empty;
            var sb = new StringBuilder(input.Length);
            foreach (byte b in Encoding.UTF8.GetBytes(input))
            {
                if (b == '*' || b == '(' || b == ')' || b == '\\' || b == 0 || b == '/' || b > 127)
                    sb.Append('\\').Append(b.ToString("x2"));
                else
                    sb.Append((char)b);
            }
            return sb.ToString();
        }
    }
}

using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;

namespace Cybevex.Common
{
    /// <summary>
    /// Shared helper functions.
    /// </summary>
    public static class Functions
    {
        private static readonly string[] m_ImageExtensions = { ".bmp", ".emf", ".gif", ".jpeg", ".jpg", ".png", ".rle", ".tiff", ".wmf" };
        private static readonly string[] m_Colours = { "Aqua", "Black", "Blue", "Brown", "CornflowerBlue", "DarkBlue", "DarkGreen", "DarkOliveGreen",
            "DarkViolet", "DimGray", "Gold", "Gray", "Green", "HotPink", "Indigo", "Khaki", "LightBlue", "LightGray", "LightGreen", "LightSteelBlue",
            "Lime", "LimeGreen", "Maroon", "MidnightBlue", "Olive", "Orange", "PaleTurquoise", "Pink", "Plum", "Purple", "Red", "SeaGreen", "Silver",
            "SlateBlue", "Tan", "Teal", "Tomato", "Turquoise", "White", "Yellow" };
        private static readonly Regex m_Email = new Regex(@"^[^@\s]+@([^@\s.]+\.)+[^@\s.]{2,}$");

        public static string HtmlEncode(string value)
        {
            return WebUtility.HtmlEncode(value);
        }

        /// <summary>
        /// Reads an optional sign and ASCII digits without culture rules; anything else throws a
        /// FormatException and too large a value an OverflowException.
        /// </summary>
        public static int FastStringToInt(string value)
        {
            return FastStringToInt(value, 0, value.Length);
        }

        public static int FastStringToInt(string value, int startIndex, int length)
        {
            int end = startIndex + length;
            bool negative = length > 0 && value[startIndex] == '-';
            if (negative || (length > 0 && value[startIndex] == '+')) startIndex++;
            if (startIndex >= end) throw new FormatException();

            int result = 0;
            for (int i = startIndex; i < end; i++)
            {
                int digit = value[i] - '0';
                if (digit < 0 || digit > 9) throw new FormatException();
                result = checked(result * 10 + digit);
            }
            return negative ? -result : result;
        }

        /// <summary>
        /// True when Convert.ToDecimal can take the value: numbers, and text in the current
        /// culture's number format (sign, thousands and decimal separators, no exponent). Null,
        /// booleans and dates are not numeric.
        /// </summary>
        public static bool IsNumeric(object value)
        {
            if (value == null || value is bool) return false;
            if (value is string text) return TryParseNumeric(text, out _);
            try
            {
                Convert.ToDecimal(value, CultureInfo.CurrentCulture);
                return true;
            }
            catch (Exception ex) when (ex is InvalidCastException || ex is FormatException || ex is OverflowException)
            {
                return false;
            }
        }

        public static bool TryParseNumeric(string value, out decimal result)
        {
            return decimal.TryParse(value, NumberStyles.Number, CultureInfo.CurrentCulture, out result);
        }

        /// <summary>
        /// True for a DateTime or for text Convert.ToDateTime reads in the current culture.
        /// </summary>
        public static bool IsDate(object value)
        {
            if (value is DateTime) return true;
            return value is string text && DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out _);
        }

        /// <summary>
        /// True when the text is only ASCII digits and fits an unsigned int; no sign or spaces.
        /// </summary>
        public static bool IsUInt(string value)
        {
            return uint.TryParse(value, NumberStyles.None, CultureInfo.InvariantCulture, out _);
        }

        public static bool IsInt(string value)
        {
            return int.TryParse(value, NumberStyles.Integer, CultureInfo.CurrentCulture, out _);
        }

        /// <summary>
        /// As Visual Basic's Left: null gives "", and a length past the end gives the whole text.
        /// </summary>
        public static string Left(string value, int length)
        {
            if (length < 0) throw new ArgumentException("Length must be zero or more.", nameof(length));
            if (value == null) return string.Empty;
            return length >= value.Length ? value : value.Substring(0, length);
        }

        public static string Right(string value, int length)
        {
            if (length < 0) throw new ArgumentException("Length must be zero or more.", nameof(length));
            if (value == null) return string.Empty;
            return length >= value.Length ? value : value.Substring(value.Length - length);
        }

        /// <summary>
        /// The extension with its dot and its case, e.g. ".PNG", or "" when the last part of the
        /// name has none. Unlike Path.GetExtension it never throws on characters a path may not hold.
        /// </summary>
        public static string SafeGetExtension(string fileName)
        {
            if (string.IsNullOrEmpty(fileName)) return string.Empty;
            int dot = fileName.LastIndexOf('.');
            int separator = fileName.LastIndexOfAny(new[] { '/', '\\', ':' });
            return dot > separator && dot < fileName.Length - 1 ? fileName.Substring(dot) : string.Empty;
        }

        /// <summary>
        /// Swaps the extension; a null extension removes it with its dot.
        /// </summary>
        public static string SafeChangeExtension(string fileName, string extension)
        {
            if (fileName == null) return null;
            string stem = fileName.Substring(0, fileName.Length - SafeGetExtension(fileName).Length);
            return extension == null ? stem : stem + "." + extension.TrimStart('.');
        }

        public static bool HasImageExtension(string fileName)
        {
            return m_ImageExtensions.Contains(SafeGetExtension(fileName), StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Replaces each character Windows forbids in a file name (control characters and
        /// \ / : * ? " &lt; &gt; |) with "_", whatever the server's own platform allows.
        /// </summary>
        public static string MakeValidFileName(string name)
        {
            if (string.IsNullOrEmpty(name)) return name;
            var result = new StringBuilder(name.Length);
            foreach (char c in name)
            {
                result.Append(c < ' ' || "\\/:*?\"<>|".IndexOf(c) > -1 ? '_' : c);
            }
            return result.ToString();
        }

        public static string GetFileContentType(string extension)
        {
            return MimeHelper.GetMimeType(extension);
        }

        /// <summary>
        /// "#RRGGBB" for an ARGB value; the alpha part is dropped.
        /// </summary>
        public static string ArgbToHex(int argb)
        {
            return "#" + (argb & 0xFFFFFF).ToString("X6", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// The ink colours offered to users, keyed by colour name (also the resource key of its
        /// localised text), with their ARGB values.
        /// </summary>
        public static Dictionary<string, int> ColourList()
        {
            return m_Colours.ToDictionary(name => name, name => Color.FromName(name).ToArgb());
        }

        public static bool IsValidEmailAddress(string address)
        {
            return !string.IsNullOrEmpty(address) && m_Email.IsMatch(address);
        }

        /// <summary>
        /// Puts a "'" before text that a spreadsheet would run as a formula (starting with = + - @,
        /// a tab or a carriage return), after an opening quote if the text is quoted. Numbers such
        /// as "-5" are left alone.
        /// </summary>
        public static string GetEscapedExcelFormula(string value)
        {
            if (string.IsNullOrEmpty(value)) return value;
            int start = value[0] == '"' ? 1 : 0;
            if (start >= value.Length || "=+-@\t\r".IndexOf(value[start]) < 0) return value;
            if (TryParseNumeric(value.Trim('"'), out _)) return value;
            return value.Insert(start, "'");
        }

        /// <summary>
        /// "Full Name (username)", or whichever of the two is given; HTML-encoded on request.
        /// </summary>
        public static string FormatDisplayName(string fullName, string username, bool htmlEncode)
        {
            fullName = fullName?.Trim();
            string name = string.IsNullOrEmpty(fullName) ? username ?? string.Empty
                : string.IsNullOrEmpty(username) ? fullName : fullName + " (" + username + ")";
            return htmlEncode ? HtmlEncode(name) : name;
        }

        /// <summary>
        /// The group name, followed by " - " and the display name of the user who has the task
        /// locked, if any.
        /// </summary>
        public static string FormatGroupUserName(string groupName, string lockedByName, string lockedByUsername, bool htmlEncode)
        {
            string lockedBy = FormatDisplayName(lockedByName, lockedByUsername, false);
            string name = string.IsNullOrEmpty(lockedBy) ? groupName ?? string.Empty : groupName + " - " + lockedBy;
            return htmlEncode ? HtmlEncode(name) : name;
        }

        public static string ToHex(byte[] data)
        {
            return data == null ? string.Empty : BitConverter.ToString(data).Replace("-", "");
        }

        /// <summary>
        /// Drops the OLE DB "Provider" keyword, which SqlConnection rejects; other keywords stay.
        /// </summary>
        public static string GetProviderlessConnectionString(string connectionString)
        {
            if (string.IsNullOrEmpty(connectionString)) return connectionString;
            var builder = new DbConnectionStringBuilder { ConnectionString = connectionString };
            builder.Remove("Provider");
            return builder.ConnectionString;
        }

        /// <summary>
        /// The value as an XPath string literal, quotes included; text holding both kinds of
        /// quote becomes a concat() call.
        /// </summary>
        public static string XPathFilterEncode(string value)
        {
            if (value.IndexOf('\'') < 0) return "'" + value + "'";
            if (value.IndexOf('"') < 0) return "\"" + value + "\"";
            return "concat('" + value.Replace("'", "', \"'\", '") + "')";
        }

        public static string ToTitleCase(string value)
        {
            return CultureInfo.CurrentCulture.TextInfo.ToTitleCase(value);
        }

        public static string JavaScriptStringEncode(string value)
        {
            return HttpUtility.JavaScriptStringEncode(value);
        }

        /// <summary>
        /// Each "[...]" reference in the text, brackets included, in order and as often as it
        /// occurs. A backslash makes the next character plain text, so "\[" starts no reference;
        /// an unclosed "[" is dropped when another "[" follows.
        /// </summary>
        public static List<string> ParseExpressions(string content)
        {
            var references = new List<string>();
            if (string.IsNullOrEmpty(content)) return references;

            int start = -1;
            for (int i = 0; i < content.Length; i++)
            {
                char c = content[i];
                if (c == '\\') i++;
                else if (c == '[') start = i;
                else if (c == ']' && start > -1)
                {
                    if (i > start + 1) references.Add(content.Substring(start, i - start + 1));
                    start = -1;
                }
            }
            return references;
        }

        /// <summary>
        /// The question part of a reference: "[q1]", "[1]" and "[q1.2]" give "1", "[q3.2|Alias]"
        /// gives "3", and a name such as "[Total]" stays "Total". hasAnswerRef tells whether an
        /// answer followed a dot.
        /// </summary>
        public static string ExtractQuestionReference(string refString, out bool hasAnswerRef)
        {
            string reference = refString.Trim();
            if (reference.StartsWith("[")) reference = reference.Substring(1);
            if (reference.EndsWith("]")) reference = reference.Substring(0, reference.Length - 1);

            int pipe = reference.IndexOf('|');
            if (pipe > -1) reference = reference.Substring(0, pipe);

            int dot = reference.IndexOf('.');
            hasAnswerRef = dot > -1;
            if (hasAnswerRef) reference = reference.Substring(0, dot);

            if (reference.Length > 1 && (reference[0] == 'q' || reference[0] == 'Q') && IsUInt(reference.Substring(1)))
            {
                reference = reference.Substring(1);
            }
            return reference;
        }
    }
}

// Stand-in for the FormatWith library's string extension: named placeholders in a string are
// replaced from a dictionary. Only the overload the project calls is here.
using System;
using System.Collections.Generic;
using System.Text;

namespace FormatWith
{
    public enum MissingKeyBehaviour
    {
        ThrowException,
        ReplaceWithFallback,
        Ignore
    }

    public static class StringExtensions
    {
        /// <summary>
        /// Replaces each open+key+close token with the dictionary's value for key. A doubled
        /// open or close character stands for that character itself.
        /// </summary>
        public static string FormatWith(this string formatString, IDictionary<string, string> replacements,
            MissingKeyBehaviour missingKeyBehaviour = MissingKeyBehaviour.ThrowException,
            string fallbackReplacementValue = null, char openBraceChar = '{', char closeBraceChar = '}')
        {
            if (formatString == null) throw new ArgumentNullException(nameof(formatString));
            if (replacements == null) throw new ArgumentNullException(nameof(replacements));
            var sb = new StringBuilder(formatString.Length);
            int i = 0;
            while (i < formatString.Length)
            {
                char c = formatString[i];
                if (c == openBraceChar && i + 1 < formatString.Length && formatString[i + 1] == openBraceChar)
                {
                    sb.Append(c); i += 2; continue;
                }
                if (c == closeBraceChar && i + 1 < formatString.Length && formatString[i + 1] == closeBraceChar)
                {
                    sb.Append(c); i += 2; continue;
                }
                int end = c == openBraceChar ? formatString.IndexOf(closeBraceChar, i + 1) : -1;
                if (end < 0)
                {
                    sb.Append(c); i++; continue;
                }
                string key = formatString.Substring(i + 1, end - i - 1);
                string value;
                if (replacements.TryGetValue(key, out value))
                    sb.Append(value);
                else if (missingKeyBehaviour == MissingKeyBehaviour.ReplaceWithFallback)
                    sb.Append(fallbackReplacementValue);
                else if (missingKeyBehaviour == MissingKeyBehaviour.Ignore)
                    sb.Append(formatString, i, end - i + 1);
                else
                    throw new KeyNotFoundException("The parameter \"" + key + "\" was not present in the lookup dictionary");
                i = end + 1;
            }
            return sb.ToString();
        }
    }
}

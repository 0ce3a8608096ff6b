/*
 * Provides string extension helpers: ordinal case-insensitive equality, containment and
 * replacement, single-character start, end and containment tests, and a right-to-left script
 * detector. HasRtl walks a string one character at a time and passes each to the private IsRtl
 * range check, stopping at the first match. The file also declares a parameterless exception type
 * derived from NullReferenceException.
 */
using System;
using System.Text.RegularExpressions;

namespace Cybevex.Common.Extensions
{
    public class AssetNotFoundException : NullReferenceException
    {
        public AssetNotFoundException()
        {
        }
    }
    /// <summary>
    /// Case insensitive string comparison and character helpers.
    /// </summary>
    public static class StringExtensions
    {
        /// <summary>
        /// Ordinal comparison ignores culture, so the result does not depend on the thread's
        /// culture. Equals is called on value, so a null value throws NullReferenceException, while
        /// a null compareValue simply gives false.
        /// </summary>
        public static bool EqualsIgnoreCase(this string value, string compareValue)
        {
            return value.Equals(compareValue, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// The null rule from EqualsIgnoreCase applies here too: a null value throws rather than
        /// returning true.
        /// </summary>
        public static bool NotEqualsIgnoreCase(this string value, string compareValue)
        {
            return !value.Equals(compareValue, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// An empty compareValue is found at index 0, so for any non-null value this returns true.
        /// </summary>
        public static bool ContainsIgnoreCase(this string value, string compareValue)
        {
            return value.IndexOf(compareValue, StringComparison.OrdinalIgnoreCase) > -1;
        }

        /// <summary>
        /// The length check makes an empty string return false instead of throwing on source[0].
        /// </summary>
        public static bool StartsWith(this string source, char value)
        {
            return source.Length > 0 && source[0] == value;
        }

        public static bool EndsWith(this string source, char value)
        {
            // For an empty string lastIndex is -1, which the next line turns into false without
            // indexing.
            int lastIndex = source.Length - 1;
            return lastIndex != -1 ? source[lastIndex] == value : false;
        }

        public static bool Contains(this string source, char value)
        {
            return source.IndexOf(value) > -1;
        }

        public static string ReplaceIgnoreCase(this string str, string oldValue, string newValue)
        {
            // Regex.Escape makes oldValue match literally, so "a.b" matches only "a.b" in any
            // letter case. newValue is still a replacement pattern, so Regex.Replace expands any $
            // sequences in it.
            return Regex.Replace(str, Regex.Escape(oldValue), newValue, RegexOptions.IgnoreCase);
        }


        // RTL support
        // Detect RTL direction
        public static bool HasRtl(this string str)
        {
            // Null and empty input both give false. The loop returns true at the first
            // right-to-left character it finds.
            if (str == null)
            {
                return false;
            }

            foreach (var c in str)
            {
                if (IsRtl(c))
                {
                    return true;
                }
            }

            return false;
        }

        // Check for RTL chars in Unicode format
        // ranges are inclusive
        private static bool IsRtl(char c)
        {
            var isRtl = false;
            // This one test rejects every character below 0x05BE, so Latin and other common text
            // never reaches the range lists.
            if (c >= 0x05BE)
            {
                // Hebrew, Arabic, Syriac, Thaana, NKo, Samaritan, Mandaic
                if (c <= 0x085E)
                {
                    if (c == 0x05BE ||
                        c == 0x05C0 ||
                        c == 0x05C3 ||
                        c == 0x05C6 ||
                        (c >= 0x05D0 && c <= 0x05EA) ||
                        (c >= 0x05F0 && c <= 0x05F4) ||
                        c == 0x0608 ||
                        c == 0x060B ||
                        c == 0x060D ||
                        c == 0x061B ||
                        (c >= 0x061E && c <= 0x064A) ||
                        (c >= 0x066D && c <= 0x066F) ||
                        (c >= 0x0671 && c <= 0x06D5) ||
                        (c >= 0x06E5 && c <= 0x06E6) ||
                        (c >= 0x06EE && c <= 0x06EF) ||
                        (c >= 0x06FA && c <= 0x070D) ||
                        c == 0x0710 ||
                        (c >= 0x0712 && c <= 0x072F) ||
                        (c >= 0x074D && c <= 0x07A5) ||
                        c == 0x07B1 ||
                        (c >= 0x07C0 && c <= 0x07EA) ||
                        (c >= 0x07F4 && c <= 0x07F5) ||
                        c == 0x07FA ||
                        (c >= 0x0800 && c <= 0x0815) ||
                        c == 0x081A ||
                        c == 0x0824 ||
                        c == 0x0828 ||
                        (c >= 0x0830 && c <= 0x083E) ||
                        (c >= 0x0840 && c <= 0x0858) ||
                        c == 0x085E)
                        isRtl = true;
                }
                // Right-to-Left Mark: HTML entity "&rlm;"
                else if (c == 0x200F)
                {
                    isRtl = true;
                }
                // Presentation Forms 
                // Hebrew Presentation Forms: FB1D - FB4F
                // Arabic Presentation Forms - A: FB50 - FDFF
                // Arabic Presentation Forms - B: FE70 - FEFF
                else if (c >= 0xFB1D)
                {
                    // Only characters from 0xFB1D upward reach this list. Characters above 0x085E
                    // and below 0xFB1D, other than 0x200F, stay false.
                    if (c == 0xFB1D ||
                        (c >= 0xFB1F && c <= 0xFB28) ||
                        (c >= 0xFB2A && c <= 0xFB36) ||
                        (c >= 0xFB38 && c <= 0xFB3C) ||
                        c == 0xFB3E ||
                        (c >= 0xFB40 && c <= 0xFB41) ||
                        (c >= 0xFB43 && c <= 0xFB44) ||
                        (c >= 0xFB46 && c <= 0xFBC1) ||
                        (c >= 0xFBD3 && c <= 0xFD3D) ||
                        (c >= 0xFD50 && c <= 0xFD8F) ||
                        (c >= 0xFD92 && c <= 0xFDC7) ||
                        (c >= 0xFDF0 && c <= 0xFDFC) ||
                        (c >= 0xFE70 && c <= 0xFE74) ||
                        (c >= 0xFE76 && c <= 0xFEFC))
                        isRtl = true;
                }
            }

            return isRtl;
        }
    }
}

/*
 * A node in a doubly linked list of slices of BaseString, addressed by StartIndex and Length, so
 * text can be split and replaced without copying strings. Clone copies the position and the string
 * but no links.
 */
using System;

namespace Cybevex.Generation
{
    internal class CharSpan
    {
        public CharSpan Previous { get; set; }
        public CharSpan Next { get; set; }
        public int StartIndex { get; set; }
        public int Length { get; set; }
        public string BaseString { get; set; }
        public bool IsPlaceholder
        {
            get
            {
                // A placeholder needs at least five characters, with "{{" at the start and "}}" at
                // the end, as in "{{a}}".
                return Length > 4 && BaseString[StartIndex] == '{' && BaseString[StartIndex + 1] == '{' && BaseString[StartIndex + Length - 2] == '}' && BaseString[StartIndex + Length - 1] == '}';
            }
        }

        public bool Equals(String value)
        {
            if (value == null || value.Length != Length)
                return false;

            return string.Compare(BaseString, StartIndex, value, 0, Length, StringComparison.OrdinalIgnoreCase) == 0;
        }

        public CharSpan Clone()
        {
            return new CharSpan() { StartIndex = StartIndex, Length = Length, BaseString = BaseString };
        }

        public override string ToString()
        {
            return BaseString.Substring(StartIndex, Length);
        }
    }
}

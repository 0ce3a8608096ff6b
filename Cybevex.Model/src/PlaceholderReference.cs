/*
 * Describes a placeholder by name, kind and schema namespace, and derives its allowed uses from
 * the kind and, for the Mustache and Json kinds, from the name. Two references are equal when
 * their names match ignoring case and their kinds match; SchemaNamespace plays no part. The
 * operators, both Equals overloads and GetHashCode share that rule, so references work as keys in
 * hashed sets. Purpose has no DataMember and is recomputed on every read.
 */
using System;
using System.Runtime.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    [DataContract]
    public class PlaceholderReference
    {
        [DataMember]
        public string Name { get; set; }
        [DataMember]
        public PlaceholderType Type { get; set; }
        [DataMember]
        public string SchemaNamespace { get; set; }

        /// <summary>
        /// Example: a Mustache placeholder named "{{#items}}" yields Range|Repeat while "{{name}}"
        /// yields Insert only, and a Json name ending "[]" yields Repeat alone. These two kinds
        /// read Name, so Name must be set for them.
        /// </summary>
        public PlaceholderPurpose Purpose
        {
            get
            {
                if (Type == PlaceholderType.Slide)
                {
                    return PlaceholderPurpose.Range | PlaceholderPurpose.Repeat;
                }
                else if (Type == PlaceholderType.NamedRange)
                {
                    return PlaceholderPurpose.Insert | PlaceholderPurpose.Range | PlaceholderPurpose.Repeat;
                }
                else if (Type == PlaceholderType.Worksheet)
                {
                    return PlaceholderPurpose.Range | PlaceholderPurpose.Repeat;
                }
                else if (Type == PlaceholderType.Mustache)
                {
                    // The ordinal comparison means the prefix must match character for character.
                    if (Name.StartsWith("{{#", StringComparison.Ordinal)) // Start repeat
                    {
                        return PlaceholderPurpose.Range | PlaceholderPurpose.Repeat;
                    }
                    else
                    {
                        return PlaceholderPurpose.Insert; // Insert or conditional logic tag
                    }
                }
                else if (Type == PlaceholderType.Xml)
                {
                    return PlaceholderPurpose.Insert | PlaceholderPurpose.Range;
                }
                else if (Type == PlaceholderType.XmlRepeat)
                {
                    return PlaceholderPurpose.Repeat;
                }
                else if (Type == PlaceholderType.PdfField)
                {
                    return PlaceholderPurpose.Insert;
                }
                else if (Type == PlaceholderType.Json)
                {
                    if (Name.EndsWith("[]", StringComparison.Ordinal))
                    {
                        return PlaceholderPurpose.Repeat;
                    }
                    else
                    {
                        return PlaceholderPurpose.Insert | PlaceholderPurpose.Range;
                    }
                }
                else if (Type == PlaceholderType.Broken)
                {
                    // Broken is the only kind that yields Unknown.
                    return PlaceholderPurpose.Unknown;
                }
                // Any kind not matched above gets Insert, Range and Repeat together.
                return PlaceholderPurpose.Insert | PlaceholderPurpose.Range | PlaceholderPurpose.Repeat;
            }
        }

        /// <summary>
        /// "Total" and "TOTAL" of the same Type are equal.
        /// </summary>
        public bool Equals(PlaceholderReference p)
        {
            // If parameter is null, return false.
            if (Object.ReferenceEquals(p, null))
            {
                return false;
            }

            // Return true if the fields match:
            return (String.Equals(Name, p.Name, StringComparison.OrdinalIgnoreCase)) && (Type == p.Type);
        }

        /// <summary>
        /// A null on the left with a non-null right gives false, and a null right reaches Equals,
        /// which returns false.
        /// </summary>
        public static bool operator ==(PlaceholderReference a, PlaceholderReference b)
        {
            // If both are null, or both are same instance, return true.
            if (System.Object.ReferenceEquals(a, b))
            {
                return true;
            }

            if (System.Object.ReferenceEquals(a, null))
            {
                return false;
            }

            // Return true if the fields match:
            return a.Equals(b);
        }

        /// <summary>
        /// Mirrors ==, so a != b is always the negation of a == b.
        /// </summary>
        public static bool operator !=(PlaceholderReference a, PlaceholderReference b)
        {
            // If both are null, or both are same instance, return false.
            if (System.Object.ReferenceEquals(a, b))
            {
                return false;
            }

            if (System.Object.ReferenceEquals(a, null))
            {
                return true;
            }

            // Return false if the fields match:
            return !a.Equals(b);
        }

        /// <summary>
        /// An object that is not a PlaceholderReference becomes null through as, and the typed
        /// Equals returns false for null.
        /// </summary>
        public override bool Equals(object obj)
        {
            // If parameter cannot be cast to PlaceholderReference return false.
            var p = obj as PlaceholderReference;
            return Equals(p);
        }

        /// <summary>
        /// Uses the same case-insensitive comparer as Equals, so "Total" and "total" hash alike;
        /// the name hash times 397 is XORed with Type, and unchecked lets the product wrap instead
        /// of throwing.
        /// </summary>
        public override int GetHashCode()
        {
            unchecked
            {
                int nameHash = Name == null ? 0 : StringComparer.OrdinalIgnoreCase.GetHashCode(Name);
                return (nameHash * 397) ^ Type.GetHashCode();
            }
        }
    }   
}

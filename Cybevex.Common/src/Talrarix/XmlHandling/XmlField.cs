using System;

namespace Talrarix.XmlHandling
{
    /// <summary>
    /// A schema field. Name is a path whose elements are joined by "\" and whose attributes follow
    /// a ".", and Type is an XSD type name such as an XmlTypeCode name.
    /// </summary>
    [Serializable]
    public class XmlField
    {
        public string Name { get; set; }
        public string Type { get; set; }
        /// <summary>
        /// The element is unqualified although its schema has a target namespace.
        /// </summary>
        public bool NoNamespace { get; set; }
        public bool IsRepeated { get; set; }

        public XmlField(string fieldName, string fieldType, bool noNamespace, bool isRepeated)
        {
            Name = fieldName;
            Type = fieldType;
            NoNamespace = noNamespace;
            IsRepeated = isRepeated;
        }

        public XmlField Clone()
        {
            return new XmlField(Name, Type, NoNamespace, IsRepeated);
        }

        public Type GetFieldType()
        {
            return GetFieldType(Type);
        }

        /// <summary>
        /// Type names match case-insensitively, and unknown or empty types fall back to String.
        /// </summary>
        public static Type GetFieldType(string typeName)
        {
            switch ((typeName ?? string.Empty).ToLowerInvariant())
            {
                // unsignedLong exceeds Int64, and integer and its sign-restricted forms have no
                // bound, so they are widened to Decimal.
                case "decimal":
                case "float":
                case "unsignedlong":
                case "integer":
                case "negativeinteger":
                case "nonnegativeinteger":
                case "nonpositiveinteger":
                case "positiveinteger":
                    return typeof(decimal);
                case "unsignedbyte":
                case "unsignedshort":
                case "byte":
                case "int":
                case "short":
                    return typeof(int);
                // unsignedInt exceeds Int32, so it uses Int64.
                case "long":
                case "unsignedint":
                    return typeof(long);
                case "date":
                case "datetime":
                    return typeof(DateTime);
                default:
                    return typeof(string);
            }
        }
    }
}

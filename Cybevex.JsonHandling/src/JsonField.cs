/*
 * Describes one flattened schema field: its dotted path, the schema type and format text, and
 * whether it repeats. SchemaParsing creates these fields, and GetFieldType maps the type text to
 * the CLR type that ObjectToSchemaValue converts input to. Clone copies all four properties into a
 * new instance.
 */
using System;

namespace Cybevex.JsonHandling
{
    public class JsonField
    {
        public string Name { get; set; }
        public string Type { get; set; }
        public string Format { get; set; }
        public bool IsRepeated { get; set; }

        private const string ARRAYTYPE = "array";
        private const string BOOLEANTYPE = "boolean";
        private const string NUMBERTYPE = "number";
        private const string INTEGERTYPE = "integer";
        private const string OBJECTTYPE = "object";
        private const string STRINGTYPE = "string";

        public JsonField(string fieldName, string fieldType, bool isRepeated)
        {
            Name = fieldName;
            Type = fieldType;
            IsRepeated = isRepeated;
        }

        public JsonField(string fieldName, string fieldType, string format, bool isRepeated)
        {
            Name = fieldName;
            Type = fieldType;
            Format = format;
            IsRepeated = isRepeated;
        }

        public JsonField Clone()
        {
            return new JsonField(Name, Type, Format, IsRepeated);
        }

        /// <summary>
        /// Matching ignores case, so enum text such as "Integer" works, but the "int64" format must
        /// match exactly. Any other type, including array and object, maps to string, and a null
        /// Type throws.
        /// </summary>
        public Type GetFieldType()
        {
            switch (Type.ToLowerInvariant())
            {
                case "number":
                    return typeof(decimal);

                case "integer":
                    if (Format == "int64")
                        return typeof(long);
                    return typeof(int);

                case "boolean":
                    return typeof(bool);

                case "string":
                default:
                    return typeof(string); 
            }
        }
    }
}

/*
 * Flattens a Json.NET schema into JsonField entries keyed by dotted paths, and writes values into
 * a JToken tree along those same paths. ParseElement walks object properties and array items
 * depth-first, appending "[]" to array paths and adding a ".text()" child for arrays of scalars.
 * ParseSetElements folds allOf, oneOf and anyOf branches into the current path. FindToken later
 * resolves such a path in a document, creating what is missing, and ObjectToSchemaValue converts a
 * value to the CLR type that GetFieldType picks.
 */
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using System;
using System.Collections.Generic;

namespace Cybevex.JsonHandling
{
    public class SchemaParsing
    {
        /// <summary>
        /// Starts a fresh recursion stack, so cycle detection never carries over between calls;
        /// fields are appended to the caller's list without clearing it.
        /// </summary>
        public static void ParseElement(string schemaKey, JSchema schema, List<JsonField> availableFields, string currentPath)
        {
            ParseElement(new Stack<object>(8), schemaKey, schema, availableFields, currentPath);
        }

        /// <summary>
        /// callstack holds the property and item schemas on the current descent, and a child
        /// already on it is skipped, so self-referencing schemas do not loop. Example: key "orders"
        /// under "$", an array of objects with an integer "id", yields "$.orders[]" (Array,
        /// repeated) and then "$.orders[].id" (Integer).
        /// </summary>
        private static void ParseElement(Stack<object> callstack, string schemaKey, JSchema schema, List<JsonField> availableFields, string currentPath)
        {
            // Once 10000 fields exist, every further call returns at once.
            if (availableFields.Count >= 10000)
                return;

            string uri;
            if (string.IsNullOrEmpty(schemaKey))
                uri = currentPath;
            else
                uri = currentPath + "." + schemaKey;

            // Type is compared for exact equality, so only a plain array or object type is
            // descended into; any other set type becomes a single non-repeated leaf below.
            if (schema.Type.HasValue)
            {
                if (schema.Type == JSchemaType.Array)
                {
                    uri += "[]";
                    // Items carry no type: record the array plus a text() child typed "string",
                    // with nothing further to walk.
                    if (schema.Items == null || (schema.Items.Count == 1 && schema.Items[0].Type == null))
                    {
                        availableFields.Add(new JsonField(uri, schema.Type.Value.ToString(), schema.Format, true));
                        availableFields.Add(new JsonField(uri + ".text()", "string", string.Empty, false));
                        return;
                    }
                    else if (schema.Items.Count == 1 && (schema.Items[0].Type.Value != JSchemaType.Object 
                        && schema.Items[0].Type.Value != JSchemaType.Array))
                    {
                        // A single scalar item schema gives the text() child the item's own type
                        // and format, e.g. "$.ids[]" plus "$.ids[].text()" typed Integer.
                        availableFields.Add(new JsonField(uri, schema.Type.Value.ToString(), schema.Format, true));
                        availableFields.Add(new JsonField(uri + ".text()", schema.Items[0].Type.Value.ToString(), schema.Items[0].Format, false));
                        return;
                    }
                    // Object, nested-array or multiple item schemas: record the array, then walk
                    // each item with an empty key so it shares the "[]" path.
                    availableFields.Add(new JsonField(uri, schema.Type.Value.ToString(), schema.Format, true));

                    foreach (var itemSchema in schema.Items)
                    {
                        if (!callstack.Contains(itemSchema))
                        {
                            callstack.Push(itemSchema);
                            ParseElement(callstack, "", itemSchema, availableFields, uri);
                            callstack.Pop();
                        }
                    }

                    ParseSetElements(callstack, schema, availableFields, uri);
                }
                else if (schema.Type == JSchemaType.Object)
                {
                    // Each property adds its key as a path segment; a property whose schema is
                    // already on the stack gets no field at all.
                    foreach (string key in schema.Properties.Keys)
                    {
                        var itemSchema = schema.Properties[key];
                        if (!callstack.Contains(itemSchema))
                        {
                            callstack.Push(itemSchema);
                            ParseElement(callstack, key, itemSchema, availableFields, uri);
                            callstack.Pop();
                        }
                    }
                    ParseSetElements(callstack, schema, availableFields, uri);
                }
                else
                {
                    // Type is stored as the enum's text, e.g. "String", which GetFieldType
                    // lowercases before matching.
                    availableFields.Add(new JsonField(uri, schema.Type.Value.ToString(), schema.Format, false));
                }
            }
            else
            {
                // With no type, only combinator branches can add fields at this path.
                ParseSetElements(callstack, schema, availableFields, uri);
            }
        }

        /// <summary>
        /// Parses allOf, then oneOf, then anyOf branches at currentPath with an empty key, so their
        /// fields merge into one list and may repeat a path; branches are not pushed onto
        /// callstack.
        /// </summary>
        private static void ParseSetElements(Stack<object> callstack, JSchema schema, List<JsonField> availableFields, string currentPath)
        {
            if (schema.AllOf != null)
            {
                foreach (var itemSchema in schema.AllOf)
                {
                    ParseElement(callstack, "", itemSchema, availableFields, currentPath);
                }
            }

            if (schema.OneOf != null)
            {
                foreach (var itemSchema in schema.OneOf)
                {
                    ParseElement(callstack, "", itemSchema, availableFields, currentPath);
                }
            }

            if (schema.AnyOf != null)
            {
                foreach (var itemSchema in schema.AnyOf)
                {
                    ParseElement(callstack, "", itemSchema, availableFields, currentPath);
                }
            }
        }

        #region Wizard Helpers
        /// <summary>
        /// Resolves a dotted path like "$.orders[].id", creating whatever is missing, and returns
        /// the JProperty for a plain last segment or the JArray for one ending in "[]". The first
        /// segment only stands for the root; a null root is built and handed back through ref.
        /// text() segments are skipped, so "$.tags[].text()" returns the tags array.
        /// </summary>
        public static JToken FindToken(ref JToken rootToken, string path)
        {
            //This must not return null

            string[] pathBits = path.Split('.');
            JToken result = rootToken;
            for (int i = 0; i < pathBits.Length; i++)
            {
                string pathBit = pathBits[i];
                if (pathBit == Constants.TextNode)
                    continue;

                bool isArray = false;
                if (pathBit.EndsWith(Constants.ArrayIndicator, StringComparison.Ordinal))
                {
                    isArray = true;
                    pathBit = pathBit.Substring(0, pathBit.Length - Constants.ArrayIndicator.Length);
                }

                if (i == 0)
                {
                    // Root kind follows the path: "[]" gives an array, more segments give an
                    // object, and a lone segment gives a scalar string token returned at once.
                    if (rootToken == null)
                    {
                        if (isArray)
                        {
                            rootToken = new JArray();
                            result = rootToken;
                        }
                        else if (pathBits.Length > 1)
                        {
                            rootToken = new JObject();
                            result = rootToken;
                        }
                        else
                        {
                            rootToken = "";
                            return rootToken;
                        }
                    }
                    continue;
                }
                else if (result.Type == JTokenType.Array)
                {
                    // Stepping past an array always targets its last element, so writes land in
                    // the newest item; an empty array or null last element gets a new object.
                    JArray arrayToken = (JArray)result;
                    if (arrayToken.Count > 0)
                    {
                        result = arrayToken[arrayToken.Count - 1];
                        if (result.Type == JTokenType.Null)
                        {
                            result = new JObject();
                            arrayToken[arrayToken.Count - 1] = result;
                        }
                    }
                    else
                    {
                        result = new JObject();
                        arrayToken.Add(result);
                    }
                }
                else if (result.Type == JTokenType.Property)
                {
                    // The previous segment left a JProperty; step into its value, creating a
                    // container while it is still null.
                    JToken jToken = ((JProperty)result).Value;
                    if (jToken.Type == JTokenType.Null)
                    {
                        // An array segment under a null value gets an object holding the new named
                        // array, and the loop resumes at that array.
                        if (isArray)
                        {
                            var newProperty = new JObject();
                            ((JProperty)result).Value = newProperty;
                            jToken = new JArray();
                            newProperty.Add(pathBit, jToken);

                            result = jToken;
                            continue;
                        }

                        jToken = new JObject();
                        ((JProperty)result).Value = jToken;
                    }
                    result = jToken;
                }

                // Missing properties are added with a null value, so a leaf path leaves a property
                // the caller can assign.
                if (result.Type == JTokenType.Object)
                {
                    JProperty jProperty = ((JObject)result).Property(pathBit);
                    if (jProperty == null)
                    {
                        ((JObject)result).Add(pathBit, (JToken)null);
                        jProperty = ((JObject)result).Property(pathBit);
                    }
                    result = jProperty;

                    // An array segment continues into the property's array, creating an empty one
                    // if the value is null.
                    if (isArray)
                    {
                        var child = ((JProperty)result).Value;
                        if (child.Type == JTokenType.Null)
                        {
                            child = new JArray();
                            ((JProperty)result).Value = child;
                        }
                        result = child;
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Converts setText to fieldType where a rule below applies; anything no rule handles,
        /// including strings that fail to parse, is wrapped unchanged at the end.
        /// </summary>
        public static JValue ObjectToSchemaValue(object setText, Type fieldType)
        {
            if (fieldType == null)
            {
                return new JValue(setText);
            }
            else if (fieldType == typeof(string))
            {
                // Null, DateTime and byte arrays keep their own JValue kinds; other values become
                // their ToString text, e.g. 42 becomes "42".
                if (setText == null || setText is DateTime || setText is byte[])
                {
                    return new JValue((object)setText);
                }
                else
                {
                    return new JValue(setText.ToString());
                }
            }
            else if (fieldType == typeof(int))
            {
                if (setText is decimal)
                {
                    // Casting truncates toward zero, e.g. 3.7m gives 3, and throws
                    // OverflowException outside the int range.
                    return new JValue((int)(decimal)setText);
                }
                else if (setText is string)
                {
                    int result;
                    if (int.TryParse((string)setText, out result))
                    {
                        return new JValue(result);
                    }
                }
            }
            else if (fieldType == typeof(long))
            {
                // Only strings are parsed; an int or decimal passes through unchanged.
                if (setText is string)
                {
                    long result;
                    if (long.TryParse((string)setText, out result))
                    {
                        return new JValue(result);
                    }
                }
            }
            else if (fieldType == typeof(decimal))
            {
                if (setText is decimal)
                {
                    return new JValue((decimal)setText);
                }
                else if (setText is string)
                {
                    decimal result;
                    // Without a culture argument, parsing uses the current culture's decimal
                    // separator.
                    if (decimal.TryParse((string)setText, out result))
                    {
                        return new JValue(result);
                    }
                }
            }
            else if (fieldType == typeof(bool))
            {
                if (setText is bool)
                {
                    return new JValue((bool)setText);
                }
                else if (setText is string)
                {
                    // "true" in any case, "1", "T" or "t" give true; any other string, such as
                    // "yes" or "0", gives false rather than passing through.
                    if (string.Equals((string)setText, true.ToString(), StringComparison.OrdinalIgnoreCase) ||
                        string.Equals((string)setText, "1", StringComparison.Ordinal) ||
                        string.Equals((string)setText, "T", StringComparison.OrdinalIgnoreCase))
                    {
                        return new JValue(true);
                    }
                    return new JValue(false);
                }
            }
            return new JValue(setText);
        }
        #endregion
    }
}

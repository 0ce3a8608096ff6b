/*
 * Tests SchemaParsing, which flattens a JSON schema into JsonField entries named by paths from
 * "$". The tests also cover FindToken, which builds missing parts of a JSON tree from such a path,
 * and the conversion of answer values to a field's type. The Fields helper turns each entry into
 * "name:type", adding "[]" for repeated fields, so a whole parse can be compared as one string
 * array.
 */
using System.Collections.Generic;
using System.Linq;
using Cybevex.JsonHandling;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using Xunit;

namespace Cybevex.JsonHandling.Tests
{
    public class JsonHandlingTests
    {
        private static List<string> Fields(string schemaJson)
        {
            var fields = new List<JsonField>();
            // Parsing starts from an empty first argument and the root path "$", and every field
            // found is added to the list.
            SchemaParsing.ParseElement(string.Empty, JSchema.Parse(schemaJson), fields, "$");
            // For example, a repeated field named $.tags[] of type Array gives "$.tags[]:Array[]".
            return fields.Select(f => f.Name + ":" + f.Type + (f.IsRepeated ? "[]" : "")).ToList();
        }

        [Fact]
        public void ParsesPropertiesArraysAndReferences()
        {
            var fields = Fields(@"{ ""type"": ""object"", ""definitions"": { ""item"": { ""type"": ""object"", ""properties"": { ""sku"": { ""type"": ""string"" } } } },
                ""properties"": { ""qty"": { ""type"": ""integer"" }, ""tags"": { ""type"": ""array"", ""items"": { ""type"": ""string"" } },
                ""lines"": { ""type"": ""array"", ""items"": { ""$ref"": ""#/definitions/item"" } } } }");
            // Fields follow the property order. An array gives one entry for itself and entries
            // for its items: a "text()" entry for string items, or the properties of the
            // referenced definition for a $ref.
            Assert.Equal(new[] { "$.qty:Integer", "$.tags[]:Array[]", "$.tags[].text():String", "$.lines[]:Array[]", "$.lines[].sku:String" }, fields);
        }

        [Fact]
        public void ArrayWithoutItemSchemaGetsATextEntry()
        {
            // With no item schema the text entry's type is lowercase "string", unlike the "String"
            // of a declared item type, and the comparison is case-sensitive.
            Assert.Equal(new[] { "$.a[]:Array[]", "$.a[].text():string" }, Fields(@"{ ""type"": ""object"", ""properties"": { ""a"": { ""type"": ""array"" } } }"));
        }

        [Fact]
        public void SelfReferencingSchemaStops()
        {
            var fields = Fields(@"{ ""type"": ""object"", ""properties"": { ""name"": { ""type"": ""string"" }, ""child"": { ""$ref"": ""#"" } } }");
            // The "#" reference back to the root is expanded once, giving $.child.name, and then
            // stops, so no $.child.child entries are listed.
            Assert.Equal(new[] { "$.name:String", "$.child.name:String" }, fields);
        }

        [Fact]
        public void SubschemaIsFoundByPointer()
        {
            var root = JSchema.Parse(@"{ ""definitions"": { ""p"": { ""type"": ""object"", ""properties"": { ""n"": { ""type"": ""number"" } } } } }");
            // Resolves the JSON pointer against root, so sub is the schema under definitions/p.
            var sub = new JSchemaUrlResolver().GetSubschema(new SchemaReference { SubschemaId = new System.Uri("#/definitions/p", System.UriKind.RelativeOrAbsolute) }, root);
            var fields = new List<JsonField>();
            SchemaParsing.ParseElement("", sub, fields, "$");
            // Field names start from the "$" passed in, not from the definitions path where the
            // schema was found.
            Assert.Equal("$.n", fields.Single().Name);
        }

        [Fact]
        public void FindTokenBuildsTheMissingPath()
        {
            JToken root = null;
            // root starts as null and is passed by ref, so FindToken creates the object, the array
            // under "a" and its one element, and returns the property for the last segment.
            var target = (JProperty)SchemaParsing.FindToken(ref root, "$.a[].b");
            target.Value = 5;
            Assert.Equal(@"{""a"":[{""b"":5}]}", root.ToString(Newtonsoft.Json.Formatting.None));
        }

        [Fact]
        public void ObjectToSchemaValueConvertsByFieldType()
        {
            // 3.7 becomes 3 for an int field, so the value is truncated, not rounded to 4.
            Assert.Equal(3, SchemaParsing.ObjectToSchemaValue(3.7m, typeof(int)).Value<int>());
            Assert.True(SchemaParsing.ObjectToSchemaValue("T", typeof(bool)).Value<bool>());
            // "x" is not numeric, so for a decimal field it stays a string.
            Assert.Equal("x", SchemaParsing.ObjectToSchemaValue("x", typeof(decimal)).Value<string>());
            // The "int64" format turns an "Integer" field into long, not int.
            Assert.Equal(typeof(long), new JsonField("n", "Integer", "int64", false).GetFieldType());
        }
    }
}

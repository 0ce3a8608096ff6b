// Stand-in for Newtonsoft.Json.Schema's SchemaExtensions (Json.NET Schema, AGPL or paid, not to be had
// here): validating a JSON token against a schema, handed on to NJsonSchema's validator.
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json.Linq;

namespace Newtonsoft.Json.Schema
{
    public static class SchemaExtensions
    {
        public static bool IsValid(this JToken source, JSchema schema)
        {
            IList<string> messages;
            return source.IsValid(schema, out messages);
        }

        public static bool IsValid(this JToken source, JSchema schema, out IList<string> errorMessages)
        {
            errorMessages = schema.Inner.Validate(source).Select(e => e.ToString()).ToList();
            return errorMessages.Count == 0;
        }
    }
}

// Stand-in for Newtonsoft.Json.Schema's JSchemaResolver, JSchemaUrlResolver, SchemaReference and
// JSchemaReaderSettings (Json.NET Schema, not to be had here). References are resolved by NJsonSchema.
using System;
using Newtonsoft.Json.Linq;

namespace Newtonsoft.Json.Schema
{
    public class SchemaReference
    {
        public Uri BaseUri { get; set; }
        public Uri SubschemaId { get; set; }
    }

    public class JSchemaReaderSettings
    {
        public JSchemaResolver Resolver { get; set; }
        public Uri BaseUri { get; set; }
    }

    public abstract class JSchemaResolver
    {
        /// <summary>
        /// The schema found at reference's JSON pointer ("#/definitions/Item") within parentSchema's
        /// document, read with that document's definitions so its own references still resolve.
        /// Null when nothing is found there.
        /// </summary>
        public virtual JSchema GetSubschema(SchemaReference reference, JSchema parentSchema)
        {
            string pointer = Uri.UnescapeDataString(reference.SubschemaId.OriginalString).TrimStart('#').Trim('/');
            JToken root = parentSchema.Source;
            JToken token = root;
            if (pointer.Length > 0)
            {
                foreach (string part in pointer.Split('/'))
                {
                    string name = part.Replace("~1", "/").Replace("~0", "~");
                    if (token is JObject)
                        token = ((JObject)token)[name];
                    else if (token is JArray && int.TryParse(name, out int index) && index < ((JArray)token).Count)
                        token = ((JArray)token)[index];
                    else
                        token = null;
                    if (token == null)
                        return null;
                }
            }

            JObject subschema = token.DeepClone() as JObject;
            if (subschema == null)
                return null;
            foreach (string holder in new[] { "definitions", "components", "$defs" })
            {
                if (subschema[holder] == null && root is JObject && root[holder] != null)
                    subschema[holder] = root[holder].DeepClone();
            }
            return JSchema.Parse(subschema.ToString());
        }
    }

    public class JSchemaUrlResolver : JSchemaResolver
    {
    }
}

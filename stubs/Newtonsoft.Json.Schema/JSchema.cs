// Stand-in for Newtonsoft.Json.Schema's JSchema (the AGPL or paid Json.NET Schema library, not to be
// had here). Only the members the project calls; reading is handed on to the NJsonSchema package.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json.Linq;
using NJsonSchema;
using NSchema = NJsonSchema.JsonSchema;

namespace Newtonsoft.Json.Schema
{
    public class JSchema
    {
        private readonly NSchema m_Schema;
        private readonly Dictionary<NSchema, JSchema> m_Known;

        internal NSchema Inner { get { return m_Schema; } }

        /// <summary>The JSON the schema was parsed from (root schemas only).</summary>
        internal JToken Source { get; private set; }

        private JSchema(NSchema schema, Dictionary<NSchema, JSchema> known)
        {
            m_Schema = schema;
            m_Known = known;
        }

        /// <summary>One wrapper per schema in a document, so a schema met again is the same object.</summary>
        private static JSchema Wrap(NSchema schema, Dictionary<NSchema, JSchema> known)
        {
            if (schema == null)
                return null;
            schema = schema.ActualSchema;
            JSchema result;
            if (!known.TryGetValue(schema, out result))
            {
                result = new JSchema(schema, known);
                known[schema] = result;
            }
            return result;
        }

        private List<JSchema> WrapAll(IEnumerable<NSchema> schemas)
        {
            return schemas.Select(s => Wrap(s, m_Known)).ToList();
        }

        public JSchemaType? Type
        {
            get
            {
                var type = m_Schema.Type;
                if (type == JsonObjectType.None)
                    return null;
                JSchemaType result = JSchemaType.None;
                if (type.HasFlag(JsonObjectType.String)) result |= JSchemaType.String;
                if (type.HasFlag(JsonObjectType.Number)) result |= JSchemaType.Number;
                if (type.HasFlag(JsonObjectType.Integer)) result |= JSchemaType.Integer;
                if (type.HasFlag(JsonObjectType.Boolean)) result |= JSchemaType.Boolean;
                if (type.HasFlag(JsonObjectType.Object)) result |= JSchemaType.Object;
                if (type.HasFlag(JsonObjectType.Array)) result |= JSchemaType.Array;
                if (type.HasFlag(JsonObjectType.Null)) result |= JSchemaType.Null;
                return result;
            }
        }

        public string Format
        {
            get { return m_Schema.Format; }
        }

        /// <summary>Null when the schema names no item schema.</summary>
        public IList<JSchema> Items
        {
            get
            {
                if (m_Schema.Item != null)
                    return new List<JSchema> { Wrap(m_Schema.Item, m_Known) };
                if (m_Schema.Items != null && m_Schema.Items.Count > 0)
                    return WrapAll(m_Schema.Items);
                return null;
            }
        }

        /// <summary>
        /// Each call builds a new dictionary, so changes to it are lost; Json.NET Schema's
        /// Properties is the schema's own editable dictionary.
        /// </summary>
        public IDictionary<string, JSchema> Properties
        {
            get
            {
                var result = new Dictionary<string, JSchema>();
                foreach (var property in m_Schema.Properties)
                    result.Add(property.Key, Wrap(property.Value, m_Known));
                return result;
            }
        }

        public IList<JSchema> AllOf
        {
            get { return WrapAll(m_Schema.AllOf); }
        }

        public IList<JSchema> OneOf
        {
            get { return WrapAll(m_Schema.OneOf); }
        }

        public IList<JSchema> AnyOf
        {
            get { return WrapAll(m_Schema.AnyOf); }
        }

        public static JSchema Parse(string json)
        {
            return Parse(json, (JSchemaReaderSettings)null);
        }

        public static JSchema Parse(string json, JSchemaResolver resolver)
        {
            return Parse(json, new JSchemaReaderSettings { Resolver = resolver });
        }

        /// <summary>
        /// Settings.Resolver is never read here; NJsonSchema resolves references itself, whereas
        /// Json.NET Schema asks the resolver for external references.
        /// </summary>
        public static JSchema Parse(string json, JSchemaReaderSettings settings)
        {
            JToken source = JToken.Parse(json);
            string documentPath = settings != null && settings.BaseUri != null && settings.BaseUri.IsAbsoluteUri ? settings.BaseUri.AbsoluteUri : null;
            // Run off the caller's context: the NJsonSchema reader is asynchronous.
            NSchema schema = Task.Run(() => documentPath == null ? NSchema.FromJsonAsync(json) : NSchema.FromJsonAsync(json, documentPath)).GetAwaiter().GetResult();
            JSchema result = Wrap(schema, new Dictionary<NSchema, JSchema>());
            result.Source = source;
            return result;
        }

        public static JSchema Load(JsonReader reader)
        {
            return Parse(JToken.ReadFrom(reader).ToString());
        }
    }
}

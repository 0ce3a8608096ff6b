using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Schema;

namespace Talrarix.XmlHandling
{
    /// <summary>
    /// Turns compiled XSD element declarations into flat XmlField lists. Paths join element names
    /// with "\" and put attributes after a ".". namespaces maps namespace URIs to prefixes, and a
    /// name in a namespace with a prefix is written "prefix:name".
    /// </summary>
    public static class XsdParsing
    {
        /// <summary>
        /// Bounds the output for very large schemas.
        /// </summary>
        private const int MAXFIELDS = 10000;

        /// <summary>
        /// Adds a field for elm at currentPath (none when currentPath is empty), then fields for
        /// its child elements, depth first, then for its attributes. A container therefore comes
        /// just before its children, so callers can drop it by looking at the next field.
        /// Repeated elements also go into multiValueFields and optional ones into optionalFields.
        /// A recursive element is listed but not descended into; for XML document generation it
        /// is left out, as are abstract elements, since the generated document has neither.
        /// attributeNamespaces gives qualified attributes their prefix.
        /// </summary>
        public static void ParseElement(XmlSchemaSet schema, XmlSchemaElement elm, string targetNamespace, List<XmlField> availableFields, List<string> multiValueFields, string currentPath, Dictionary<string, string> namespaces, List<string> optionalFields, bool isXmlDocumentGeneration, bool attributeNamespaces)
        {
            var context = new ParseContext
            {
                Schema = schema,
                TargetNamespace = targetNamespace,
                AvailableFields = availableFields,
                MultiValueFields = multiValueFields,
                OptionalFields = optionalFields,
                Namespaces = namespaces,
                IsXmlDocumentGeneration = isXmlDocumentGeneration,
                AttributeNamespaces = attributeNamespaces
            };
            ParseElement(context, elm, currentPath ?? string.Empty, false, false);
        }

        public static string GetNodeDisplayName(XmlQualifiedName name, Dictionary<string, string> namespaces)
        {
            return GetNodeDisplayName(name.Namespace, name.Name, namespaces);
        }

        /// <summary>
        /// A name without a namespace, or whose namespace has no prefix, is returned as it is.
        /// </summary>
        public static string GetNodeDisplayName(string namespaceUri, string name, Dictionary<string, string> namespaces)
        {
            string prefix;
            if (!string.IsNullOrEmpty(namespaceUri) && namespaces != null && namespaces.TryGetValue(namespaceUri, out prefix) && !string.IsNullOrEmpty(prefix))
            {
                return prefix + ":" + name;
            }
            return name;
        }

        /// <summary>
        /// Returns the index, among the global elements of schemas (only those in targetNamespace
        /// when it is given), of the element that yields the most fields, which is the document
        /// root for a schema whose other global elements are used inside it. The first wins a
        /// tie, and 0 is returned when there are none.
        /// </summary>
        public static int FindBestRootIndex(XmlSchemaSet schemas, string targetNamespace, Dictionary<string, string> namespaces)
        {
            var elements = schemas.GlobalElements.Values.OfType<XmlSchemaElement>()
                .Where(e => string.IsNullOrEmpty(targetNamespace) || e.QualifiedName.Namespace == targetNamespace)
                .ToList();

            int bestIndex = 0;
            int bestCount = -1;
            for (int i = 0; i < elements.Count; i++)
            {
                var fields = new List<XmlField>();
                ParseElement(schemas, elements[i], targetNamespace, fields, new List<string>(), GetNodeDisplayName(elements[i].QualifiedName, namespaces), namespaces, new List<string>(), false, false);
                if (fields.Count > bestCount)
                {
                    bestCount = fields.Count;
                    bestIndex = i;
                }
            }
            return bestIndex;
        }

        private class ParseContext
        {
            public XmlSchemaSet Schema;
            public string TargetNamespace;
            public List<XmlField> AvailableFields;
            public List<string> MultiValueFields;
            public List<string> OptionalFields;
            public Dictionary<string, string> Namespaces;
            public bool IsXmlDocumentGeneration;
            public bool AttributeNamespaces;
            // Complex types on the current descent, to stop at recursive content models.
            public Stack<XmlSchemaType> CallStack = new Stack<XmlSchemaType>();
        }

        private static void ParseElement(ParseContext context, XmlSchemaElement elm, string currentPath, bool inRepeat, bool inOptional)
        {
            if (context.AvailableFields.Count >= MAXFIELDS)
                return;

            // A reference carries the occurrence; the global declaration carries the type.
            XmlSchemaElement declaration = elm;
            if (!elm.RefName.IsEmpty && context.Schema.GlobalElements.Contains(elm.RefName))
            {
                declaration = (XmlSchemaElement)context.Schema.GlobalElements[elm.RefName];
            }

            if (context.IsXmlDocumentGeneration && declaration.IsAbstract)
                return;

            XmlSchemaType type = declaration.ElementSchemaType;
            var complexType = type as XmlSchemaComplexType;
            bool recursive = complexType != null && context.CallStack.Contains(complexType);

            if (currentPath.Length > 0)
            {
                if (recursive && context.IsXmlDocumentGeneration)
                    return;

                bool repeated = inRepeat || elm.MaxOccurs > 1;
                string elementNamespace = elm.QualifiedName.IsEmpty ? elm.RefName.Namespace : elm.QualifiedName.Namespace;
                bool noNamespace = string.IsNullOrEmpty(elementNamespace) && !string.IsNullOrEmpty(context.TargetNamespace);

                context.AvailableFields.Add(new XmlField(currentPath, GetTypeName(type), noNamespace, repeated));
                if (repeated)
                    context.MultiValueFields.Add(currentPath);
                if (inOptional || elm.MinOccurs == 0)
                    context.OptionalFields.Add(currentPath);
            }

            if (complexType == null || recursive)
                return;

            context.CallStack.Push(complexType);
            ParseParticle(context, complexType.ContentTypeParticle, currentPath, false, false);
            context.CallStack.Pop();

            foreach (XmlSchemaAttribute attribute in complexType.AttributeUses.Values)
            {
                if (attribute.Use == XmlSchemaUse.Prohibited || context.AvailableFields.Count >= MAXFIELDS)
                    continue;

                string attributeName = context.AttributeNamespaces
                    ? GetNodeDisplayName(attribute.QualifiedName, context.Namespaces)
                    : attribute.QualifiedName.Name;
                context.AvailableFields.Add(new XmlField(currentPath + "." + attributeName, GetTypeName(attribute.AttributeSchemaType), false, false));
            }
        }

        /// <summary>
        /// A group that repeats makes its elements repeated; an optional group or a choice makes
        /// them optional.
        /// </summary>
        private static void ParseParticle(ParseContext context, XmlSchemaParticle particle, string currentPath, bool inRepeat, bool inOptional)
        {
            if (particle is XmlSchemaElement)
            {
                var child = (XmlSchemaElement)particle;
                string name = GetNodeDisplayName(child.QualifiedName.IsEmpty ? child.RefName : child.QualifiedName, context.Namespaces);
                ParseElement(context, child, currentPath.Length == 0 ? name : currentPath + "\\" + name, inRepeat, inOptional);
            }
            else if (particle is XmlSchemaGroupBase)
            {
                var group = (XmlSchemaGroupBase)particle;
                bool repeated = inRepeat || group.MaxOccurs > 1;
                bool optional = inOptional || group.MinOccurs == 0 || group is XmlSchemaChoice;
                foreach (XmlSchemaObject item in group.Items)
                {
                    if (item is XmlSchemaParticle)
                        ParseParticle(context, (XmlSchemaParticle)item, currentPath, repeated, optional);
                }
            }
            else if (particle is XmlSchemaGroupRef)
            {
                var groupRef = (XmlSchemaGroupRef)particle;
                ParseParticle(context, groupRef.Particle, currentPath, inRepeat || groupRef.MaxOccurs > 1, inOptional || groupRef.MinOccurs == 0);
            }
        }

        /// <summary>
        /// The XmlTypeCode name of a simple type or of simple content, else empty.
        /// </summary>
        private static string GetTypeName(XmlSchemaType type)
        {
            if (type == null || type.Datatype == null)
                return string.Empty;
            return type.Datatype.TypeCode.ToString();
        }
    }
}

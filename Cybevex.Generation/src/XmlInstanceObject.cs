/*
 * Qualified name, default value and fixed value shared by the XML instance types.
 */
using System.Xml;

namespace Cybevex.Generation
{
    internal abstract class XmlInstanceObject
    {

        public XmlQualifiedName QualifiedName { get; set; }

        public string DefaultValue { get; set; }

        public string FixedValue { get; set; }
    }
}

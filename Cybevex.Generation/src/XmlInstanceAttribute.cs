/*
 * Represents one schema attribute instance tied to its owning element, with attributes chained
 * through NextAttribute. Path joins the element's path and the qualified name with a dot, and
 * falls back to the qualified name alone when the element's path cannot be built.
 */
using System.Xml;
using System.Xml.Schema;

namespace Cybevex.Generation
{
    internal class XmlInstanceAttribute : XmlInstanceObject
    {
        public XmlSchemaUse AttrUse { get; set; }

        public XmlInstanceAttribute NextAttribute { get; set; }

        public XmlSchemaAttribute Attribute { get; set; }

        private XmlInstanceElement Element { get; set; }

        internal XmlInstanceAttribute(XmlQualifiedName name, XmlInstanceElement element, XmlSchemaAttribute attri)
        {
            // The name is copied into a new qualified name.
            QualifiedName = new XmlQualifiedName(name.Name, name.Namespace);
            Element = element;

            Attribute = attri;
        }


        public string Path
        {
            get
            {
                try
                {
                    return Element.Path + "." + QualifiedName;
                }
                catch
                {
                    return QualifiedName.ToString();
                }
            }
        }
    }
}

using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;

namespace Cybevex.Generation
{
    /// <summary>
    /// An element node of a schema-derived XML instance. Path is the owning element's path, a
    /// backslash, and the qualified name ("namespace:name", or just "name"); an unqualified name
    /// under a schema with a default namespace takes that namespace. The root's path is its name.
    /// Attributes form a singly linked chain through NextAttribute.
    /// </summary>
    internal class XmlInstanceElement : XmlInstanceGroup
    {
        private readonly string m_Path;

        public XmlSchemaElement Element { get; set; }

        public bool IsMixed { get; set; }

        public bool IsNillable { get; set; }

        public bool GenNil { get; set; }

        public XmlQualifiedName XsiType { get; set; }

        public XmlInstanceAttribute FirstAttribute { get; set; }

        public string Path
        {
            get { return m_Path; }
        }

        internal XmlInstanceElement()
        {
        }

        internal XmlInstanceElement(XmlQualifiedName name, XmlSchemaElement element, XmlInstanceGroup parent, XNamespace defaultNamespace)
        {
            QualifiedName = new XmlQualifiedName(name.Name, name.Namespace);
            Element = element;
            IsNillable = element.IsNillable;
            Occurs = element.MinOccurs;
            DefaultValue = element.DefaultValue;
            FixedValue = element.FixedValue;

            string pathName = QualifiedName.ToString();
            if (string.IsNullOrEmpty(name.Namespace) && defaultNamespace != null && !string.IsNullOrEmpty(defaultNamespace.NamespaceName))
            {
                pathName = defaultNamespace.NamespaceName + ":" + name.Name;
            }

            XmlInstanceGroup owner = parent;
            while (owner != null && !(owner is XmlInstanceElement))
            {
                owner = owner.Parent;
            }

            m_Path = owner == null ? pathName : ((XmlInstanceElement)owner).Path + "\\" + pathName;
        }

        /// <summary>
        /// Adds the attribute at the end of the chain, so attributes keep schema order.
        /// </summary>
        internal void AddAttribute(XmlInstanceAttribute attribute)
        {
            if (FirstAttribute == null)
            {
                FirstAttribute = attribute;
                return;
            }

            XmlInstanceAttribute last = FirstAttribute;
            while (last.NextAttribute != null)
            {
                last = last.NextAttribute;
            }

            last.NextAttribute = attribute;
        }
    }
}

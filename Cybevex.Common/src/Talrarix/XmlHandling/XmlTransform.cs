using System.IO;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Xsl;
using Cybevex.Model;

namespace Talrarix.XmlHandling
{
    /// <summary>
    /// XSLT 1.0 transform of whole documents. A loaded instance may be shared between threads.
    /// </summary>
    public class XmlTransform : IXmlTransform
    {
        private readonly XslCompiledTransform m_Transform = new XslCompiledTransform();

        public void LoadTemplate(Stream xsltStream)
        {
            using (XmlReader reader = XmlReader.Create(xsltStream))
            {
                m_Transform.Load(reader);
            }
        }

        /// <summary>
        /// The output is written to a new document, which replaces xmlDom.
        /// </summary>
        public void Transform(ref XDocument xmlDom)
        {
            var result = new XDocument();
            using (XmlReader reader = xmlDom.CreateReader())
            using (XmlWriter writer = result.CreateWriter())
            {
                m_Transform.Transform(reader, writer);
            }
            xmlDom = result;
        }
    }
}

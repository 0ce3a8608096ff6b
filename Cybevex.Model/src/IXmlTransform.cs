/*
 * Contract for loading an XSLT template from a stream and transforming an XDocument; the document
 * is passed by ref, so an implementation may replace the caller's instance.
 */
using System.IO;

namespace Cybevex.Model
{
    public interface IXmlTransform
    {
        void LoadTemplate(Stream xsltStream);
        void Transform(ref System.Xml.Linq.XDocument xmlDom);
    }
}

using System.Xml.Linq;

namespace Cybevex.Model
{
    /// <summary>
    /// A project definition together with the version it was read at.
    /// </summary>
    public class XDocumentVersion
    {
        public XDocument Document { get; set; }
        public string Version { get; set; }
    }
}

/*
 * Holds the outcome of running an action button: an overall result type, an XML result, key/value
 * properties, and named action results, which start as an empty dictionary.
 */
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using System.Collections.Generic;
using System.Xml.Linq;

namespace Cybevex.Model.Api
{
    public class RunActionButtonResult
    {
        public ActionResultType Result { get; set; }
        public XElement XmlResult { get; set; }
        public List<KeyValuePair<string, string>> Properties { get; set; }
        public Dictionary<string, ActionResult> Results { get; set; } = new Dictionary<string, ActionResult>();
    }
}

using System;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    /// <summary>
    /// An output a custom question offers. RoutingElementTypeId holds the output id.
    /// </summary>
    [Serializable]
    public class CustomQuestionOutput : RoutingElementType
    {
        [XmlAttribute]
        public CustomQuestionOutputType OutputType { get; set; }
    }
}

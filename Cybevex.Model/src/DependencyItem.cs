/*
 * An XML-serializable record of two Guids and a version string, each written as an attribute of
 * its element rather than as a child element.
 */
using System;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    [Serializable()]
    public class DependencyItem
    {
        [XmlAttribute]
        public Guid TemplateGuid { get; set; }
        [XmlAttribute]
        public string Version { get; set; }
        [XmlAttribute]
        public Guid DependencyGuid { get; set; }
    }
}

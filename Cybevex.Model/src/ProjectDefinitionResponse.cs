/*
 * Wraps a project definition as an XML string; a null value is written as a nil element rather
 * than left out.
 */
using System;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    [Serializable]
    public class ProjectDefinitionResponse
    {
        [XmlElement(IsNullable = true)]
        public String Xml { get; set; }
    }
}

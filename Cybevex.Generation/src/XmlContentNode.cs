/*
 * Pairs an Id with either an XML element and its schema element or an attribute and its schema
 * attribute. The constructor used sets one pair and leaves the other null. Parent is only ever set
 * after construction.
 */
using Aspose.Words;
using Aspose.Words.Fields;
using Cybevex.Controller;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Microsoft.Practices.ServiceLocation;
using System;
using System.Xml.Linq;
using System.Xml.Schema;

namespace Cybevex.Generation
{
    class XmlContentNode
    {
        public string Id { get; set; }
        public XElement Element { get; set; }
        public XAttribute Attribute { get; set; }
        public XElement Parent { get; set; }
        public XmlSchemaAttribute SchemaAttribute { get; set; }
        public XmlSchemaElement SchemaElement { get; set; }

        public XmlContentNode(string id, XElement xElement, XmlSchemaElement schemaElement)
        {
            Id = id;
            Element = xElement;
            SchemaElement = schemaElement;
        }

        /// <summary>
        /// Sets only the attribute pair, so Element and SchemaElement stay null for attribute
        /// nodes.
        /// </summary>
        public XmlContentNode(string id, XAttribute xAttribute, XmlSchemaAttribute schemaAttribute)
        {
            Id = id;
            Attribute = xAttribute;
            SchemaAttribute = schemaAttribute;
        }
    }
}

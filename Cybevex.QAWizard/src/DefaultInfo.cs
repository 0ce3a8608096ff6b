/*
 * A property bag holding an XML node, labels keyed by string, unmatched provided elements, a
 * format provider and three flags; it has no logic of its own.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;
using System.Xml.Serialization;
using Cybevex.Model;

namespace Cybevex.QAWizard
{
	public class DefaultInfo
	{
		public List<XElement> UnmatchedProvidedData { get; set; }
		public Dictionary<String, XElement> LabelsDictionary { get; set; }
		public XElement XmlNode { get; set; }
		public IFormatProvider FormatProvider { get; set; }
		public bool NewStyle { get; set; }
		public bool PartialAnswerFile { get; set; }
		public bool SetValue { get; set; }
	}
}

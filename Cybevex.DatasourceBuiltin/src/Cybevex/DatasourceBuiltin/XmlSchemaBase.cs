/*
 * Gives the legacy XML providers their schema parsing, criteria handling, data preparation and
 * table building by forwarding to the XML extension. Element parsing and display names go to the
 * static XsdParsing helpers. The rest goes to one shared instance of a private subclass of
 * XmlDatasource, whose wrappers call its inherited members and make them callable from this base.
 * No other state is kept here.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Xml;
using System.Xml.Schema;
using Cybevex.Datasource;
using Cybevex.Model;
using Talrarix.XmlHandling;

namespace Cybevex.DatasourceBuiltin
{
    /// <summary>
    /// Base of the legacy XML and web service providers. Schema parsing, XPath criteria and table
    /// building are those of the XML extension, reached through a private subclass of it.
    /// </summary>
    [Obsolete("Datasource providers are now obsolete. Please migrate to the new extension")]
    public abstract class XmlSchemaBase : DatasourceProvider
    {
        /// <summary>
        /// One instance is created once and serves every provider derived from this class.
        /// </summary>
        private static readonly Shared m_Shared = new Shared();

        protected void ParseElement(XmlSchemaSet schema, XmlSchemaElement elm, string targetNamespace, List<XmlField> availableFields, List<string> multiValueFields, string currentPath, Dictionary<string, string> namespaces, List<string> optionalFields, bool isXmlDocumentGeneration = false, bool attributeNamespaces = false)
        {
            XsdParsing.ParseElement(schema, elm, targetNamespace, availableFields, multiValueFields, currentPath, namespaces, optionalFields, isXmlDocumentGeneration, attributeNamespaces);
        }

        protected string GetNodeDisplayName(XmlQualifiedName name, Dictionary<string, string> namespaces)
        {
            return XsdParsing.GetNodeDisplayName(name, namespaces);
        }

        protected string GetNodeDisplayName(string namespaceUri, string name, Dictionary<string, string> namespaces)
        {
            return XsdParsing.GetNodeDisplayName(namespaceUri, name, namespaces);
        }

        protected string PrepareData(string connectionString, string data)
        {
            return m_Shared.Prepare(connectionString, data);
        }

        public string ApplyCriteria(ref string query, DataFilter criteria, bool isBracketed)
        {
            // Shared adds no wrapper for this call, so it goes straight to the member Shared
            // inherits from XmlDatasource.
            return m_Shared.ApplyCriteria(query, criteria, isBracketed);
        }

        protected List<DataTable> ListToTable(List<XmlField> fields, bool nestRepeats, bool hierarchical)
        {
            return m_Shared.ToTables(fields, nestRepeats, hierarchical);
        }

        protected void SetColumnValue(DataRow currentRow, string columnName, string value)
        {
            m_Shared.SetValue(currentRow, columnName, value);
        }

        /// <summary>
        /// Inside this nested class, each wrapper's call binds to the inherited XmlDatasource
        /// member. C# looks up inherited members before the outer class's same-named methods, so
        /// the wrappers never call back into XmlSchemaBase.
        /// </summary>
        private sealed class Shared : Extension.DatasourceBuiltin.XmlDatasource
        {
            public string Prepare(string connectionString, string data) { return PrepareData(connectionString, data); }
            public List<DataTable> ToTables(List<XmlField> fields, bool nestRepeats, bool hierarchical) { return ListToTable(fields, nestRepeats, hierarchical); }
            public void SetValue(DataRow currentRow, string columnName, string value) { SetColumnValue(currentRow, columnName, value); }
        }
    }
}

/*
 * Turns XML documents into DataTables. It reads an XSD from one of three places: the datasource
 * properties, the "xsd" key of the connection string, or the connection string itself.
 * GetXmlSchema flattens that schema into XmlField paths and caches them, and ListToTable builds
 * the tables from those paths. The document is then queried with the XPath produced by
 * ApplyCriteria, and FillDataTable and FillInfo walk each selected element recursively to fill
 * rows. Repeated elements can go into nested tables. The shared MemoryCache holds both parsed
 * documents and field lists. The schema has to be read before the namespace manager is built,
 * because reading it fills the namespace map.
 */
using Talrarix.XmlHandling;
using Cybevex.Extension.Datasource;
using Cybevex.Model;
using Cybevex.QAWizard;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Runtime.Caching;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Schema;

namespace Cybevex.Extension.DatasourceBuiltin
{
    /// <summary>
    /// Datasource extension for XML. Both data paths return only the first table that
    /// GetSchemaInternal builds; any further tables serve as templates for nested repeats.
    /// </summary>
    public class XmlDatasource : XmlSchemaBase, IQueryProvidedData
    {
        /// <summary>
        /// Column name for an element's own text. It is used when a field equals the query root,
        /// and as the "path\text()" column inside nested tables.
        /// </summary>
        private const string TEXTNODE = "text()";
        private const string XPATH_GUID = "6A5B9DB1-058B-4B1E-B7DD-FDF64EE10CA3";
        /// <summary>
        /// Compared against query.ObjectType to switch on hierarchical handling. ObjectTypes lists
        /// it as "HierarchicalXPath".
        /// </summary>
        private const string HIERARCHICAL_GUID = "CFF4010B-32D3-4F3B-9518-70F72A403297";
        /// <summary>
        /// MemoryCache.Default is the process-wide instance, so entries are shared by every
        /// instance of this class. It holds XmlDocuments keyed by file path and CacheStore entries
        /// keyed by strings built from the connection string.
        /// </summary>
        private ObjectCache m_Cache = MemoryCache.Default;

        #region Query Data

        /// <summary>
        /// Queries XML passed in directly as `data` rather than read from a file, so nothing is
        /// cached at document level. The schema is still read through GetSchemaInternal with a 20
        /// second cache timeout.
        /// </summary>
        public Task<DataTable> QueryDataAsync(string connectionString, string data, Query query, DataFilter criteria, DatasourceProperties properties)
        {
            var responseXml = new XmlDocument();
            XmlNodeList xmlResults = null;
            List<DataTable> results = null;
            XmlNamespaceManager ns = null;
            Dictionary<string, string> namespaces = new Dictionary<string, string>();
            try
            {
                // The raw text goes through PrepareData, with the connection string, before it is
                // parsed using the reader settings from Controller.XmlSettingsHelper.
                using (var rdr = XmlReader.Create(new StringReader(PrepareData(connectionString, data)), Controller.XmlSettingsHelper.CreateSecureXmlReaderSettingsWithCharEntities()))
                {
                    responseXml.Load(rdr);
                }

                //Get data table schema
                results = GetSchemaInternal(connectionString, query, namespaces, query.ObjectType == new Guid(HIERARCHICAL_GUID), 20, properties);

                //Read xml document
                ns = CreateNamespaceManager(responseXml.NameTable, namespaces);

                // The namespace manager built on the previous line only knows the prefixes that
                // GetSchemaInternal put into `namespaces`, so the schema step must run first.
                xmlResults = responseXml.SelectNodes(ApplyCriteria(query.DataObjectQuery, criteria, false), ns);
                // Fills results[0] in place, plus any nested tables hung from its rows.
                FillDataTable(xmlResults, results, namespaces);
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                // Every failure, including schema or XPath errors, is logged in full and rethrown
                // wrapped, with the original as the inner exception.
                throw new DatasourceException("Error querying XML", ex);
            }

            return Task.FromResult(results[0]);
        }

        /// <summary>
        /// Reads the XML file named by the "xml" key of the connection string. The parsed document
        /// is cached by path. Optionally, the file is validated against the XSD named by "xsd" when
        /// "validate" is "1".
        /// </summary>
        public override Task<DataTable> GetDataAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            XmlDocument responseXml = null;
            XmlNodeList xmlResults = null;
            List<DataTable> results = null;
            XmlNamespaceManager ns = null;

            var builder = new DbConnectionStringBuilder();
            Dictionary<string, string> namespaces = new Dictionary<string, string>();
            builder.ConnectionString = connectionString;
            
            try
            {
                //Get xml
                string filepath = builder["xml"] as string;
                // If the "xml" key is missing, filepath is null and the cache lookup throws. The
                // catch below logs and wraps that exception.
                responseXml = (XmlDocument)m_Cache[filepath];

                if (responseXml == null)
                {
                    //prevent config reads
                    if (filepath.EndsWith(".config", StringComparison.OrdinalIgnoreCase))
                    {
                        // This check runs only on a cache miss, before the file is read. Any path
                        // ending in ".config", in any letter case, is refused.
                        throw new Exception("Attempted config file access denied for security reasons");
                    }

                    //load xml
                    responseXml = new XmlDocument();

                    using (var rdr = XmlReader.Create(new StringReader(PrepareData(connectionString, File.ReadAllText(filepath))), Controller.XmlSettingsHelper.CreateSecureXmlReaderSettingsWithCharEntities()))
                    {
                        responseXml.Load(rdr);
                    }

                    // The entry is dropped after one minute without access. The
                    // HostFileChangeMonitor added next also drops it when the file changes on
                    // disk, so the next call reloads the file.
                    var policy = new CacheItemPolicy { SlidingExpiration = new TimeSpan(0, 1, 0) };
                    policy.ChangeMonitors.Add(new HostFileChangeMonitor(new List<string> { filepath }));

                    // Later calls for the same path reuse this XmlDocument instance for
                    // SelectNodes.
                    m_Cache.Set(filepath, responseXml, policy);
                }

                //Validate?
                if (builder.ContainsKey("validate") && builder["validate"].ToString() == "1")
                {
                    string error = "";
                    string xsdFilepath = builder["xsd"] as string;

                    // Validation reads the file from disk again instead of using the cached
                    // document, so it costs a full parse on every call with validate=1.
                    if (!IsValidXml(filepath, xsdFilepath, out error))
                    {
                        throw new DatasourceException("Error validating XML: " + error);
                    }
                }

                //Get data table schema
                results = GetSchemaInternal(connectionString, query, namespaces, query.ObjectType == new Guid(HIERARCHICAL_GUID), 20, properties);

                //Read xml document

                ns = CreateNamespaceManager(responseXml.NameTable, namespaces);
                // The same XPath-and-fill sequence as QueryDataAsync, run against the cached or
                // freshly loaded document.
                xmlResults = responseXml.SelectNodes(ApplyCriteria(query.DataObjectQuery, criteria, false), ns);
                FillDataTable(xmlResults, results, namespaces);
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Error querying XML. See the EventLog table in the database for more information", ex);
            }

            return Task.FromResult(results[0]);
        }

        /// <summary>
        /// Returns false and sets `error` only when schema validation fails. Errors from reading
        /// the XML file or adding the XSD occur outside the try and propagate to the caller.
        /// </summary>
        public static bool IsValidXml(string xmlFilePath, string xsdFilePath, out string error)
        {
            error = string.Empty;

            XDocument xmlDoc;
            using (var rdr = XmlReader.Create(new StringReader(File.ReadAllText(xmlFilePath)), Controller.XmlSettingsHelper.CreateSecureXmlReaderSettingsWithCharEntities()))
            {
                xmlDoc = XDocument.Load(rdr);
            }
            XmlSchemaSet _schemas = new XmlSchemaSet();
            _schemas.Add(null, xsdFilePath);

            try
            {
                // With a null handler, Validate throws on the first schema error. Its message
                // becomes the reported error.
                xmlDoc.Validate(_schemas, null);
            }
            catch (Exception e)
            {
                error = e.Message;
                return false;
            }

            return true;
        }

        /// <summary>
        /// The full DataTable is built by GetDataAsync first; the reader only iterates over it.
        /// </summary>
        public override async Task<IDataReader> GetDataReaderAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            return (await GetDataAsync(connectionString, query, criteria, auth, properties)).CreateDataReader();
        }

        #endregion

        #region Schema

        /// <summary>
        /// Builds the tables without nesting repeats and with a 2 second schema cache. The
        /// namespace map it fills is thrown away.
        /// </summary>
        public override Task<DataTable> GetSchemaAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            return Task.FromResult(GetSchemaInternal(connectionString, query, new Dictionary<string, string>(), false, 2, properties)[0]);
        }

        /// <summary>
        /// Fills the caller's `namespaces` dictionary as a side effect. cacheTimeout is in seconds
        /// and applies to both cache levels in GetXmlSchema.
        /// </summary>
        private List<DataTable> GetSchemaInternal(string connectionString, Query query, Dictionary<string, string> namespaces, bool nestRepeats, int cacheTimeout, DatasourceProperties properties)
        {
            List<XmlField> fields = new List<XmlField>();

            try
            {
                GetXmlSchema(connectionString, query, fields, namespaces, cacheTimeout, properties);
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve XML fields", ex);
            }
            return ListToTable(fields, nestRepeats, query.ObjectType == new Guid(HIERARCHICAL_GUID));
        }

        /// <summary>
        /// Uses the same field list as the schema but always passes nestRepeats as false, so
        /// repeated elements are not turned into nested tables here.
        /// </summary>
        public override Task<DataTable> GetAvailableFilterFieldsAsync(string connectionString, Query query, Authentication auth, DatasourceProperties properties)
        {
            List<XmlField> fields = new List<XmlField>();
            
            try
            {
                GetXmlSchema(connectionString, query, fields, new Dictionary<string, string>(), 2, properties);
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve XML parameters", ex);
            }
            return Task.FromResult(ListToTable(fields, false, query.ObjectType == new Guid(HIERARCHICAL_GUID))[0]);
        }

        /// <summary>
        /// Two cache levels. The first is per query: fields already trimmed to DataObjectQuery. The
        /// second is per connection string and object type: the whole parsed schema. On a miss at
        /// both levels, the XSD is parsed, the second level is stored, and clones are trimmed for
        /// the first level.
        /// </summary>
        private void GetXmlSchema(string connectionString, Query query, List<XmlField> availableFields, Dictionary<string, string> namespaces, int cacheTimeout, DatasourceProperties properties)
        {
            //Cache definitions 
            string queryDefCacheKey = connectionString + query.DataObjectQuery + query.ObjectType.ToString(); //Query definition cache
            // This key leaves out DataObjectQuery, so every query on the same connection string
            // and object type shares one parsed schema.
            string schemaDefCacheKey = connectionString + query.ObjectType.ToString(); //All xml definition cache

            //Check cache
            CacheStore cached = (CacheStore)m_Cache[queryDefCacheKey];

            // Square-bracket predicates are removed before matching field names. For example,
            // root\item[@id='1'] compares as root\item.
            string dataObjectQuery = CleanXpath(query.DataObjectQuery);

            //Query definition cached so can be returned
            if (cached != null)
            {
                // These fields were already trimmed and renamed for this exact query, so they are
                // added directly. The return below skips the trimming loop.
                foreach (XmlField f in cached.AvailableFields)
                {
                    availableFields.Add(f);
                }

                foreach (string s in cached.Namespaces.Keys)
                {
                    // Add throws on a duplicate key. Every caller in this class passes a new,
                    // empty dictionary.
                    namespaces.Add(s, cached.Namespaces[s]);
                }
                return;
            }

            //Query definition not cached so filled from schema definition cache
            cached = (CacheStore)m_Cache[schemaDefCacheKey];
            if (cached != null)
            {
                foreach (XmlField f in cached.AvailableFields)
                {
                    // The fields are cloned because the trimming loop below renames them. Renaming
                    // the cached schema-level objects would corrupt the cache for other queries.
                    availableFields.Add(f.Clone());
                }

                foreach (string s in cached.Namespaces.Keys)
                {
                    namespaces.Add(s, cached.Namespaces[s]);
                }

            }
            else //Created schema definition cache and query definition cache
            {
                //Read schema
                XmlSchema schema = null;
                XmlSchemaSet schemaSet = new XmlSchemaSet();
                string defaultNamespace = null;
                bool isHierarchical = query.ObjectType == new Guid(HIERARCHICAL_GUID);
                var localNamespaces = new Dictionary<string, string>();
                List<XmlField> foundFields = new List<XmlField>();

                // Defaults to true. A "legacyAttributes" value of "1" turns it off before it is
                // passed to ParseElement.
                bool isXsd11 = true;

                // A connection string containing the quoted XML Schema namespace URI is treated as
                // a complete XSD document, not as key=value pairs.
                if (!connectionString.Contains("\"http://www.w3.org/2001/XMLSchema\""))
                {
                    DbConnectionStringBuilder builder = new DbConnectionStringBuilder();
                    builder.ConnectionString = connectionString;

                    //Read datasource properties
                    if (builder.ContainsKey("defaultPrefix"))
                    {
                        // This prefix is given to the schema's unprefixed default namespace.
                        // Without it, that namespace is skipped in the loop below.
                        defaultNamespace = builder["defaultPrefix"] as string;
                    }

                    if (builder.ContainsKey("legacyAttributes"))
                    {
                        isXsd11 = !((string)builder["legacyAttributes"] == "1");
                    }

                    if (!string.IsNullOrEmpty(properties.Schema))
                    {
                        // An inline schema in the datasource properties takes precedence over the
                        // "xsd" key.
                        schema = XmlSchema.Read(new StringReader(properties.Schema), null);
                    }
                    else
                    {
                        // The "xsd" value is opened by XmlReader.Create as a path or URI.
                        using (XmlReader reader = XmlReader.Create(builder["xsd"] as string))
                        {
                            schema = XmlSchema.Read(reader, null);
                        }
                    }

                }
                else
                {
                    //Read schema from connection string
                    using (var stream = new MemoryStream(System.Text.Encoding.UTF8.GetBytes(connectionString)))
                    {
                        // The connection string text is encoded as UTF-8 and parsed as the schema.
                        schema = XmlSchema.Read(stream, null);
                    }
                }

                schemaSet.Add(schema);
                // Compiling resolves types and references across the set, which ParseElement then
                // reads through schemaSet.
                schemaSet.Compile();

                //Read schema namespaces to discover default namespace
                foreach (XmlSchema s in schemaSet.Schemas())
                {
                    foreach (var item in s.Namespaces.ToArray())
                    {
                        if (!string.IsNullOrEmpty(item.Namespace))
                        {
                            // Builds a map from namespace URI to prefix. For example,
                            // xmlns="urn:a" with defaultPrefix "d" gives {"urn:a":"d"}, and
                            // xmlns:x="urn:b" gives {"urn:b":"x"}. If a URI appears more than
                            // once, its first prefix is kept.
                            if (string.IsNullOrEmpty(defaultNamespace) && string.IsNullOrEmpty(item.Name))
                            {
                                continue;
                            }

                            if (!localNamespaces.ContainsKey(item.Namespace))
                            {
                                if (string.IsNullOrEmpty(item.Name))
                                {
                                    localNamespaces.Add(item.Namespace, defaultNamespace);
                                }
                                else
                                {
                                    localNamespaces.Add(item.Namespace, item.Name);
                                }
                            }
                        }
                    }
                }

                //Get the elements
                foreach (var element in schema.Elements.Values)
                {
                    // Each global element is parsed recursively. The path starts from the
                    // element's display name, with empty lists for the parent paths.
                    ParseElement(schemaSet, (XmlSchemaElement)element, schema.TargetNamespace, foundFields, new List<string>(), GetNodeDisplayName(((XmlSchemaElement)element).QualifiedName, localNamespaces), localNamespaces, new List<string>() { }, false, isXsd11);
                }

                //Clear repeat parents
                for (int i = foundFields.Count - 2; i >= 0; i--)
                {
                    if (isHierarchical && foundFields[i].IsRepeated) continue; //Can store repeats in ac_ table
                    // A field immediately followed by one of its own children is a container and
                    // is removed. For example, [root, root\item, root\item\name] loses root\item,
                    // then root, leaving root\item\name. The check looks only at the next entry,
                    // so it depends on ParseElement listing children right after their parent.
                    if (foundFields[i + 1].Name.StartsWith(foundFields[i].Name + "\\"))
                    {
                        foundFields.RemoveAt(i);
                    }
                }

                //Cache the schema definition
                var scPolicy = new CacheItemPolicy { AbsoluteExpiration = DateTime.UtcNow.AddSeconds(cacheTimeout) };
                // The cached list holds the untrimmed foundFields. The caller receives clones,
                // which the loop below renames.
                m_Cache.Set(schemaDefCacheKey, new CacheStore { Namespaces = localNamespaces, AvailableFields = foundFields }, scPolicy);

                foreach (XmlField f in foundFields)
                {
                    availableFields.Add(f.Clone());
                }

                foreach (string s in localNamespaces.Keys)
                {
                    namespaces.Add(s, localNamespaces[s]);
                }
            }

            //Remove fields that don't belong to this query - Alter query string to subset fields, text() set to query root
            for (int i = availableFields.Count - 1; i >= 0; i--)
            {
                XmlField field = availableFields[i];

                // Worked example with query root\item. Field root\item becomes text(). Field
                // root\item\name becomes name. Field root\item.id becomes .id. Field other\x is
                // removed. A query of two backslashes keeps every field.
                if (field.Name == dataObjectQuery)
                {
                    //Data directly into xml field
                    field.Name = TEXTNODE;
                }
                else if ((dataObjectQuery == "\\\\") || (field.Name.StartsWith(dataObjectQuery + "\\")) || (field.Name.StartsWith(dataObjectQuery + ".")))
                { //strip lead xpath
                    // Strings.Replace with CompareMethod.Text replaces only the first occurrence
                    // and ignores case. The second call turns the prefix in front of an attribute
                    // dot into a bare dot.
                    field.Name = Strings.Replace(field.Name, dataObjectQuery + "\\", "", 1, 1, CompareMethod.Text);
                    field.Name = Strings.Replace(field.Name, dataObjectQuery + ".", ".", 1, 1, CompareMethod.Text);
                }
                else
                {
                    //Not a part of the subset
                    availableFields.RemoveAt(i);
                }
            }

            //Cache the query definition
            var qrPolicy = new CacheItemPolicy { AbsoluteExpiration = DateTime.UtcNow.AddSeconds(cacheTimeout) };
            // The stored entry refers to the same list and dictionary objects just filled for the
            // caller.
            m_Cache.Set(queryDefCacheKey, new CacheStore() { Namespaces = namespaces, AvailableFields = availableFields }, qrPolicy);
        }

        #endregion

        #region Data Manipulation

        /// <summary>
        /// There are three cases. A single node gives one row. When nested templates exist, each
        /// element gets a row. Otherwise, each row is copied from a blank template row. When no
        /// nodes are selected, the table stays empty. Each selected node is cast to XmlElement, so
        /// the XPath is expected to select elements.
        /// </summary>
        private void FillDataTable(XmlNodeList xmlData, List<DataTable> data, Dictionary<string, string> namespaces)
        {
            DataTable dt = data[0];
            if (xmlData.Count == 1)
            {
                //Single row/element xml, initial row
                DataRow newRow = dt.NewRow();
                FillInfo(newRow, "", (XmlElement)xmlData[0], 0, namespaces, data);
                dt.Rows.Add(newRow);
            }
            else if (data.Count > 1)
            {
                // BeginLoadData suspends notifications, index maintenance and constraints until
                // EndLoadData, which speeds up bulk row inserts.
                dt.BeginLoadData();

                //Got a nested dataset - Outer table is this data table
                foreach (XmlElement element in xmlData)
                {
                    DataRow newRow = dt.NewRow();
                    FillInfo(newRow, "", element, 0, namespaces, data);
                    dt.Rows.Add(newRow);
                }
                dt.EndLoadData();
            }
            else
            {
                // This row is never added to the table. It only supplies the column default values
                // that CloneDataRow copies into each new row.
                DataRow dr = dt.NewRow();
                dt.BeginLoadData();
                foreach (XmlElement node in xmlData)
                {
                    DataRow drNew = null;
                    drNew = CloneDataRow(dr);
                    FillInfo(drNew, "", node, 0, namespaces, data);
                    dt.Rows.Add(drNew);
                }
                dt.EndLoadData();
            }
        }

        /// <summary>
        /// Walks one element and its descendants, writing values into columns named by their path
        /// relative to the selected node. For example, for &lt;item
        /// id="7"&gt;&lt;name&gt;x&lt;/name&gt;&lt;/item&gt;: the level 0 path is "", the id
        /// attribute goes to ".id", and the child goes to "name".
        /// </summary>
        private void FillInfo(DataRow currentRow, string parentPath, XmlElement node, int level, Dictionary<string, string> namespaces, List<DataTable> data)
        {
            string currentPath = null;

            //Format current path to match DataTable column names with namespaces excluded
            if (level == 0)
            {
                currentPath = "";
            }
            else if (parentPath.Length == 0)
            {
                currentPath = GetNodeDisplayName(node.NamespaceURI, node.LocalName, namespaces);
            }
            else
            {
                currentPath = parentPath + "\\" + GetNodeDisplayName(node.NamespaceURI, node.LocalName, namespaces);
            }

            //Check is a simple text value
            if (string.IsNullOrEmpty(currentPath) && currentRow.Table.Columns.Contains(TEXTNODE))
            {
                // The selected node's own text fills the text() column. That column exists when a
                // field name equalled the query root.
                SetColumnValue(currentRow, TEXTNODE, node.InnerText);
            }
            else if (currentRow.Table.Columns.Contains(currentPath))
            {
                string nodePath = null;

                // A DataTable-typed column marks a repeated element. Its first occurrence clones
                // the matching template table, and later occurrences add rows to that same nested
                // table.
                if (currentRow.Table.Columns[currentPath].DataType == typeof(DataTable))
                {
                    DataTable nested = null;

                    //Get datatable
                    if (currentRow[currentPath] == System.DBNull.Value)
                    {
                        // Templates are matched by their name with any colons still present. The
                        // clone has its colons removed.
                        nested = data.FirstOrDefault(dt => dt.TableName == currentPath);
                        if (nested != null)
                        {
                            nested = nested.Clone();
                            nested.TableName = nested.TableName.Replace(":", String.Empty);
                            currentRow[currentPath] = nested;
                        }
                    }
                    else
                        nested = (DataTable)currentRow[currentPath];

                    //Add row
                    if (nested != null)
                    {
                        // From here on, currentRow is the nested row. This element's value,
                        // attributes and children are therefore written into the nested table,
                        // matched by their full paths.
                        currentRow = nested.NewRow();
                        nested.Rows.Add(currentRow);
                    }

                    //Set path
                    nodePath = currentPath + "\\" + TEXTNODE;
                }
                else
                {
                    nodePath = currentPath;
                }

                //Check if element has a value
                if (!node.HasChildNodes || node.FirstChild.NodeType == XmlNodeType.Text || node.FirstChild.NodeType == XmlNodeType.CDATA)
                {
                    // A value is read only for leaf elements or elements whose first child is text
                    // or CDATA. InnerText joins all descendant text.
                    if (currentRow.Table.Columns.Contains(nodePath))
                    {
                        SetColumnValue(currentRow, nodePath, node.InnerText);
                    }
                }
            }

            //Get field values of attributes
            foreach (XmlAttribute attribute in node.Attributes)
            {
                string columnName = null;
                // Attribute columns are the element path plus "." plus the attribute name. At
                // level 0 this gives ".id", matching the names the trimming in GetXmlSchema
                // produced.
                columnName = currentPath + "." + GetNodeDisplayName(attribute.NamespaceURI, attribute.LocalName, namespaces);

                if (!currentRow.Table.Columns.Contains(columnName))
                {
                    // If the prefixed name has no column, the bare local name is tried instead.
                    columnName = currentPath + "." + attribute.LocalName;
                }

                if (currentRow.Table.Columns.Contains(columnName))
                {
                    SetColumnValue(currentRow, columnName, attribute.InnerText);
                }
            }

            //Get childelements
            if (node.HasChildNodes)
            {
                foreach (XmlNode childNode in node.ChildNodes)
                {
                    if (childNode is XmlElement)
                    {
                        // Only element children are visited. The row passed down may be a nested
                        // row chosen above.
                        FillInfo(currentRow, currentPath, (XmlElement)childNode, level + 1, namespaces, data);
                    }
                }
            }
        }

        /// <summary>
        /// Returns a new row of the same table, detached and not yet added, with every column value
        /// copied by ordinal.
        /// </summary>
        private DataRow CloneDataRow(DataRow templateRow)
        {
            DataRow dr = null;
            dr = templateRow.Table.NewRow();
            foreach (DataColumn dc in templateRow.Table.Columns)
            {
                dr[dc.Ordinal] = templateRow[dc.Ordinal];
            }
            return dr;
        }

        #endregion

        #region Other Members

        /// <summary>
        /// Fixed identity under which this extension is registered, named "XML".
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity() { Id = new Guid("579C2B8D-CCBF-47A7-B465-A0B48719D65F"), Name = "XML" };

        public override ObjectType[] ObjectTypes()
        {
            return new ObjectType[]
            { new ObjectType(new Guid(HIERARCHICAL_GUID), "HierarchicalXPath", false,true,false),
              new ObjectType(new Guid(XPATH_GUID), "XPath", false,true,false)
            };
        }

        /// <summary>
        /// Succeeds only if the schema yields at least one field for the whole-document query. When
        /// an "xml" key is present, the file is then parsed once as a check; it is neither cached
        /// nor validated. With no fields, the file is never read.
        /// </summary>
        public override Task<bool> TestConnectionAsync(string connectionString, Authentication auth, DatasourceProperties properties)
        {
            List<XmlField> fields = new List<XmlField>();
            bool results = false;
            try
            {
               GetXmlSchema(connectionString, new Query() { DataObjectQuery = "\\\\", ObjectType = new Guid(HIERARCHICAL_GUID) }, fields, new Dictionary<string, string>(), 2, properties);
                results = (fields.Count > 0);
                
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw ex;
            }

            if (results)
            {
                try
                {
                    System.Data.Common.DbConnectionStringBuilder builder = new System.Data.Common.DbConnectionStringBuilder();
                    builder.ConnectionString = connectionString;

                    if (builder.ContainsKey("xml"))
                    {
                        string filepath = builder["xml"] as string;

                        //prevent config reads
                        if (filepath.EndsWith(".config", StringComparison.OrdinalIgnoreCase))
                        {
                            // The same ".config" refusal as in GetDataAsync, applied before the
                            // file is read.
                            throw new Exception("Attempted config file access denied for security reasons");
                        }

                        //load xml
                        XmlDocument responseXml = new XmlDocument();

                        using (var rdr = XmlReader.Create(new StringReader(PrepareData(connectionString, File.ReadAllText(filepath))), Controller.XmlSettingsHelper.CreateSecureXmlReaderSettingsWithCharEntities()))
                        {
                            responseXml.Load(rdr);
                        }
                    }
                }
                catch (Exception ex)
                {
                    LogEvent(ex.ToString(), EventLevel.Errored);
                    throw ex;
                }
            }
            return Task.FromResult(results);
        }

        private string CleanXpath(string query)
        {
            // The lazy pattern removes each bracketed part separately. For example,
            // item[@id='1']\name[2] becomes item\name.
            return System.Text.RegularExpressions.Regex.Replace(query, @"\[(.)*?\]", "");
        }

        /// <summary>
        /// Lists the full field paths that start with prefixText, using a culture-sensitive
        /// comparison, and leaves out any path containing a dot, which marks attributes. Errors are
        /// logged and the list gathered so far is returned instead of an exception.
        /// </summary>
        public override Task<string[]> ObjectListAsync(string connectionString, string prefixText, Guid objectType, Authentication auth, DatasourceProperties properties)
        {
            List<XmlField> fields = new List<XmlField>();
            Query q = new Query { DataObjectQuery = "\\\\", ObjectType = objectType };

            try
            {
                GetXmlSchema(connectionString, q, fields, new Dictionary<string, string>(), 2, properties);

                //Filter fields
                for (int i = fields.Count - 1; i >= 0; i += (-1))
                {
                    if (!fields[i].Name.StartsWith(prefixText))
                    {
                        fields.RemoveAt(i);
                    }
                    else
                    {
                        if (fields[i].Name.Contains("."))
                        {
                            fields.RemoveAt(i);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
            }

            return Task.FromResult(fields.Select(field => field.Name).ToArray());
        }

        /// <summary>
        /// Reports whether the data contains at least one node for dataObject. Prefixes come from
        /// the document root, not from the schema. Any error is logged and reported as false.
        /// </summary>
        public bool SchemaMatches(string connectionString, string data, string dataObject, DatasourceProperties properties)
        {
            XmlDocument responseXml = new XmlDocument();
            XmlNamespaceManager ns = null;

            try
            {
                using (var rdr = XmlReader.Create(new StringReader(PrepareData(connectionString, data)), Controller.XmlSettingsHelper.CreateSecureXmlReaderSettingsWithCharEntities()))
                {
                    responseXml.Load(rdr);
                }
                ns = GetNamespace(responseXml);

                return (responseXml.SelectNodes(ApplyCriteria(dataObject, null, false), ns).Count > 0);
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                return false;
            }
        }

        public override List<ComparisonType> SupportedFilterComparisons(Guid objectType)
        {
            return new List<ComparisonType>() { ComparisonType.Equals, ComparisonType.GreaterThan, ComparisonType.GreaterThanOrEquals, ComparisonType.LessThan, ComparisonType.LessThanOrEquals, ComparisonType.NotEqualTo, ComparisonType.ContainedIn, ComparisonType.NotContainedIn, ComparisonType.Contains, ComparisonType.NotContain };
        }

        /// <summary>
        /// Only prefixed "xmlns:" declarations on the root element are registered. A default
        /// namespace without a prefix is not added, and LocalName of "xmlns:x" is "x".
        /// </summary>
        private XmlNamespaceManager GetNamespace(XmlDocument responseXml)
        {
            XmlNamespaceManager manager = new XmlNamespaceManager(responseXml.NameTable);

            //Read namespaces
            foreach (XmlAttribute whichAttribute in responseXml.DocumentElement.Attributes)
            {
                if (whichAttribute.Name.StartsWith("xmlns:"))
                {
                    manager.AddNamespace(whichAttribute.LocalName, whichAttribute.Value);
                }
            }

            return manager;
        }

        public string SupportedFileTypes()
        {
            return ".xml";
        }

        /// <summary>
        /// The dictionary maps URI to prefix, so the value is passed as the prefix. For example,
        /// {"urn:a":"d"} registers prefix d for urn:a.
        /// </summary>
        private XmlNamespaceManager CreateNamespaceManager(XmlNameTable nametable, Dictionary<string, string> namespaces)
        {
            XmlNamespaceManager manager = new XmlNamespaceManager(nametable);

            foreach (string key in namespaces.Keys)
            {
                manager.AddNamespace(namespaces[key], key);
            }

            return manager;
        }

        public override List<AuthenticationMode> SupportedAuthenticationModes()
        {
            // An empty list: no authentication modes are offered.
            return new List<AuthenticationMode>();
        }

        public override bool AllowSchema()
        {
            return true;
        }

        public override bool AllowDefaultData()
        {
            return true;
        }

        #endregion
    }

    /// <summary>
    /// One entry for either cache level: the field list and the URI-to-prefix map that goes with
    /// it.
    /// </summary>
    [Serializable]
    internal class CacheStore
    {
        public List<XmlField> AvailableFields { get; set; }
        public Dictionary<string, string> Namespaces { get; set; }
    }
}

/*
 * Exposes JSON documents as ADO.NET tables and filters them through a DataFilter tree. A JSON
 * schema comes either from an inline schema property or from a URI in the connection string. It is
 * flattened into field paths rooted at "$", and ListToTable turns those paths into a root
 * DataTable plus one template table per repeated field. To read data, FillDataTable walks the JSON
 * alongside those paths and fills the root row or rows, storing clones of the templates in
 * DataTable-typed cells. ApplyCriteria then turns the criteria into a DataView RowFilter
 * expression and replaces the result table with the filtered copy.
 */
using Talrarix.XmlHandling;
using Cybevex.Extension.Datasource;
using Cybevex.JsonHandling;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.Common;
using Newtonsoft.Json.Linq;
using Newtonsoft.Json.Schema;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;

namespace Cybevex.Extension.DatasourceBuiltin
{
    public class JsonDatasource : DatasourceConnector, IQueryProvidedData
    {
        /// <summary>
        /// Identifier of the single "File" object type reported by ObjectTypes.
        /// </summary>
        internal const string m_FileGuid = "0C0D217C-BBCB-4166-B01C-46766C201753";
        /// <summary>
        /// Delimits string literals in the RowFilter expressions built below; EscapeText doubles it
        /// inside values.
        /// </summary>
        private const string m_QuoteSign = "'";
        /// <summary>
        /// LIKE wildcard in filter expressions; a comparison value that already contains it is used
        /// directly as a LIKE pattern.
        /// </summary>
        private const string m_WildcardSign = "%";

        /// <summary>
        /// Same pipeline as GetDataAsync, except the JSON text is passed in rather than read from a
        /// file. With null or empty data it returns the empty root table built from the schema,
        /// without filtering. Any failure is logged and rethrown wrapped in a DatasourceException.
        /// </summary>
        public async Task<DataTable> QueryDataAsync(string connectionString, string data, Query query, DataFilter criteria, DatasourceProperties properties)
        {
            List<DataTable> dataTables = null;
            DataTable outputTable = null;
            try
            {
                // nestRepeats is true so template tables exist for every repeated field; FillInfo
                // looks them up by name when it meets an array.
                dataTables = await GetSchemaInternalAsync(connectionString, query, criteria, true, properties);
                outputTable = dataTables[0];
                if (!string.IsNullOrEmpty(data))
                {
                    JToken jData = JToken.Parse(data);
                    FillDataTable(jData, dataTables);
                    ApplyCriteria(ref outputTable, criteria);
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Error querying JSON", ex);
            }

            return outputTable;
        }

        /// <summary>
        /// Validates the data against the datasource's schema. JObject.Parse only accepts a
        /// top-level object, so a top-level JSON array fails to parse instead of returning false.
        /// The async schema load is run synchronously.
        /// </summary>
        public bool SchemaMatches(string connectionString, string data, string dataObject, DatasourceProperties properties)
        {
            JSchema schema = AsyncHelper.RunSync(() => GetJsonSchemaAsync(connectionString, properties));
            JObject dataObj = JObject.Parse(data);
            return dataObj.IsValid(schema);
        }

        /// <summary>
        /// Reads the JSON file named by the "json" key of the connection string, builds the tables
        /// from the schema, fills them and filters the root table. Missing keys, unreadable files
        /// and parse errors all end up logged and wrapped in a DatasourceException.
        /// </summary>
        public async override Task<DataTable> GetDataAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            List<DataTable> dataTables = null;
            DataTable outputTable = null;

            DbConnectionStringBuilder cons = new DbConnectionStringBuilder();
            try
            {
                cons.ConnectionString = connectionString;
                string file = cons["json"] as string;

                // Paths ending in appsettings.json, compared case-insensitively, are refused with
                // an exception that the catch below wraps like any other failure.
                if (file.EndsWith("appsettings.json", StringComparison.OrdinalIgnoreCase))
                {
                    throw new Exception("Attempted config file access denied for security reasons");
                }
                JToken jData = JToken.Parse(System.IO.File.ReadAllText(file));

                dataTables = await GetSchemaInternalAsync(connectionString, query, criteria, true, properties);
                outputTable = dataTables[0];
                FillDataTable(jData, dataTables);
                ApplyCriteria(ref outputTable, criteria);
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Error querying JSON. See the EventLog table in the database for more information", ex);
            }

            return outputTable;
        }

        /// <summary>
        /// Materialises the whole filtered table first, so the reader holds all rows in memory;
        /// repeated fields appear as DataTable values in their columns.
        /// </summary>
        public async override Task<IDataReader> GetDataReaderAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            DataTable data = await GetDataAsync(connectionString, query, criteria, auth, properties);

            return data.CreateDataReader();
        }

        /// <summary>
        /// Returns the flat schema only: with nestRepeats false, repeated fields become
        /// DataTable-typed columns of the root table and no child tables are built.
        /// </summary>
        public async override Task<DataTable> GetSchemaAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            List<DataTable> tables = await GetSchemaInternalAsync(connectionString, query, criteria, false, properties);
            return tables[0];
        }

        /// <summary>
        /// Flattens the schema into JsonField paths starting at "$" and converts them to tables.
        /// The returned list always has the root table at index 0, which is the index every caller
        /// reads.
        /// </summary>
        private async Task<List<DataTable>> GetSchemaInternalAsync(string connectionString, Query query, DataFilter criteria, bool nestRepeats, DatasourceProperties properties)
        {
            List<JsonField> fields = new List<JsonField>();
            try
            {
                SchemaParsing.ParseElement(string.Empty, await GetJsonSchemaAsync(connectionString, properties), fields, "$");
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve JSON fields", ex);
            }

            return ListToTable(fields, nestRepeats);
        }

        /// <summary>
        /// Same field list as the schema, minus every path ending in "[]". Repeated fields cannot
        /// be filter targets, so only scalar and nested-object columns are offered.
        /// </summary>
        public async override Task<DataTable> GetAvailableFilterFieldsAsync(string connectionString, Query query, Authentication auth, DatasourceProperties properties)
        {
            List<JsonField> fields = new List<JsonField>();
            try
            {
                SchemaParsing.ParseElement(string.Empty, await GetJsonSchemaAsync(connectionString, properties), fields, "$");
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve JSON parameters", ex);
            }

            fields = fields.Where(f => !f.Name.EndsWith("[]")).ToList();
            return ListToTable(fields, false)[0];
        }

        public override ObjectType[] ObjectTypes()
        {
            return new ObjectType[] { new ObjectType(new Guid(m_FileGuid), "File", false, true) };
        }

        /// <summary>
        /// Success means only that the schema could be loaded and parsed; the JSON data itself is
        /// not read. Failures are logged and propagated, so this never returns false.
        /// </summary>
        public async override Task<bool> TestConnectionAsync(string connectionString, Authentication auth, DatasourceProperties properties)
        {
            try
            {
                await GetJsonSchemaAsync(connectionString, properties);

                return true;
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw ex;
            }
        }

        /// <summary>
        /// There is nothing to list for this datasource, so the result is always an empty array.
        /// </summary>
        public override Task<string[]> ObjectListAsync(string connectionString, string prefixText, Guid objectType, Authentication auth, DatasourceProperties properties)
        {
            return Task.FromResult(new string[0]);
        }

        /// <summary>
        /// An inline schema in properties.Schema takes priority over the connection string.
        /// Otherwise the "schema" key must hold an absolute URI, which is downloaded.
        /// </summary>
        private async Task<JSchema> GetJsonSchemaAsync(string connectionString, DatasourceProperties properties)
        {
            if (!string.IsNullOrEmpty(properties.Schema))
            {
                return JSchema.Parse(properties.Schema);
            }

            DbConnectionStringBuilder cons = new DbConnectionStringBuilder();
            string schemaContent = null;
            cons.ConnectionString = connectionString;
            Uri schemaPath = new Uri(cons["schema"] as string);

            using (WebClient wc = new WebClient())
            {
                schemaContent = await wc.DownloadStringTaskAsync(schemaPath);
            }

            // BaseUri together with the URL resolver lets relative $ref references be resolved
            // against the schema's own location.
            return JSchema.Parse(schemaContent, new JSchemaReaderSettings { Resolver = new JSchemaUrlResolver(), BaseUri = schemaPath });
        }

        /// <summary>
        /// Relies on fields arriving depth-first, so that a repeated field's descendants
        /// immediately follow it and share its name as a prefix. For example, with nesting on,
        /// "$.a", "$.items[]", "$.items[].id", "$.b" give the root columns "$.a", "$.items[]"
        /// (typed DataTable) and "$.b", plus a table named "$.items[]" with column "$.items[].id".
        /// </summary>
        internal static List<DataTable> ListToTable(List<JsonField> fields, bool nestRepeats)
        {
            DataTable current = new DataTable();
            Stack<DataTable> hierarchy = new Stack<DataTable>();
            List<DataTable> dataTables = new List<DataTable>();

            // The root table's TableName is empty and every name starts with the empty string, so
            // the unwinding loop below stops at the root and never pops an empty stack.
            string currentPath = string.Empty;
            dataTables.Add(current);
            foreach (var field in fields)
            {
                // Leaving a repeated field's subtree: climb back to the nearest ancestor table
                // whose name is a prefix of this field.
                while (!field.Name.StartsWith(currentPath))
                {
                    current = hierarchy.Pop();
                    currentPath = current.TableName;
                }

                // Duplicate field names are skipped, so a path is added as a column only once per
                // table.
                if (!current.Columns.Contains(field.Name))
                {
                    if (field.IsRepeated)
                    {
                        // "$[]" stands for a top-level array whose elements are the root rows
                        // themselves, so it gets no column or child table, and its children land
                        // in the root table.
                        if (field.Name != "$[]")
                        {
                            current.Columns.Add(new DataColumn(field.Name, typeof(DataTable)));
                            if (nestRepeats)
                            {
                                // The template table is named after the field path; FillInfo finds
                                // it again by that exact name.
                                hierarchy.Push(current);
                                current = new DataTable(field.Name);
                                currentPath = current.TableName;
                                dataTables.Add(current);
                            }
                        }
                    }
                    else
                    {
                        current.Columns.Add(new DataColumn(field.Name, field.GetFieldType()));
                    }
                }
            }

            return dataTables;
        }

        public string SupportedFileTypes()
        {
            return ".json, .txt";
        }

        /// <summary>
        /// A top-level array gives one root row per element under the path "$[]"; anything else
        /// gives a single root row under "$". BeginLoadData/EndLoadData suspend notifications and
        /// constraint checks while the rows are added.
        /// </summary>
        internal void FillDataTable(JToken jData, List<DataTable> data)
        {
            var dataTable = data[0];
            dataTable.BeginLoadData();
            if (jData.Type == JTokenType.Array)
            {
                foreach (JToken item in jData.Children())
                {
                    var thisRow = dataTable.NewRow();
                    FillInfo(thisRow, "$[]", string.Empty, item, data);
                    dataTable.Rows.Add(thisRow);
                }
            }
            else
            {
                var thisRow = dataTable.NewRow();
                FillInfo(thisRow, "$", string.Empty, jData, data);
                dataTable.Rows.Add(thisRow);
            }
            dataTable.EndLoadData();
        }

        /// <summary>
        /// Builds the JSON path of the node, matching the column names produced by ListToTable, and
        /// writes its values into currentRow. Object properties recurse into the same row. Arrays
        /// fill a new child table, and scalars set a column.
        /// </summary>
        private void FillInfo(DataRow currentRow, string parentPath, string nodeKey, JToken node, List<DataTable> data)
        {
            string currentPath;
            // An empty key means an array element or the root, which keeps the parent's path; only
            // object properties add ".key".
            if (string.IsNullOrEmpty(nodeKey))
            {
                currentPath = parentPath;
            }
            else
            {
                currentPath = parentPath + "." + nodeKey;
            }

            if (node.Type == JTokenType.Object)
            {
                foreach (var child in (JObject)node)
                {
                    FillInfo(currentRow, currentPath, child.Key, child.Value, data);
                }
            }
            else if (node.Type == JTokenType.Array)
            {
                currentPath = currentPath += "[]";
                // An array is stored only when the row's table has a DataTable-typed column for
                // its path; otherwise the array and everything under it are ignored.
                if (currentRow.Table.Columns.Contains(currentPath) && currentRow.Table.Columns[currentPath].DataType == typeof(DataTable))
                {
                    // Array. Look for the corresponding subtable
                    DataTable subTable = data.FirstOrDefault(dt => dt.TableName == currentPath);
                    // The template exists only when the tables were built with nesting on; without
                    // one the array is skipped.
                    if (subTable != null)
                    {
                        // Clone copies the template's columns but no rows, so each parent row gets
                        // its own child table. For example, {"items":[{"id":1},{"id":2}]} gives
                        // the root row a table with two rows in "$.items[].id".
                        subTable = subTable.Clone();
                        currentRow[currentPath] = subTable;

                        foreach (JToken value in node.Children())
                        {
                            currentRow = subTable.NewRow();
                            FillInfo(currentRow, currentPath, string.Empty, value, data);

                            subTable.Rows.Add(currentRow);
                        }
                    }
                }
            }
            else
            {
                // Don't add the value directly. It may be a repeated field
                if (currentPath.EndsWith("[]", StringComparison.Ordinal))
                {
                    // A scalar directly inside an array, such as an element of [1,2], is written
                    // to the "<path>[].text()" column of its child row.
                    SetColumnValue(currentRow, currentPath + ".text()", node.Value<string>());
                }
                else SetColumnValue(currentRow, currentPath, node.Value<string>());
            }
        }

        /// <summary>
        /// Writes only when the table has the column, so values at paths the schema does not
        /// describe are silently dropped. String columns take the raw value. For any other type an
        /// empty value becomes DBNull.
        /// </summary>
        protected void SetColumnValue(DataRow currentRow, string columnName, string value)
        {
            if (currentRow.Table.Columns.Contains(columnName))
            {
                if (currentRow.Table.Columns[columnName].DataType == typeof(string))
                {
                    currentRow[columnName] = value;
                }
                else if (string.IsNullOrEmpty(value))
                {
                    currentRow[columnName] = DBNull.Value;
                }
                else if (currentRow.Table.Columns[columnName].DataType == typeof(decimal))
                {
                    // Convert.ToDecimal(string) does not accept exponent notation, so a value such
                    // as "1.5E3" goes through double and is stored as 1500.
                    if (value.IndexOf("E", StringComparison.OrdinalIgnoreCase) > -1)
                    {
                        //convert to double first to remove engineering notation
                        currentRow[columnName] = Convert.ToDecimal(Convert.ToDouble(value));
                    }
                    else currentRow[columnName] = Convert.ToDecimal(value);
                }
                else
                {
                    // Other column types receive the string as is, leaving the conversion to the
                    // column's type to DataRow.
                    currentRow[columnName] = value;
                }
            }
        }

        #region Data filtering

        /// <summary>
        /// Filter a data table with a criteria
        /// </summary>
        /// <param name="data">The data table to filter</param>
        /// <param name="criteria">The criteria to filter the data table</param>
        /// <remarks>
        /// <para>The data table itself will be changed</para>
        /// </remarks>
        public void ApplyCriteria(ref DataTable data, DataFilter criteria)
        {
            // A null criteria returns the table unchanged. Otherwise the caller's reference is
            // replaced by a new table from DataView.ToTable, while the original instance stays
            // unfiltered. An empty filter expression keeps all rows.
            string filter = string.Empty;
            try
            {
                if (criteria != null)
                {
                    //create a dataview to use the filter string
                    DataView dv = new DataView(data);

                    //build an expression for the filterstring
                    filter = ApplyCriteriaRecursive(data, criteria);

                    //Apply the filter and replace the data table
                    dv.RowFilter = filter;
                    data = dv.ToTable();
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Turns the filter tree into a DataColumn expression string. Clauses that cannot be
        /// expressed come back as an empty string and are skipped by their parent group, so a group
        /// whose children are all empty also yields an empty string.
        /// </summary>
        private string ApplyCriteriaRecursive(DataTable data, DataFilter criteria)
        {
            string filter = string.Empty;

            try
            {
                if (criteria.DataFilterType == ClauseType.AllOf || criteria.DataFilterType == ClauseType.AnyOf)
                {
                    string subfilter = string.Empty;
                    string result = null;

                    //for each child item
                    foreach (DataFilter child in criteria.SubFilters)
                    {
                        result = ApplyCriteriaRecursive(data, child); // recusive part

                        //add this filter to the result of the child including a bracket
                        if (!string.IsNullOrEmpty(result))
                        {
                            if (criteria.DataFilterType == ClauseType.AllOf)
                            {
                                subfilter += result + " AND ";
                            }
                            else
                            {
                                // " OR " is padded to five characters like " AND " so the single
                                // Substring below trims either trailing separator. For example,
                                // AllOf over "(x)" and "(y)" becomes "((x) AND (y))".
                                subfilter += result + "  OR ";
                            }
                        }
                    }

                    //trim the final and or or
                    if (subfilter.Length > 0)
                    {
                        filter = "(" + subfilter.Substring(0, subfilter.Length - 5) + ")";
                    }
                }
                else if (criteria.DataFilterType == ClauseType.Comparison)
                {
                    // A comparison is dropped when the value is null or the table has no such
                    // column, which includes any repeated field's inner paths.
                    if (criteria.FieldValue != null && data.Columns.Contains(criteria.FieldName))
                    {
                        // A value containing "%" is treated as a ready-made LIKE pattern whatever
                        // the CompareType, and only its quotes are escaped.
                        if (criteria.FieldValue.ToString().IndexOf(m_WildcardSign) > -1)
                        {
                            //use the value in 'like xxxx'
                            filter = EscapeFieldName(criteria.FieldName) + " like " + m_QuoteSign + EscapeText(criteria.FieldValue) + m_QuoteSign;
                        }
                        else
                        {
                            bool fieldBefore = false;
                            //determine the correct 'sign' value for the criteria
                            string filterSign = GetComparisonTypeSignVal(criteria, out fieldBefore);
                            if (fieldBefore)
                            {
                                filter = "(" + EscapeFieldName(criteria.FieldName) + filterSign + ")";
                            }
                            else
                            {
                                // For the ContainedIn forms the stored value is the haystack, e.g.
                                // "'abc' like '%'+[f]+'%'", which matches rows whose field text
                                // occurs inside the value.
                                filter = filterSign + "'%'+" + EscapeFieldName(criteria.FieldName) + "+'%'";
                            }
                        }
                    }
                }
            }
            catch
            {
                throw;
            }

            return filter;
        }

        /// <summary>
        /// Returns the operator and quoted value to place after the field, or before it when
        /// fieldBeforeClause is set to false. Values that IsDate accepts are widened to whole days,
        /// using the invariant "yyyy-MM-dd HH:mm:ss" format. For day D, greater-than becomes "&gt;=
        /// D+1 00:00:00", less-or-equal becomes "&lt; D+1", not-equal becomes "&lt; D OR [f] &gt;=
        /// D+1", and the default becomes "&gt;= D AND [f] &lt; D+1".
        /// </summary>
        private string GetComparisonTypeSignVal(DataFilter multiAnswer, out bool fieldBeforeClause)
        {
            fieldBeforeClause = true;
            switch (multiAnswer.CompareType)
            {
                case ComparisonType.BeginsWith:
                    return " like " + m_QuoteSign + EscapeText(multiAnswer.FieldValue) + m_WildcardSign + m_QuoteSign;
                case ComparisonType.Contains:
                    return " like " + m_QuoteSign + m_WildcardSign + EscapeText(multiAnswer.FieldValue) + m_WildcardSign + m_QuoteSign;
                case ComparisonType.NotContain:
                    return " not like " + m_QuoteSign + m_WildcardSign + EscapeText(multiAnswer.FieldValue) + m_WildcardSign + m_QuoteSign;
                case ComparisonType.EndsWith:
                    return " like " + m_QuoteSign + m_WildcardSign + EscapeText(multiAnswer.FieldValue) + m_QuoteSign;
                case ComparisonType.GreaterThan:
                    if (Microsoft.VisualBasic.Information.IsDate(multiAnswer.FieldValue))
                    {
                        //if the value is a date, then return the criteria with a time included
                        return " >= " + m_QuoteSign + EscapeText(Convert.ToDateTime(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) + m_QuoteSign;
                    }
                    else
                    {
                        return " > " + m_QuoteSign + EscapeText(multiAnswer.FieldValue) + m_QuoteSign;
                    }
                // GreaterThanOrEquals and LessThan get no day widening; date values are compared
                // as the quoted text given.
                case ComparisonType.GreaterThanOrEquals:
                    return " >= " + m_QuoteSign + EscapeText(multiAnswer.FieldValue) + m_QuoteSign;
                case ComparisonType.LessThan:
                    return " < " + m_QuoteSign + EscapeText(multiAnswer.FieldValue) + m_QuoteSign;
                case ComparisonType.LessThanOrEquals:
                    if (Microsoft.VisualBasic.Information.IsDate(multiAnswer.FieldValue))
                    {
                        return " < " + m_QuoteSign + EscapeText(Convert.ToDateTime(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) + m_QuoteSign;
                    }
                    else
                    {
                        return " <= " + m_QuoteSign + EscapeText(multiAnswer.FieldValue) + m_QuoteSign;
                    }
                case ComparisonType.NotEqualTo:
                    if (Microsoft.VisualBasic.Information.IsDate(multiAnswer.FieldValue))
                    {
                        // The caller has already placed the field name before this sign and wraps
                        // the result in brackets, so the OR stays grouped inside "([f] < ... OR
                        // [f] >= ...)".
                        return " < " + m_QuoteSign + EscapeText(Convert.ToDateTime(multiAnswer.FieldValue).Date.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) + m_QuoteSign + " OR " + EscapeFieldName(multiAnswer.FieldName) + " >= "
                                            + m_QuoteSign + EscapeText(Convert.ToDateTime(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) + m_QuoteSign;
                    }
                    else
                    {
                        return " <> " + m_QuoteSign + EscapeText(multiAnswer.FieldValue) + m_QuoteSign;
                    }
                case ComparisonType.ContainedIn:
                    fieldBeforeClause = false;
                    return m_QuoteSign + EscapeText(multiAnswer.FieldValue) + m_QuoteSign + " like ";
                case ComparisonType.NotContainedIn:
                    fieldBeforeClause = false;
                    return m_QuoteSign + EscapeText(multiAnswer.FieldValue) + m_QuoteSign + " not like ";
                // Equality and every other unlisted comparison type fall through to here.
                default:
                    if (Microsoft.VisualBasic.Information.IsDate(multiAnswer.FieldValue))
                    {
                        return " >= " + m_QuoteSign + EscapeText(Convert.ToDateTime(multiAnswer.FieldValue).Date.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) + m_QuoteSign + " AND " + EscapeFieldName(multiAnswer.FieldName) + " < "
                                            + m_QuoteSign + EscapeText(Convert.ToDateTime(multiAnswer.FieldValue).Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)) + m_QuoteSign;
                    }
                    else
                    {
                        return " = " + m_QuoteSign + EscapeText(multiAnswer.FieldValue) + m_QuoteSign;
                    }
            }
        }

        /// <summary>
        /// Wraps the column name in brackets for the expression syntax, escaping backslash and
        /// closing bracket with a backslash, e.g. "a]b" becomes "[a\]b]".
        /// </summary>
        private static string EscapeFieldName(string value)
        {
            return "[" + value.Replace("\\", "\\\\").Replace("]", "\\]") + "]";
        }

        /// <summary>
        /// Doubles single quotes so the value stays inside its literal, e.g. O'Hara becomes
        /// O''Hara; LIKE wildcards in the value are left untouched.
        /// </summary>
        private string EscapeText(string value)
        {
            return value.Replace(m_QuoteSign, m_QuoteSign + m_QuoteSign);
        }

        #endregion

        /// <summary>
        /// The empty list means no authentication mode is offered for this datasource.
        /// </summary>
        public override List<AuthenticationMode> SupportedAuthenticationModes()
        {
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

        /// <summary>
        /// Fixed identity under which this connector is registered, named "JSON".
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("4D817D52-292B-4780-8D77-407627645B39"),
            Name = "JSON"
        };
    }
}

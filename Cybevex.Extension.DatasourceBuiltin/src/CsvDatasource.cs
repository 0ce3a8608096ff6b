/*
 * Reads delimited or fixed-width text into a DataTable whose columns are all strings. The text
 * comes either from a file named by the connection string's csv key or from a string passed in.
 * Column names come from GetCsvSchema, taken from the file's header record or from the
 * comma-separated fields key. FillDataTable then loads the parsed rows, honouring the header and
 * any skipped leading and trailing rows, and ApplyCriteria narrows them by turning a DataFilter
 * tree into a DataView row-filter expression. The data-loading methods build the schema first,
 * then call SetParserOptions, because both read the same connection-string keys (hdr, delimiter,
 * widths, ignorequotes, skipheaderrows, skipfooterrows).
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Cybevex.Extension;
using Cybevex.Extension.Datasource;
using Cybevex.Model;
using Cybevex.QAWizard;
using Microsoft.VisualBasic.FileIO;

namespace Cybevex.Extension.DatasourceBuiltin
{
    /// <summary>
    /// Connector for CSV and fixed-width text; it also implements IQueryProvidedData, so callers
    /// can hand it text already in memory instead of a file path.
    /// </summary>
    public class CsvDatasource : DatasourceConnector, IQueryProvidedData
    {
        /// <summary>
        /// Single quote that delimits literals in DataView filter expressions; EscapeText doubles
        /// it inside values.
        /// </summary>
        private const string m_QuoteSign = "'";
        /// <summary>
        /// A comparison value containing this sign is treated as a LIKE pattern, whatever its
        /// comparison type.
        /// </summary>
        private const string m_WildcardSign = "%";
        /// <summary>
        /// Parses the given text instead of opening a file, but the column list still comes from
        /// the connection string. With hdr set and no fields key, the header is therefore read from
        /// the file named by csv.
        /// </summary>
        public async Task<System.Data.DataTable> QueryDataAsync(string connectionString, string data, Query query,
            DataFilter criteria, DatasourceProperties properties)
        {
            DataTable foundData = null;
            bool hasHeaderRow = false;
            int skipHeaderRows = 0;
            int skipFooterRows = 0;

            try
            {
                // The string's UTF-8 bytes are parsed through a memory stream.
                TextFieldParser sourceFile = new TextFieldParser(new MemoryStream(Encoding.UTF8.GetBytes(data)));
                // The schema must exist before filling, since FillDataTable writes fields by
                // column position into rows of this table.
                foundData = await GetSchemaAsync(connectionString, query, criteria, null, properties);
                SetParserOptions(sourceFile, connectionString,
                    ref hasHeaderRow, ref skipHeaderRows, ref skipFooterRows);


                FillDataTable(sourceFile, foundData, hasHeaderRow, skipHeaderRows, skipFooterRows);

                // ApplyCriteria may replace foundData with a new filtered table, hence the ref.
                ApplyCriteria(ref foundData, criteria);
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                // Any failure, including a malformed line thrown by FillDataTable, reaches the
                // caller as DatasourceException, with the original as inner exception.
                throw new DatasourceException("Error querying CSV", ex);
            }

            return foundData;
        }

        /// <summary>
        /// Reads the file whose path is the csv key of the connection string, builds its columns,
        /// loads the rows and applies the filter.
        /// </summary>
        public override async Task<System.Data.DataTable> GetDataAsync(string connectionString, Query query,
            DataFilter criteria, Authentication auth,
            DatasourceProperties properties)
        {
            var sourceFile = default(TextFieldParser);
            DataTable foundData = null;
            var connectionStringBuilder = new DbConnectionStringBuilder();
            bool hasHeaderRow = false;
            int skipHeaderRows = 0;
            int skipFooterRows = 0;

            connectionStringBuilder.ConnectionString = connectionString;
            try
            {
                sourceFile = new TextFieldParser(connectionStringBuilder["csv"].ToString());

                foundData = await GetSchemaAsync(connectionString, query, criteria, auth, properties);
                SetParserOptions(sourceFile, connectionString,
                    ref hasHeaderRow, ref skipHeaderRows, ref skipFooterRows);


                FillDataTable(sourceFile, foundData, hasHeaderRow, skipHeaderRows, skipFooterRows);

                ApplyCriteria(ref foundData, criteria);
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Error querying CSV", ex);
            }
            finally
            {
                // The parser is closed whether filling succeeded or threw, releasing the file.
                if (sourceFile != null)
                {
                    sourceFile.Close();
                    sourceFile.Dispose();
                }
            }
            return foundData;
        }

        /// <summary>
        /// Loads the whole filtered table into memory first, then hands out a reader over it.
        /// </summary>
        public override async Task<IDataReader> GetDataReaderAsync(string connectionString, Query query,
            DataFilter criteria, Authentication auth,
            DatasourceProperties properties)
        {
            var data = await GetDataAsync(connectionString, query, criteria, auth, properties);

            return data.CreateDataReader();
        }

        /// <summary>
        /// Returns an empty table with one string column per field name; no data rows are read, and
        /// the names depend only on the connection string and the file header.
        /// </summary>
        public override Task<DataTable> GetSchemaAsync(string connectionString, Query query, DataFilter criteria,
            Authentication auth, DatasourceProperties properties)
        {
            var availableFields = new List<string>();
            try
            {
                GetCsvSchema(connectionString, availableFields);
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve CSV fields", ex);
            }

            return Task.FromResult(ListToTable(availableFields));
        }

        /// <summary>
        /// Filter fields are the same column names as the schema, returned as an empty table.
        /// </summary>
        public override Task<DataTable> GetAvailableFilterFieldsAsync(string connectionString, Query query,
            Authentication auth, DatasourceProperties properties)
        {
            var availableFields = new List<string>();
            try
            {
                GetCsvSchema(connectionString, availableFields);
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve CSV parameters", ex);
            }

            return Task.FromResult(ListToTable(availableFields));
        }


        /// <summary>
        /// Returns the first record of data as comma-joined fields. The parser options apply, but
        /// skipped header rows are not passed over here. Example: "a;b\n1;2" with delimiter=; gives
        /// "a,b".
        /// </summary>
        public string GetFieldsCsv(string connectionString, string data)
        {
            int skipHeaderRows = 0;
            int skipFooterRows = 0;
            bool hasHeaderRow = true;

            using (var reader = new StringReader(data))
            using (TextFieldParser csvData = new TextFieldParser(reader))
            {
                SetParserOptions(csvData, connectionString,
                    ref hasHeaderRow, ref skipHeaderRows, ref skipFooterRows);
                return string.Join(",", csvData.ReadFields());
            }
        }

        /// <summary>
        /// Fills availableFields with column names. With hdr set to 1 or yes, no fields key and a
        /// csv key, the names are read from the file: skipheaderrows lines are passed over with
        /// ReadLine, and the next record is the header. Otherwise the fields key is split on
        /// commas, so a fields key wins over the file header.
        /// </summary>
        private void GetCsvSchema(string connectionString, List<string> availableFields)
        {
            var connStr = new System.Data.Common.DbConnectionStringBuilder();
            TextFieldParser csvData = null;
            string fields = null;
            int skipHeaderRows = 0;
            int skipFooterRows = 0;

            connStr.ConnectionString = connectionString;

            if (connStr.ContainsKey("hdr"))
            {
                if (connStr["hdr"].ToString() == "1" || connStr["hdr"].ToString().Equals("yes", StringComparison.OrdinalIgnoreCase))
                {
                    if (!connStr.ContainsKey("fields") && connStr.ContainsKey("csv"))
                    {
                        //Read the first row
                        try
                        {
                            bool hasHeaderRow = true;
                            csvData = new TextFieldParser(connStr["csv"].ToString());
                            SetParserOptions(csvData, connectionString,
                                                    ref hasHeaderRow, ref skipHeaderRows, ref skipFooterRows);

                            for(int i = 0; i <= skipHeaderRows - 1; i++)
                            {
                                csvData.ReadLine();
                            }
                            availableFields.AddRange(csvData.ReadFields());
                            // Returning here leaves the fields key unread; finally still disposes
                            // the parser.
                            return;

                        }
                        catch (Exception ex)
                        {
                            throw ex;
                        }
                        finally
                        {
                            if (csvData != null)
                            {
                                csvData.Dispose();
                            }
                        }
                    }
                }
            }

            fields = connStr["fields"] as string;
            if (fields != null)
            {
                // Names are split on commas only, without trimming, so "a, b" gives "a" and " b".
                availableFields.AddRange(Microsoft.VisualBasic.Strings.Split(fields, ",", -1, Microsoft.VisualBasic.CompareMethod.Binary));
            }
        }

        /// <summary>
        /// True when the first record of data after the skipped lines has exactly as many fields as
        /// the schema has columns; empty data gives false. Example: schema a,b,c and first record
        /// 1,2 give false.
        /// </summary>
        public bool SchemaMatches(string connectionString, string data, string dataObject,
            DatasourceProperties properties)
        {
            var availableFields = new List<string>();
            bool hasHeaderRow = false;
            int skipHeaderRows = 0;
            int skipFooterRows = 0;

            try
            {
                var csvData = new TextFieldParser(new MemoryStream(Encoding.UTF8.GetBytes(data)));

                // The schema comes from the connection string, while the tested record comes from
                // data.
                GetCsvSchema(connectionString, availableFields);
                SetParserOptions(csvData, connectionString,
                                        ref hasHeaderRow, ref skipHeaderRows, ref skipFooterRows);

                //Test the first row
                if (!csvData.EndOfData)
                {
                    // Lines are skipped as in GetCsvSchema, so the record compared sits where the
                    // header was read.
                    for (var i = 0; i <= skipHeaderRows - 1; i++)
                    {
                        csvData.ReadLine();
                    }
                    return csvData.ReadFields().Length == availableFields.Count;
                }
                else
                    return false;
            }
            catch (Exception ex)
            {
                throw new DatasourceException("Error querying CSV", ex);
            }
        }

        /// <summary>
        /// Creates an empty table with a string column per name. Duplicates get a numeric suffix
        /// from one counter shared across the whole list: A,B,A,A gives A,B,A1,A2, while A,A,B,B
        /// gives A,A1,B,B2.
        /// </summary>
        private DataTable ListToTable(List<string> fields)
        {
            DataTable dt = new DataTable();
            int count = 0;
            foreach (string field in fields)
            {
                if (dt.Columns.Contains(field))
                {
                    var colName = default(string);

                    do
                    {
                        count++;
                        colName = field + count.ToString();
                    } while (dt.Columns.Contains(colName));
                    dt.Columns.Add(new DataColumn(colName, typeof(string)));
                }
                else
                {
                    dt.Columns.Add(new DataColumn(field, typeof(string)));
                }
            }
            return dt;
        }

        /// <summary>
        /// Reads every record into data. rowCount numbers records from 0: records below
        /// skipHeaderRows are dropped, the one at skipHeaderRows is dropped only when hasHeaderRow
        /// is set, and all later ones are loaded. Example: skipHeaderRows 2 loads from record 3 on
        /// with a header, and from record 2 on without one.
        /// </summary>
        private void FillDataTable(TextFieldParser csvData, DataTable data, bool hasHeaderRow,
            int skipHeaderRows, int skipFooterRows)
        {
            int rowCount = 0;
            List<MalformedLineException> malformedLines = new List<MalformedLineException>();

            // BeginLoadData suspends notifications, index maintenance and constraints while rows
            // are added; EndLoadData restores them.
            data.BeginLoadData();
            while (!csvData.EndOfData)
            {
                string[] currentRow = null;
                try
                {
                    //Read current line fields, pointer moves to the next line.
                    currentRow = csvData.ReadFields();
                    if ((rowCount == skipHeaderRows && !hasHeaderRow)
                        || rowCount > skipHeaderRows)
                    {
                        DataRow dr = data.NewRow();
                        // Fields are copied by position, so the schema's column order must match
                        // the file's. A record shorter than the schema leaves the remaining
                        // columns DBNull. A longer one makes the indexer throw an exception that
                        // is not a MalformedLineException, which ends the load.
                        for (int f = 0; f < currentRow.Length; f++)
                        {
                            dr[f] = currentRow[f];
                        }
                        data.Rows.Add(dr);
                    }
                }
                catch (MalformedLineException ex)
                {
                    // Parse errors in skipped leading lines are ignored. Later ones are collected
                    // so loading carries on, and they are thrown only after footer rows have had a
                    // chance to absorb them.
                    if (rowCount >= skipHeaderRows)
                        malformedLines.Add(ex);
                }
                // rowCount also rises for malformed lines, keeping it equal to the number of
                // records attempted.
                rowCount += 1;
            }
            data.EndLoadData();

            // Footer rows are removed from the end of the loaded table after reading, because
            // TextFieldParser cannot tell in advance how many lines remain. A malformed footer
            // line was never added, so only its error is dropped; a footer line that was not
            // loaded as a row removes nothing.
            for (int s = 0; s <= skipFooterRows - 1; s++)
            {
                // For s = 0 this looks for an error reported on line rowCount, the last record
                // read, then on the line before it, and so on.
                var exceptionFooter = malformedLines.Where(x => x.LineNumber == rowCount - s).FirstOrDefault();
                if (exceptionFooter != null)
                {
                    malformedLines.Remove(exceptionFooter);
                }
                else if (data.Rows.Count > 0)
                {
                    data.Rows.RemoveAt(data.Rows.Count - 1);
                }
            }
            // Only the first remaining error is thrown, so the caller gets no table at all.
            if (malformedLines.Count > 0)
            {
                throw malformedLines.First();
            }
        }


        /// <summary>
        /// Offers a single object type named File.
        /// </summary>
        public override ObjectType[] ObjectTypes()
        {
            var objectTypes = new ObjectType[] { new ObjectType(new Guid("BDE56208-AE96-495B-8D91-7F882FAF4679"), "File", false, true, false) };
            return objectTypes;
        }

        /// <summary>
        /// Succeeds only when the connection string yields at least one column name. If it also has
        /// a csv= entry with a non-empty path, that file must exist, or a DatasourceException is
        /// thrown, logged and rethrown.
        /// </summary>
        public override Task<bool> TestConnectionAsync(string connectionString, Authentication auth,
            DatasourceProperties properties)
        {
            var availableFields = new List<string>();
            bool result = false;
            try
            {
                //Get the Available fields, this will test some valid csv parameters
                GetCsvSchema(connectionString, availableFields);
                result = availableFields.Count > 0;

                //Test that the file exists
                if (result && connectionString.IndexOf("csv=", StringComparison.OrdinalIgnoreCase) > -1)
                {

                    var connectionStringBuilder = new DbConnectionStringBuilder();
                    string filePath = null;
                    connectionStringBuilder.ConnectionString = connectionString;
                    filePath = connectionStringBuilder["csv"].ToString();
                    if (!string.IsNullOrEmpty(filePath))
                    {
                        result = File.Exists(filePath);
                        if (!result) throw new DatasourceException("Could not find file '" + filePath + "'");
                    }
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw ex;
            }

            return Task.FromResult(result);
        }

        /// <summary>
        /// The connector lists no objects, so prefixText and objectType have no effect.
        /// </summary>
        public override Task<string[]> ObjectListAsync(string connectionString, string prefixText, Guid objectType,
            Authentication auth, DatasourceProperties properties)
        {
            return Task.FromResult(new string[0]);
        }

        /// <summary>
        /// Replaces data with a new table holding only the rows that match the built expression,
        /// leaving the original table unchanged. Example: a filter producing [Name] like 'A%' keeps
        /// the rows whose Name starts with A.
        /// </summary>
        public void ApplyCriteria(ref DataTable data, DataFilter criteria)
        {
            var where = "";
            try
            {
                // With no criteria the table is returned unchanged; a filter error reaches the
                // caller.
                if (criteria != null)
                {
                    var foundRows = new DataView(data);
                    where = ApplyCriteriaRecursive(criteria);
                    // An empty expression, as produced when every sub-filter drops out, sets no
                    // filter and keeps all rows.
                    foundRows.RowFilter = where;
                    data = foundRows.ToTable();
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Builds a DataColumn expression from the filter tree. AllOf and AnyOf join their
        /// children's non-empty clauses with AND or OR inside parentheses, and a comparison becomes
        /// one clause on its field. A comparison with a null value, an empty group or any exception
        /// yields an empty string, so that node drops out of its parent.
        /// </summary>
        private string ApplyCriteriaRecursive(DataFilter criteria)
        {
            var where = "";
            try
            {
                if (criteria.DataFilterType == ClauseType.AllOf | criteria.DataFilterType == ClauseType.AnyOf)
                {
                    var currentWhere = "";
                    string newWhere = null;
                    foreach (var subFilter in criteria.SubFilters)
                    {
                        newWhere = ApplyCriteriaRecursive(subFilter);
                        if (!string.IsNullOrEmpty(newWhere))
                        {
                            if (criteria.DataFilterType == ClauseType.AllOf)
                            {
                                currentWhere += newWhere + " AND ";
                            }
                            else
                            {
                                // The two spaces before OR keep both separators five characters
                                // long, so the single Substring call below strips the trailing one
                                // from either.
                                currentWhere += newWhere + "  OR ";
                            }
                        }
                    }

                    // Example: children "[A] = '1'" and "[B] = '2'" under AllOf give "([A] = '1'
                    // AND [B] = '2')".
                    if (currentWhere.Length > 0)
                    {
                        where = "(" + currentWhere.Substring(0, currentWhere.Length - 5) + ")";
                    }
                }
                else if (criteria.DataFilterType == ClauseType.Comparison &&
                         criteria.FieldValue != null)
                {
                    // Example: value ab% on field Name gives [Name] like 'ab%', whatever the
                    // comparison type.
                    if (criteria.FieldValue.ToString().IndexOf(m_WildcardSign) > -1)
                    {
                        where = "[" + criteria.FieldName + "] like '" + EscapeText(criteria.FieldValue) + "'";
                    }
                    else
                    {
                        bool fieldBeforeClause = false;
                        var clauseVal = GetComparisonTypeSignVal(criteria, out fieldBeforeClause);
                        // This is the reversed form for ContainedIn and NotContainedIn: the value
                        // is the tested text and the field becomes the pattern. Example: value abc
                        // and field Code give 'abc' like '%'+[Code]+'%', true when Code occurs
                        // inside abc.
                        if (fieldBeforeClause)
                        {
                            where = "[" + criteria.FieldName + "]" + clauseVal;
                        }
                        else
                        {
                            where = clauseVal + "'%'+[" + criteria.FieldName + "]+'%'";
                        }
                    }
                }
            }
            catch
            {
            }
            return where;
        }

        /// <summary>
        /// Returns the operator and quoted value to append after the field name. fieldBeforeClause
        /// is false only for the two contained-in cases, whose text goes before the field instead.
        /// Any other comparison type falls to =. Comparisons are between strings, since every
        /// column is a string, so '10' &lt; '9' holds.
        /// </summary>
        private string GetComparisonTypeSignVal(DataFilter multiAnswer, out bool fieldBeforeClause)
        {
            fieldBeforeClause = true;
            switch (multiAnswer.CompareType)
            {
                case ComparisonType.BeginsWith:
                    return " like '" + EscapeText(multiAnswer.FieldValue) + "%'";
                case ComparisonType.Contains:
                    return " like '%" + EscapeText(multiAnswer.FieldValue) + "%'";
                case ComparisonType.NotContain:
                    return " not like '%" + EscapeText(multiAnswer.FieldValue) + "%'";
                case ComparisonType.EndsWith:
                    return " like '%" + EscapeText(multiAnswer.FieldValue) + "'";
                case ComparisonType.GreaterThan:
                    return " > '" + EscapeText(multiAnswer.FieldValue) + "'";
                case ComparisonType.GreaterThanOrEquals:
                    return " >= '" + EscapeText(multiAnswer.FieldValue) + "'";
                case ComparisonType.LessThan:
                    return " < '" + EscapeText(multiAnswer.FieldValue) + "'";
                case ComparisonType.LessThanOrEquals:
                    return " <= '" + EscapeText(multiAnswer.FieldValue) + "'";
                case ComparisonType.NotEqualTo:
                    return " <> '" + EscapeText(multiAnswer.FieldValue) + "'";
                case ComparisonType.ContainedIn:
                    fieldBeforeClause = false;
                    return "'" + EscapeText(multiAnswer.FieldValue) + "' like ";
                case ComparisonType.NotContainedIn:
                    fieldBeforeClause = false;
                    return "'" + EscapeText(multiAnswer.FieldValue) + "' not like ";
                default:
                    return " = '" + EscapeText(multiAnswer.FieldValue) + "'";
            }
        }

        /// <summary>
        /// Doubles single quotes so a value stays one literal: O'Brien becomes O''Brien.
        /// </summary>
        private string EscapeText(string value)
        {
            return value.Replace(m_QuoteSign, m_QuoteSign + m_QuoteSign);
        }

        /// <summary>
        /// Applies parser settings from the connection string. The defaults are comma-delimited
        /// with quoted fields and no skipped rows. widths switches to fixed-width columns,
        /// delimiter replaces the comma, and ignorequotes set to 1 or yes turns off quote handling.
        /// hasHeaderRow is only ever set to true, so the caller's initial value stands when hdr is
        /// absent or is neither 1 nor yes.
        /// </summary>
        private void SetParserOptions(TextFieldParser sourceFile, string connectionString,
            ref bool hasHeaderRow, ref int skipHeaderRows, ref int skipFooterRows)
        {
            var connStr = new System.Data.Common.DbConnectionStringBuilder();
            connStr.ConnectionString = connectionString;

            sourceFile.TextFieldType = FieldType.Delimited;
            sourceFile.SetDelimiters(",");
            sourceFile.HasFieldsEnclosedInQuotes = true;
            // The counts are reset here so only the connection string decides them, not values the
            // caller passed in.
            skipHeaderRows = 0;
            skipFooterRows = 0;
            
            //gets the width's of the fiels from the appropriate named parameters
            if (connStr.ContainsKey("widths"))
            {
                // Example: widths=5,10,3 splits each record into fields of 5, 10 and 3 characters.
                // Convert.ToInt32 throws FormatException on a non-numeric width.
                var widthsList = Microsoft.VisualBasic.Strings.Split(connStr["widths"] as string, ",", -1, Microsoft.VisualBasic.CompareMethod.Binary);
                int[] widths = new int[widthsList.Length];
                for (int i = 0; i <= widthsList.Length - 1; i++)
                {
                    widths[i] = Convert.ToInt32(widthsList[i]);
                }

                sourceFile.TextFieldType = FieldType.FixedWidth;
                sourceFile.SetFieldWidths(widths);
            }

            if (connStr.ContainsKey("delimiter"))
            {
                sourceFile.SetDelimiters(connStr["delimiter"].ToString());
            }

            if (connStr.ContainsKey("hdr"))
            {
                if (connStr["hdr"].ToString() == "1" || connStr["hdr"].ToString().Equals("yes", StringComparison.OrdinalIgnoreCase))
                    hasHeaderRow = true;
            }

            if (connStr.ContainsKey("ignorequotes"))
            {
                if (connStr["ignorequotes"].ToString() == "1" || connStr["ignorequotes"].ToString().Equals("yes", StringComparison.OrdinalIgnoreCase))
                    sourceFile.HasFieldsEnclosedInQuotes = false;
            }

            if (connStr.ContainsKey("skipheaderrows"))
            {
                // A non-numeric value leaves the count at 0 rather than failing.
                if (Microsoft.VisualBasic.Information.IsNumeric(connStr["skipheaderrows"]))
                    skipHeaderRows = int.Parse(connStr["skipheaderrows"] as string);
            }
            if (connStr.ContainsKey("skipfooterrows"))
            {
                if (Microsoft.VisualBasic.Information.IsNumeric(connStr["skipfooterrows"]))
                    skipFooterRows = int.Parse(connStr["skipfooterrows"] as string);
            }
        }

        /// <summary>
        /// File extensions this connector reads, returned as one comma-separated string.
        /// </summary>
        public string SupportedFileTypes()
        {
            return ".csv, .txt";
        }

        /// <summary>
        /// An empty list: no authentication modes are offered.
        /// </summary>
        public override List<AuthenticationMode> SupportedAuthenticationModes()
        {
            return new List<AuthenticationMode>();
        }

        public override bool AllowDefaultData()
        {
            return true;
        }

        public override bool AllowSchema()
        {
            return false;
        }

        /// <summary>
        /// Fixed identifier and display name under which the connector is known.
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("73F09608-C90B-456D-BC4A-0429346DD501"),
            Name = "CSV"
        };
    }
}

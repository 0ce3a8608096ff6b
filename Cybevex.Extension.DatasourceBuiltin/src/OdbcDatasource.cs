/*
 * Reads column schemas and rows from an ODBC source by building a "SELECT * FROM" statement for
 * one table or view. It appends a WHERE clause translated from a DataFilter tree and runs the
 * statement over an OdbcConnection. Each read method works in the same order: quote the table
 * name, build the filter text, merge any username and password into the connection string, open
 * the connection, then fill or execute. Filter text is built recursively: group nodes join their
 * children with AND or OR, and comparison nodes pick an operator and quoting from how the value
 * parses. SQL Server drivers are detected from the driver text in the connection string and get
 * stricter identifier quoting.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Odbc;
using System.Globalization;
using System.Threading;
using System.Threading.Tasks;
using Cybevex.Extension.Datasource;
using Cybevex.Model;
using Cybevex.QAWizard;
using Microsoft.VisualBasic;

namespace Cybevex.Extension.DatasourceBuiltin
{
    /// <summary>
    /// Holds no per-call state in fields: every call receives the connection string, filter and
    /// credentials as arguments.
    /// </summary>
    public class OdbcDatasource : DatasourceConnector
    {
        /// <summary>
        /// A plain text filter value containing this character becomes a raw LIKE pattern using the
        /// caller's own wildcards, and its CompareType is ignored.
        /// </summary>
        private const string m_WildcardSign = "%";

        /// <summary>
        /// Returns column metadata only: FillSchema with SchemaType.Source reads column names,
        /// types and keys without loading rows. Credentials are merged inside the first try here,
        /// so a malformed connection string is reported as "Invalid connection string". In the
        /// other read methods the same failure is not wrapped.
        /// </summary>
        public override async Task<DataTable> GetSchemaAsync(string connectionString, Query query, DataFilter criteria,
            Authentication auth, DatasourceProperties properties)
        {
            DataTable data = new DataTable();
            // Example: DataObjectQuery "dbo.Orders" with a "{SQL Server}" driver gives "SELECT *
            // FROM [dbo].[Orders]", and other drivers get the name unchanged.
            string sql = "SELECT * FROM " + FixTableName(query.DataObjectQuery, connectionString);

            // apply filter if specified.
            ApplyWhereClause(ref sql, criteria, connectionString);

            // Create/Open the connection
            OdbcConnection conn;
            try
            {
                ReplaceCredentials(ref connectionString, auth);
                conn = new OdbcConnection(connectionString);
            }
            catch (Exception ex)
            {
                throw new DatasourceException("Invalid connection string", ex);
            }

            try
            {
                // A failed open leaves nothing to close, so this catch only wraps the error.
                await conn.OpenAsync();
            }
            catch (Exception ex)
            {
                throw new DatasourceException("Unable to open connection to data source", ex);
            }

            try
            {
                // get the data
                OdbcDataAdapter adapter = new OdbcDataAdapter(new OdbcCommand(sql, conn) { CommandTimeout = 60 });
                adapter.FillSchema(data, SchemaType.Source);
                // No using block wraps the connection, so closing it explicitly on both the
                // success and failure paths is what releases it.
                conn.Close();

                return data;
            }
            catch (Exception ex)
            {
                conn.Close();
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve data source fields", ex);
            }
        }

        /// <summary>
        /// Same sequence as GetSchemaAsync, but Fill loads every matching row into memory at once.
        /// </summary>
        public override async Task<DataTable> GetDataAsync(string connectionString, Query query, DataFilter criteria,
            Authentication auth, DatasourceProperties properties)
        {
            DataTable data = new DataTable();
            string sql = "SELECT * FROM " + FixTableName(query.DataObjectQuery, connectionString);

            // apply filter if specified.
            ApplyWhereClause(ref sql, criteria, connectionString);

            // Create/Open the connection
            ReplaceCredentials(ref connectionString, auth);
            OdbcConnection conn = new OdbcConnection(connectionString);
            try
            {
                await conn.OpenAsync();
            }
            catch (Exception ex)
            {
                throw new DatasourceException("Unable to open connection to data source", ex);
            }

            try
            {
                // get the data
                OdbcDataAdapter adapter = new OdbcDataAdapter(new OdbcCommand(sql, conn) { CommandTimeout = 60 });
                // The adapter leaves an already-open connection open after Fill, which is why
                // Close follows.
                adapter.Fill(data);
                conn.Close();

                return data;
            }
            catch (Exception ex)
            {
                conn.Close();
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve query data source", ex);
            }
        }

        /// <summary>
        /// Hands back a live reader that owns the connection. CommandBehavior.CloseConnection
        /// closes the connection when the reader is closed or disposed, so the caller must dispose
        /// the reader. The query itself runs synchronously through ExecuteReader.
        /// </summary>
        public override async Task<IDataReader> GetDataReaderAsync(string connectionString, Query query,
            DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            string sql = "SELECT * FROM " + FixTableName(query.DataObjectQuery, connectionString);

            // apply filter if specified.
            ApplyWhereClause(ref sql, criteria, connectionString);

            // Create/Open the connection
            ReplaceCredentials(ref connectionString, auth);
            OdbcConnection conn = new OdbcConnection(connectionString);
            try
            {
                await conn.OpenAsync();
            }
            catch (Exception ex)
            {
                throw new DatasourceException("Unable to open connection to data source", ex);
            }

            try
            {
                // get the data
                OdbcCommand cmd = new OdbcCommand(sql, conn) { CommandTimeout = 60 };
                return cmd.ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch (Exception ex)
            {
                // The connection is closed here only on failure; on success it stays open until
                // the reader is closed.
                conn.Close();
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve query data source", ex);
            }
        }

        /// <summary>
        /// Adds " WHERE ..." only when the filter tree produced text. A null criteria, or groups
        /// with no usable comparisons, leave sql unchanged.
        /// </summary>
        private void ApplyWhereClause(ref string sql, DataFilter criteria, string connectionString)
        {
            string whereClause = "";
            if (criteria != null)
            {
                whereClause = ApplyWhereClauseRecursive(criteria, connectionString);
                if (!string.IsNullOrEmpty(whereClause))
                {
                    whereClause = " WHERE " + whereClause;
                }
            }

            sql += whereClause;
        }

        /// <summary>
        /// Walks the filter tree depth first and returns "" for nodes that produce nothing, so
        /// parent groups skip them. Any exception, such as null SubFilters or a null FieldName, is
        /// wrapped in DatasourceException. A failure deep in the tree is wrapped again at each
        /// level on the way up.
        /// </summary>
        private string ApplyWhereClauseRecursive(DataFilter criteria, string connectionString)
        {
            string whereClause = "";
            try
            {
                if (criteria.DataFilterType == ClauseType.AllOf || criteria.DataFilterType == ClauseType.AnyOf)
                {
                    // loop on the sub filters
                    string fieldStatement = "";
                    string subFilterStatement = null;
                    foreach (DataFilter subfilter in criteria.SubFilters)
                    {
                        subFilterStatement = ApplyWhereClauseRecursive(subfilter, connectionString);
                        if (!string.IsNullOrEmpty(subFilterStatement))
                        {
                            if (criteria.DataFilterType == ClauseType.AllOf)
                            {
                                fieldStatement = fieldStatement + subFilterStatement + " AND ";
                            }
                            else
                            {
                                fieldStatement = fieldStatement + subFilterStatement + "  OR ";
                            }
                        }
                    }

                    // make sure if the statement is empty, it does not add the brackets
                    if (fieldStatement.Length > 0)
                    {
                        // The parentheses keep each group's precedence when it is nested inside a
                        // group of the other kind.
                        whereClause = "(" + fieldStatement.Substring(0, fieldStatement.Length - 5) + ")";
                    }
                }
                else if (criteria.DataFilterType == ClauseType.Comparison)
                {
                    string comparisonStr = null;
                    bool fieldBeforeClause = true;
                    // A null value produces no clause, so the node is dropped rather than compared
                    // with NULL.
                    if (criteria.FieldValue != null)
                    {
                        // The order of tests matters. A value that is numeric and could also pass
                        // as a date takes this branch and is written unquoted, because quoteSign
                        // defaults to "".
                        if (Information.IsNumeric(criteria.FieldValue))
                        {
                            comparisonStr = GetComparisonTypeSignVal(criteria, out fieldBeforeClause);
                        }
                        else if (Information.IsDate(criteria.FieldValue))
                        {
                            // Overwrites the filter's own FieldValue with an invariant "yyyy-MM-dd
                            // HH:mm:ss" string parsed under the current culture.
                            // GetDateValueFromText later re-parses that string with the invariant
                            // culture.
                            criteria.FieldValue = DateTime.Parse(criteria.FieldValue, CultureInfo.CurrentCulture)
                                .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
                            comparisonStr = GetComparisonTypeSignVal(criteria, out fieldBeforeClause, "'");
                        }
                        else
                        {
                            // Wildcard text bypasses GetComparisonTypeSignVal, so
                            // fieldBeforeClause stays true and the field is placed first.
                            if (criteria.FieldValue.ToString().IndexOf(m_WildcardSign, StringComparison.Ordinal) > -1)
                            {
                                comparisonStr = " like '" + EscapeText(criteria.FieldValue) + "'";
                            }
                            else
                            {
                                comparisonStr = GetComparisonTypeSignVal(criteria, out fieldBeforeClause, "'");
                            }
                        }

                        if (!string.IsNullOrEmpty(comparisonStr))
                        {
                            // fieldBeforeClause is false only for ContainedIn and NotContainedIn.
                            // There the value comes first and the field is wrapped as
                            // '%'+field+'%'. Example: value "abc" ContainedIn field Name gives
                            // "'abc' like '%'+Name+'%'", which matches rows whose Name text occurs
                            // within "abc".
                            if (fieldBeforeClause)
                            {
                                whereClause = FixFieldName(criteria.FieldName, connectionString) + comparisonStr;
                            }
                            else
                            {
                                whereClause = comparisonStr + " '%'+" + FixFieldName(criteria.FieldName, connectionString) +
                                    "+'%'";
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw new DatasourceException("Unable to apply data filter", ex);
            }
            return whereClause;
        }

        /// <summary>
        /// quoteSign arrives as "" for numbers and "'" for dates and text. The LIKE cases force
        /// quotes even for numbers, because a pattern must be a string literal. For values that
        /// parse as dates but not numbers, several operators become whole-day ranges built by
        /// GetDateValueFromText.
        /// </summary>
        private string GetComparisonTypeSignVal(
            DataFilter multiAnswer,
            out bool fieldBeforeClause,
            string quoteSign = "")
        {
            fieldBeforeClause = true;

            switch (multiAnswer.CompareType)
            {
                case ComparisonType.BeginsWith:
                    if (string.IsNullOrEmpty(quoteSign))
                    {
                        quoteSign = "'";
                    }

                    return " like " + quoteSign + EscapeText(multiAnswer.FieldValue) + "%" + quoteSign;
                case ComparisonType.Contains:
                    if (string.IsNullOrEmpty(quoteSign))
                    {
                        quoteSign = "'";
                    }

                    return " like " + quoteSign + "%" + EscapeText(multiAnswer.FieldValue) + "%" + quoteSign;
                case ComparisonType.NotContain:
                    if (string.IsNullOrEmpty(quoteSign))
                    {
                        quoteSign = "'";
                    }

                    return " not like " + quoteSign + "%" + EscapeText(multiAnswer.FieldValue) + "%" + quoteSign;
                case ComparisonType.EndsWith:
                    if (string.IsNullOrEmpty(quoteSign))
                    {
                        quoteSign = "'";
                    }

                    return " like " + quoteSign + "%" + EscapeText(multiAnswer.FieldValue) + quoteSign;
                case ComparisonType.GreaterThan:
                    // For dates, "greater than" becomes ">=" the following midnight, so every time
                    // on the named day is excluded.
                    if (!Information.IsNumeric(multiAnswer.FieldValue) && Information.IsDate(multiAnswer.FieldValue))
                    {
                        return " >= " + quoteSign + EscapeText(GetDateValueFromText(multiAnswer.FieldValue, true)) + quoteSign;
                    }
                    else
                    {
                        return " > " + quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
                    }
                case ComparisonType.GreaterThanOrEquals:
                    return " >= " + quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
                case ComparisonType.LessThan:
                    return " < " + quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
                case ComparisonType.LessThanOrEquals:
                    // For dates, "less than or equal" becomes "<" the following midnight, so every
                    // time on the named day is included.
                    if (!Information.IsNumeric(multiAnswer.FieldValue) && Information.IsDate(multiAnswer.FieldValue))
                    {
                        return " < " + quoteSign + EscapeText(GetDateValueFromText(multiAnswer.FieldValue, true)) + quoteSign;
                    }
                    else
                    {
                        return " <= " + quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
                    }
                case ComparisonType.NotEqualTo:
                    // For dates, "not equal" excludes the whole day, from its midnight to the next
                    // midnight.
                    if (!Information.IsNumeric(multiAnswer.FieldValue) && Information.IsDate(multiAnswer.FieldValue))
                    {
                        return " not between " + quoteSign + EscapeText(GetDateValueFromText(multiAnswer.FieldValue))
                            + quoteSign + " and " + quoteSign + EscapeText(GetDateValueFromText(multiAnswer.FieldValue, true))
                            + quoteSign;
                    }
                    else
                    {
                        return " <> " + quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
                    }
                // The value, not the field, becomes the left operand; the caller appends the
                // '%'+field+'%' pattern.
                case ComparisonType.ContainedIn:
                    if (string.IsNullOrEmpty(quoteSign))
                    {
                        quoteSign = "'";
                    }

                    fieldBeforeClause = false;
                    return quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign + " like ";
                case ComparisonType.NotContainedIn:
                    if (string.IsNullOrEmpty(quoteSign))
                    {
                        quoteSign = "'";
                    }

                    fieldBeforeClause = false;
                    return quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign + " not like ";
                // Covers the plain equality case. For dates, equality matches the whole day
                // between its midnight and the next midnight.
                default:
                    if (!Information.IsNumeric(multiAnswer.FieldValue) && Information.IsDate(multiAnswer.FieldValue))
                    {
                        return " between " + quoteSign + EscapeText(GetDateValueFromText(multiAnswer.FieldValue))
                            + quoteSign + " and " + quoteSign + EscapeText(GetDateValueFromText(multiAnswer.FieldValue, true))
                            + quoteSign;
                    }
                    else
                    {
                        return " = " + quoteSign + EscapeText(multiAnswer.FieldValue) + quoteSign;
                    }
            }
        }

        private static string GetDateValueFromText(string value, bool nextDay = false)
        {
            DateTime date = Convert.ToDateTime(value, CultureInfo.InvariantCulture).Date;
            if (nextDay)
            {
                date = date.AddDays(1);
            }

            return date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Doubling single quotes keeps a value inside its quoted SQL literal; a null value throws
        /// here and is reported by the caller's catch.
        /// </summary>
        private string EscapeText(string value)
        {
            return value.Replace("'", "''");
        }

        /// <summary>
        /// Changes the connection string only when a username is supplied. It then sets the uid and
        /// pwd keys, replacing any values already in the string. A null auth throws before any
        /// connection is made.
        /// </summary>
        private void ReplaceCredentials(ref string connectionString, Authentication auth)
        {
            if (!string.IsNullOrEmpty(auth.Username))
            {
                OdbcConnectionStringBuilder odbcBuilder = new OdbcConnectionStringBuilder(connectionString);
                odbcBuilder["uid"] = auth.Username;
                odbcBuilder["pwd"] = auth.Password;
                connectionString = odbcBuilder.ConnectionString;
            }
        }

        /// <summary>
        /// SQL Server drivers are recognised by "{SQL Server" or "{SQL Native" anywhere in the
        /// connection string. For them every field name is trimmed and bracketed. Other drivers get
        /// brackets only when the name has a space, a hyphen or any character outside letters,
        /// digits, "_", "." and "$". Closing brackets are doubled, so "Order Date" becomes "[Order
        /// Date]" and "Total" stays Total.
        /// </summary>
        private string FixFieldName(string value, string connectionString)
        {
            if (connectionString != null && (connectionString.IndexOf("{SQL Server",
                StringComparison.OrdinalIgnoreCase) > -1 ||
                connectionString.IndexOf("{SQL Native", StringComparison.OrdinalIgnoreCase) > -1))
            {
                return "[" + value.Trim().Replace("]", "]]") + "]";
            }
            else
            {
                if (value.IndexOf(' ') > -1 || value.IndexOf('-') > -1 || !IsPlainIdentifier(value))
                {
                    return "[" + value.Replace("]", "]]") + "]";
                }
                else
                {
                    return value;
                }
            }
        }

        /// <summary>
        /// An empty name counts as plain and is passed through without brackets.
        /// </summary>
        private static bool IsPlainIdentifier(string value)
        {
            foreach (char c in value)
            {
                if (!char.IsLetterOrDigit(c) && c != '_' && c != '.' && c != '$')
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Applies only to SQL Server drivers; other drivers get the name back untouched, and a
        /// null name stays null. Names already fully bracketed are kept as given. "[dbo].[Orders]"
        /// passes the second check because removing "].[" leaves "[dboOrders]", whose only "]" is
        /// its last character.
        /// </summary>
        protected string FixTableName(string value, string connectionString)
        {
            if (connectionString != null && (connectionString.IndexOf("{SQL Server",
                StringComparison.OrdinalIgnoreCase) > -1 ||
                connectionString.IndexOf("{SQL Native", StringComparison.OrdinalIgnoreCase) > -1))
            {
                if (value != null)
                {
                    value = value.Trim();
                    if (value.Length >= 2 &&
                        value.IndexOf(']') > -1 &&
                        value[0] == '[' &&
                        value[value.Length - 1] == ']')
                    {
                        if (value.IndexOf(']') == value.Length - 1) // There is only ONE "]" at the end.
                        {
                            return value;
                        }
                        else
                        {
                            string value2 = value.Replace("].[", "");
                            if (value2.IndexOf(']') == value2.Length - 1)
                            {
                                return value;
                            }
                        }
                    }
                    // Brackets each dot-separated part after doubling closing brackets:
                    // "dbo.Orders" becomes "[dbo].[Orders]" and "a]b" becomes "[a]]b]".
                    return "[" + value.Replace("]", "]]").Replace(".", "].[") + "]";
                }
            }

            return value;
        }

        /// <summary>
        /// The fields offered for filtering are the source's own columns, read unfiltered.
        /// </summary>
        public override Task<DataTable> GetAvailableFilterFieldsAsync(string connectionString, Query query, Authentication auth, DatasourceProperties properties)
        {
            return GetSchemaAsync(connectionString, query, null, auth, properties);
        }

        /// <summary>
        /// Offers a single object type, which is not flagged by its third argument.
        /// </summary>
        public override ObjectType[] ObjectTypes()
        {
            List<ObjectType> list = new List<ObjectType>();

            list.Add(new ObjectType(new Guid("BF6143AD-B7D9-44A6-9D11-E9B23ABB65D0"), "TableView", false));

            return list.ToArray();
        }

        /// <summary>
        /// Either returns true or rethrows the open error after logging it. Close in finally runs
        /// on both paths, including when the open failed.
        /// </summary>
        public override async Task<bool> TestConnectionAsync(string connectionString, Authentication auth, DatasourceProperties properties)
        {
            bool result = false;
            ReplaceCredentials(ref connectionString, auth);
            OdbcConnection conn = new OdbcConnection(connectionString);

            result = false;
            try
            {
                await conn.OpenAsync();
                result = true;
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw ex;
            }
            finally
            {
                conn.Close();
            }

            return result;
        }

        /// <summary>
        /// Object listing is not offered: any prefix and object type yield an empty array.
        /// </summary>
        public override Task<string[]> ObjectListAsync(string connectionString, string prefixText,
            Guid objectType, Authentication auth, DatasourceProperties properties)
        {
            return Task.FromResult(new string[] { });
        }

        /// <summary>
        /// Windows mode relies on ReplaceCredentials leaving the connection string as is when no
        /// username is given.
        /// </summary>
        public override List<AuthenticationMode> SupportedAuthenticationModes()
        {
            return new List<AuthenticationMode> {
                AuthenticationMode.UserNameAndPassword,
                AuthenticationMode.Windows };
        }

        /// <summary>
        /// A fixed identity, so every instance reports the same Id and name.
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("840D14D2-BAE3-41F5-A816-5C667449C703"),
            Name = "ODBC"
        };
    }
}

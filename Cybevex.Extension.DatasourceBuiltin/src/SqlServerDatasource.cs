/*
 * Reads schemas and rows from SQL Server for the data source layer. It merges supplied credentials
 * into the connection string and then either builds a SELECT over a table or view, or calls a
 * stored procedure by name. For tables, BuildSQL, ApplyWhereClauseRecursive, ComparisonSQL and
 * GetComparisonTypeSignVal turn a DataFilter tree into a WHERE clause. They pass one parameter
 * counter by reference and add @pN parameters to the command as they go. For procedures, the
 * parameter list from INFORMATION_SCHEMA becomes a table of typed columns, which ApplyParameters
 * matches to filter entries by name. Schema and parameter tables are cached for ten seconds in the
 * process-wide default memory cache, and every method that opens a connection calls
 * ReplaceCredentials before opening it.
 */
using Talrarix.XmlHandling;
using Cybevex.Extension.Datasource;
using Cybevex.Model;
using Cybevex.QAWizard;
using Microsoft.VisualBasic;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Runtime.Caching;
using System.Text;
using System.Threading.Tasks;
using System.Threading;

namespace Cybevex.Extension.DatasourceBuiltin
{
    /// <summary>
    /// The public async members are the entry points. The protected helpers build SQL text and can
    /// be reached from derived connectors. ComparisonSQL and FixFieldName are virtual, so a derived
    /// connector can change how one comparison or one column name is written.
    /// </summary>
    public class SqlServerDatasource : DatasourceConnector
    {
        /// <summary>
        /// Text form of the object type id that ObjectTypes registers as "TableView". Each check
        /// compares query.ObjectType.ToString() to it ignoring case, and Guid.ToString() yields
        /// lower case text.
        /// </summary>
        protected const string TABLE_GUID = "f9ece567-045f-4ee9-abf7-718cb0d22d97";
        /// <summary>
        /// Text form of the object type id registered as "StoredProcedure". It selects the
        /// procedure paths in the schema, data, reader, filter-field and object-list methods.
        /// </summary>
        const string PROC_GUID = "1eef1016-adf4-46cd-9071-96204de7cb06";

        #region DatasourceConnector Members
        /// <summary>
        /// Wraps GetSchemaAsync in a ten-second cache. The key joins the connection string's hash
        /// code, the object text and the object type. Callers pass a string that already has
        /// credentials merged in, so the same object read with different credentials gets separate
        /// entries. GetAvailableFilterFieldsCachedAsync builds the same key shape, and for table
        /// objects both store the GetSchemaAsync result.
        /// </summary>
        private async Task<DataTable> GetSchemaCachedAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            var cacheKey = connectionString.GetHashCode().ToString() + query.DataObjectQuery + query.ObjectType.ToString();
            // On a miss the cache indexer returns null, and the cast keeps it null. If two callers
            // miss at once, both query and the later Set replaces the earlier entry.
            var data = (DataTable)m_Cache[cacheKey];
            if (data == null)
            {
                data = await GetSchemaAsync(connectionString, query, criteria, auth, properties);

                // The expiry is absolute, not sliding, so an entry is dropped ten seconds after it
                // was stored however often it is read. Schema changes therefore show up within
                // that window.
                var cacheItemPolicy = new CacheItemPolicy()
                {
                    AbsoluteExpiration = DateTimeOffset.UtcNow.AddSeconds(10)
                };

                m_Cache.Set(cacheKey, data, cacheItemPolicy);
            }

            return data;
        }

        /// <summary>
        /// Returns the columns of a table or view, or the result of running a stored procedure. An
        /// open failure and a query failure are both logged and rethrown as DatasourceException,
        /// each with its own message, keeping the original as the inner exception.
        /// </summary>
        public async override Task<DataTable> GetSchemaAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            DataTable data = new DataTable();
            ReplaceCredentials(ref connectionString, auth);

            SqlConnection conn;
            try
            {
                conn = new SqlConnection(connectionString);
                await conn.OpenAsync();
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to open connection to data source", ex);
            }

            try
            {
                // For a procedure the object text is executed directly, with each parenthesis
                // turned into a space: "dbo.P(1,2)" becomes "EXEC dbo.P 1,2 ". The procedure
                // really runs, and its result rows, not only its columns, are loaded into the
                // returned table.
                if (query.ObjectType.ToString().Equals(PROC_GUID, StringComparison.OrdinalIgnoreCase))
                {
                    SqlCommand dbcmd = new SqlCommand("EXEC " + query.DataObjectQuery.Replace("(", " ").Replace(")", " "), conn);
                    dbcmd.CommandTimeout = 60;
                    // CloseConnection makes disposing the reader close conn, so this branch needs
                    // no explicit Close.
                    using (SqlDataReader dbReader = await dbcmd.ExecuteReaderAsync(CommandBehavior.CloseConnection))
                    {
                        data.Load(dbReader);
                    }

                    return data;
                }
                // For a table the object text goes through FixTableName, so "dbo.Orders" gives
                // "SELECT * FROM [dbo].[Orders]". FillSchema with SchemaType.Source reads only the
                // column definitions, so the table comes back with typed columns and no rows.
                // ComparisonSQL later relies on these column types.
                SqlCommand selectCommand = new SqlCommand("SELECT * FROM " + FixTableName(query.DataObjectQuery), conn);
                selectCommand.CommandTimeout = 60;
                SqlDataAdapter dataAdapter = new SqlDataAdapter(selectCommand);
                dataAdapter.FillSchema(data, SchemaType.Source);
                // FillSchema leaves an already open connection open, so conn is closed by hand
                // here.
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
        /// Loads every result row into memory. Procedures are called by name with parameters taken
        /// from the filter. Tables and views get a SELECT built from the selected fields and the
        /// filter tree.
        /// </summary>
        public async override Task<DataTable> GetDataAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            DataTable data = new DataTable();
            ReplaceCredentials(ref connectionString, auth);

            SqlConnection conn;
            string spName;
            try
            {
                conn = new SqlConnection(connectionString);
                await conn.OpenAsync();
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to open connection to data source", ex);
            }

            try
            {
                SqlCommand command;
                if (query.ObjectType.ToString().Equals(PROC_GUID, StringComparison.OrdinalIgnoreCase))
                {
                    // The schema prefix is kept for the call, so "dbo.P(x)" gives "dbo.P". The
                    // cached parameter list decides which parameters are added and in what order.
                    spName = GetSpName(query.DataObjectQuery, false);
                    command = new SqlCommand(spName, conn);
                    command.CommandType = CommandType.StoredProcedure;
                    var paramsOrder = await GetAvailableFilterFieldsCachedAsync(connectionString, query, auth, properties);
                    ApplyParameters(ref command, paramsOrder, criteria);
                }
                else
                {
                    command = new SqlCommand();
                    // BuildSQL needs the cached schema to see each compared column's type. It adds
                    // the @pN parameters to command while it returns the SQL text, which is why
                    // the command is created before its text is set.
                    spName = BuildSQL(query, criteria, command, await GetSchemaCachedAsync(connectionString, query, criteria, auth, properties));
                    command.CommandText = spName;
                    command.Connection = conn;
                }
                // The sixty-second timeout covers both branches. CloseConnection ties conn to the
                // reader, so the using block closes the connection after Load.
                command.CommandTimeout = 60;
                using (SqlDataReader dbReader = await command.ExecuteReaderAsync(CommandBehavior.CloseConnection))
                {
                    data.Load(dbReader);
                }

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
        /// Branches the same way as GetDataAsync but returns an open reader instead of loading
        /// rows. The caller owns the reader, and because of CommandBehavior.CloseConnection,
        /// closing or disposing it also closes the connection.
        /// </summary>
        public async override Task<IDataReader> GetDataReaderAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            string spName = null;
            ReplaceCredentials(ref connectionString, auth);

            SqlConnection conn;
            try
            {
                conn = new SqlConnection(connectionString);
                await conn.OpenAsync();
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to open connection to data source", ex);
            }

            try
            {
                SqlCommand command;
                if (query.ObjectType.ToString().Equals(PROC_GUID, StringComparison.OrdinalIgnoreCase))
                {
                    spName = GetSpName(query.DataObjectQuery, false);
                    command = new SqlCommand(spName, conn);
                    command.CommandTimeout = 60;
                    command.CommandType = CommandType.StoredProcedure;
                    var paramsOrder = await GetAvailableFilterFieldsCachedAsync(connectionString, query, auth, properties);
                    ApplyParameters(ref command, paramsOrder, criteria);
                    // The open connection now lives as long as the returned reader.
                    return await command.ExecuteReaderAsync(CommandBehavior.CloseConnection);

                }
                // Only the table type gets a generated SELECT here. Any object type other than the
                // two known ones falls through to the throw below.
                if (query.ObjectType.ToString().Equals(TABLE_GUID, StringComparison.OrdinalIgnoreCase))
                {
                    command = new SqlCommand();
                    command.CommandTimeout = 60;
                    spName = BuildSQL(query, criteria, command, await GetSchemaCachedAsync(connectionString, query, criteria, auth, properties));
                    command.CommandText = spName;
                    command.Connection = conn;
                    return await command.ExecuteReaderAsync(CommandBehavior.CloseConnection);
                }

                // This throw is caught just below and wrapped again. Callers therefore see "Unable
                // to retrieve query data source", with this message as the inner exception.
                throw new DatasourceException("Object Type doesn't support multiple rows");
            }
            catch (Exception ex)
            {
                conn.Close();
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve query data source", ex);
            }
        }

        protected string BuildSQL(Query query, DataFilter criteria, SqlCommand command, DataTable fields)
        {
            string strWhereClause = "";
            int i = 0;
            if (criteria != null)
            {
                strWhereClause = ApplyWhereClauseRecursive(criteria, command, fields, ref i);
                // An empty result (no usable comparisons) adds no WHERE at all, so the query
                // returns every row.
                if (!string.IsNullOrEmpty(strWhereClause))
                {
                    strWhereClause = " WHERE " + strWhereClause;
                }
            }

            if (query.SelectedSchemaFields != null && query.SelectedSchemaFields.Count > 0)
            {
                StringBuilder filter = new StringBuilder();
                filter.Append("SELECT ");
                foreach (SchemaField sField in query.SelectedSchemaFields)
                {
                    filter.Append('[');
                    filter.Append(sField.Name.Replace("]", "]]"));
                    filter.Append("], ");
                }

                // Drops the ", " left after the last field. The enclosing check guarantees that at
                // least one field was appended.
                filter.Length -= 2;
                filter.Append(" FROM ");
                filter.Append(FixTableName(query.DataObjectQuery));
                filter.Append(strWhereClause);

                return filter.ToString();
            }
            else
            {
                return "SELECT * FROM " + FixTableName(query.DataObjectQuery) + strWhereClause;
            }
        }

        /// <summary>
        /// Turns one DataFilter node into SQL text, recursing into groups. It returns an empty
        /// string when the node gives no condition, and callers treat that as no restriction.
        /// Errors are logged and rethrown with their stack trace intact.
        /// </summary>
        protected string ApplyWhereClauseRecursive(DataFilter criteria, SqlCommand command, DataTable fields, ref int paramIndex)
        {
            string strWhereClause = "";

            try
            {
                if (criteria.DataFilterType == ClauseType.AllOf || criteria.DataFilterType == ClauseType.AnyOf)
                {
                    string local_answer = "";
                    string subClause = null;
                    foreach (DataFilter subFilter in criteria.SubFilters)
                    {
                        subClause = ApplyWhereClauseRecursive(subFilter, command, fields, ref paramIndex);
                        if (!string.IsNullOrEmpty(subClause))
                        {
                            if (criteria.DataFilterType == ClauseType.AllOf)
                            {
                                // Both separators are five characters long (" AND " and "  OR "
                                // with two spaces). That lets one Substring below strip the
                                // trailing separator for either group type.
                                local_answer += subClause + " AND ";
                            }
                            else
                            {
                                local_answer += subClause + "  OR ";
                            }
                        }
                        else if (criteria.DataFilterType == ClauseType.AnyOf)
                        {
                            // In an any-of group, a branch with no condition matches everything,
                            // so the whole group is dropped instead of narrowing on the other
                            // branches. In an all-of group, such a branch is simply skipped.
                            local_answer = string.Empty;
                            break;
                        }
                    }

                    if (local_answer.Length > 0)
                    {
                        // Example: an all-of group with sub-clauses "[A] > @p0" and "[B] > 5"
                        // gives "([A] > @p0 AND [B] > 5)". The parentheses keep nested groups
                        // correct when a parent joins them with AND or OR.
                        strWhereClause = "(" + local_answer.Substring(0, local_answer.Length - 5) + ")";
                    }
                }
                else if (criteria.DataFilterType == ClauseType.Comparison)
                {
                    // A comparison with no value gives no condition. Any other DataFilterType also
                    // ends with an empty string.
                    if (criteria.FieldValue != null)
                    {
                        strWhereClause = ComparisonSQL(criteria, command, fields, ref paramIndex);
                    }
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw;
            }
            return strWhereClause;
        }

        /// <summary>
        /// Builds one column comparison. If the column is in the schema, its DataType decides how
        /// the value is written. If it is not and a command is present, the value's own form
        /// decides. With neither, the result is an empty string. FieldValue may be rewritten in
        /// place on the caller's DataFilter, for example a date reformatted to "yyyy-MM-dd
        /// HH:mm:ss".
        /// </summary>
        protected virtual string ComparisonSQL(DataFilter criteria, SqlCommand command, DataTable fields, ref int paramIndex)
        {
            string strSQL = null;
            // GetComparisonTypeSignVal sets this to false for ContainedIn and NotContainedIn,
            // which put the column after the operator.
            bool fieldIsBeforeClause = true;
            if (fields.Columns.Contains(criteria.FieldName))
            {
                DataColumn dataColumn = fields.Columns[criteria.FieldName];
                Guid filterValue;
                // An Int32 column with a numeric value passes isQuoted false, so the value is
                // written into the SQL as a bare literal rather than a parameter. For example, Qty
                // with "5" and GreaterThan gives "[Qty] > 5". A non-numeric value for an Int32
                // column falls through to the general branch.
                if (dataColumn.DataType == typeof(Int32) && Information.IsNumeric(criteria.FieldValue))
                {
                    strSQL = GetComparisonTypeSignVal(criteria, out fieldIsBeforeClause, false, command, ref paramIndex);
                }
                else if (dataColumn.DataType == typeof(DateTime) && Information.IsDate(criteria.FieldValue))
                {
                    // The date is reformatted to one fixed text layout before it reaches the date
                    // handling in GetComparisonTypeSignVal.
                    criteria.FieldValue = DateTime.Parse(criteria.FieldValue, CultureInfo.CurrentCulture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.CurrentCulture);
                    strSQL = GetComparisonTypeSignVal(criteria, out fieldIsBeforeClause, true, command, ref paramIndex);
                }
                else if (dataColumn.DataType == typeof(Guid) && !Guid.TryParse(criteria.FieldValue, out filterValue))
                {
                    // Only a Guid column whose value does not parse lands here; it gets a fixed
                    // well-formed GUID text before the comparison is built. A value that parses
                    // goes to the general branch below.
                    criteria.FieldValue = "00000000-0000-0000-0000-000000000000";
                    strSQL = GetComparisonTypeSignVal(criteria, out fieldIsBeforeClause, true, command, ref paramIndex);
                }
                else
                {
                    // A value that already holds % is used as a LIKE pattern exactly as written,
                    // whatever CompareType asks for. With a command it becomes a parameter;
                    // without one it is inlined with its quotes doubled.
                    if (criteria.FieldValue.IndexOf('%') > -1)
                    {
                        if (command != null)
                        {
                            string paramKey = "@p" + paramIndex++.ToString();
                            strSQL = " like " + paramKey;
                            command.Parameters.AddWithValue(paramKey, criteria.FieldValue);
                        }
                        else
                        {
                            strSQL = " like '" + EscapeText(criteria.FieldValue) + "'";
                        }
                    }
                    else
                    {
                        strSQL = GetComparisonTypeSignVal(criteria, out fieldIsBeforeClause, true, command, ref paramIndex);
                    }
                }
            }
            else if (command != null)
            {

                // The column is not in the schema, so the value's form decides. A numeric value is
                // inlined unquoted, a date-like value is reformatted, and anything else is
                // parameterized.
                if (Information.IsNumeric(criteria.FieldValue))
                {
                    strSQL = GetComparisonTypeSignVal(criteria, out fieldIsBeforeClause, false, command, ref paramIndex);
                }
                else if (Information.IsDate(criteria.FieldValue))
                {
                    criteria.FieldValue = DateTime.Parse(criteria.FieldValue, CultureInfo.CurrentCulture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.CurrentCulture);
                    strSQL = GetComparisonTypeSignVal(criteria, out fieldIsBeforeClause, true, command, ref paramIndex);
                }
                else
                {
                    if (criteria.FieldValue.IndexOf('%') > -1)
                    {
                        string paramKey = "@p" + paramIndex++.ToString();
                        strSQL = " like " + paramKey;
                        command.Parameters.AddWithValue(paramKey, criteria.FieldValue);
                    }
                    else
                    {
                        strSQL = GetComparisonTypeSignVal(criteria, out fieldIsBeforeClause, true, command, ref paramIndex);
                    }
                }
            }

            if (!string.IsNullOrEmpty(strSQL))
            {
                // The usual form is the column followed by the clause, such as "[Name] like @p0 +
                // '%'". For ContainedIn the order flips and the column is wrapped in wildcards. A
                // value "abc" gives "@p0 like '%'+[Name]+'%'", which is true when the column text
                // occurs inside the value.
                if (fieldIsBeforeClause)
                {
                    return FixFieldName(criteria.FieldName) + strSQL;
                }
                else
                {
                    return strSQL + " '%'+" + FixFieldName(criteria.FieldName) + "+'%'";
                }
            }
            return "";
        }

        /// <summary>
        /// Adds one parameter for each column of paramsOrder, in column order, named after that
        /// column. A filter found by FindByFieldName with a value supplies the value; a missing
        /// filter or a null value adds the parameter with no value set. With null criteria, nothing
        /// is added. Exceptions are logged but not rethrown, so the command still runs with
        /// whatever parameters were added before the failure.
        /// </summary>
        private void ApplyParameters(ref SqlCommand command, DataTable paramsOrder, DataFilter criteria)
        {
            var dtType = typeof(DateTime);
            try
            {
                if (criteria != null)
                {
                    foreach (DataColumn dc in paramsOrder.Columns)
                    {
                        var filter = criteria.FindByFieldName(dc.ColumnName);
                        if (filter != null)
                        {
                            if (filter.FieldValue != null)
                            {
                                // A date-typed parameter whose value reads as a date gets it
                                // reformatted to "yyyy-MM-dd HH:mm:ss", and the filter object is
                                // updated in place as well.
                                if (dc.DataType == dtType && Information.IsDate(filter.FieldValue))
                                {
                                    filter.FieldValue = DateTime.Parse(filter.FieldValue, CultureInfo.CurrentCulture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.CurrentCulture);
                                    command.Parameters.AddWithValue(dc.ColumnName, filter.FieldValue);
                                }
                                else
                                {
                                    command.Parameters.AddWithValue(dc.ColumnName, filter.FieldValue);

                                }
                            }
                            else
                            {
                                command.Parameters.Add(new SqlParameter() { ParameterName = dc.ColumnName });
                            }
                        }
                        else
                        {
                            command.Parameters.Add(new SqlParameter() { ParameterName = dc.ColumnName });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
            }
        }

        protected string GetComparisonTypeSignVal(DataFilter multiAnswer, out bool fieldBeforeClause, bool isQuoted, SqlCommand command, ref int paramIndex)
        {
            fieldBeforeClause = true;
            string paramKey = "@p" + paramIndex++.ToString();

            switch (multiAnswer.CompareType)
            {
                case ComparisonType.BeginsWith:
                    if (command != null)
                    {
                        command.Parameters.AddWithValue(paramKey, multiAnswer.FieldValue);
                        return " like " + paramKey + " + '%'";
                    }
                    return " like '" + EscapeText(multiAnswer.FieldValue) + "%'";
                case ComparisonType.Contains:
                    if (command != null)
                    {
                        command.Parameters.AddWithValue(paramKey, multiAnswer.FieldValue);
                        return " like '%' + " + paramKey + " + '%'";
                    }
                    return " like '%" + EscapeText(multiAnswer.FieldValue) + "%'";
                case ComparisonType.NotContain:
                    if (command != null)
                    {
                        command.Parameters.AddWithValue(paramKey, multiAnswer.FieldValue);
                        return " not like '%' + " + paramKey + " + '%'";
                    }
                    return " not like '%" + EscapeText(multiAnswer.FieldValue) + "%'";
                case ComparisonType.EndsWith:
                    if (command != null)
                    {
                        command.Parameters.AddWithValue(paramKey, multiAnswer.FieldValue);
                        return " like '%' + " + paramKey;
                    }
                    return " like '%" + EscapeText(multiAnswer.FieldValue) + "'";
                case ComparisonType.GreaterThan:
                    DateTime dateValue;
                    // Date comparisons work on whole days, except when this is a
                    // TalrarixDatasource and the value has a time of day; then the exact instant,
                    // with milliseconds, is compared. The whole-day form of greater-than on day D
                    // is ">= D+1 00:00:00", so nothing on day D itself matches.
                    if (!(Information.IsNumeric(multiAnswer.FieldValue)) && Information.IsDate(multiAnswer.FieldValue))
                    {
                        dateValue = Convert.ToDateTime(multiAnswer.FieldValue);

                        if (this is TalrarixDatasource)
                        {
                            if (dateValue - dateValue.Date != TimeSpan.Zero)
                            {
                                return " > '" + dateValue.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "'";
                            }
                        }

                        return " >= '" + dateValue.Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    // Quoted values use a parameter when a command exists. Unquoted ones, meaning
                    // numeric input for an Int32 or unknown column, are inlined as written, with
                    // only single quotes doubled.
                    if (isQuoted)
                    {
                        if (command != null)
                        {
                            command.Parameters.AddWithValue(paramKey, multiAnswer.FieldValue);
                            return " > " + paramKey;
                        }
                        return " > '" + EscapeText(multiAnswer.FieldValue) + "'";
                    }
                    return " > " + EscapeText(multiAnswer.FieldValue);

                case ComparisonType.GreaterThanOrEquals:
                    if (!(Information.IsNumeric(multiAnswer.FieldValue)) && Information.IsDate(multiAnswer.FieldValue))
                    {
                        dateValue = Convert.ToDateTime(multiAnswer.FieldValue);

                        if (this is TalrarixDatasource)
                        {
                            if (dateValue - dateValue.Date != TimeSpan.Zero)
                            {
                                return " >= '" + dateValue.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "'";
                            }
                        }

                        // Whole-day greater-or-equal on day D starts at D 00:00:00, so all of day
                        // D is included.
                        return " >= '" + dateValue.Date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    if (isQuoted)
                    {
                        if (command != null)
                        {
                            command.Parameters.AddWithValue(paramKey, multiAnswer.FieldValue);
                            return " >= " + paramKey;
                        }
                        return " >= '" + EscapeText(multiAnswer.FieldValue) + "'";
                    }
                    return " >= " + EscapeText(multiAnswer.FieldValue);

                case ComparisonType.LessThan:
                    if (!(Information.IsNumeric(multiAnswer.FieldValue)) && Information.IsDate(multiAnswer.FieldValue))
                    {
                        dateValue = Convert.ToDateTime(multiAnswer.FieldValue);

                        if (this is TalrarixDatasource)
                        {
                            if (dateValue - dateValue.Date != TimeSpan.Zero)
                            {
                                return " < '" + dateValue.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "'";
                            }
                        }

                        // Whole-day less-than on day D ends just before D 00:00:00, so day D
                        // itself is excluded.
                        return " < '" + dateValue.Date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    if (isQuoted)
                    {
                        if (command != null)
                        {
                            command.Parameters.AddWithValue(paramKey, multiAnswer.FieldValue);
                            return " < " + paramKey;
                        }
                        return " < '" + EscapeText(multiAnswer.FieldValue) + "'";
                    }
                    return " < " + EscapeText(multiAnswer.FieldValue);
                case ComparisonType.LessThanOrEquals:
                    if (!(Information.IsNumeric(multiAnswer.FieldValue)) && Information.IsDate(multiAnswer.FieldValue))
                    {
                        dateValue = Convert.ToDateTime(multiAnswer.FieldValue);

                        if (this is TalrarixDatasource)
                        {
                            if (dateValue - dateValue.Date != TimeSpan.Zero)
                            {
                                return " <= '" + dateValue.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "'";
                            }
                        }

                        // Whole-day less-or-equal on day D becomes "< D+1 00:00:00", so every time
                        // on day D matches.
                        return " < '" + dateValue.Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    if (isQuoted)
                    {
                        if (command != null)
                        {
                            command.Parameters.AddWithValue(paramKey, multiAnswer.FieldValue);
                            return " <= " + paramKey;
                        }
                        return " <= '" + EscapeText(multiAnswer.FieldValue) + "'";
                    }
                    return " <= " + EscapeText(multiAnswer.FieldValue);

                case ComparisonType.NotEqualTo:
                    if (!(Information.IsNumeric(multiAnswer.FieldValue)) && Information.IsDate(multiAnswer.FieldValue))
                    {
                        dateValue = Convert.ToDateTime(multiAnswer.FieldValue);

                        if (this is TalrarixDatasource)
                        {
                            if (dateValue - dateValue.Date != TimeSpan.Zero)
                            {
                                return " <> '" + dateValue.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "'";
                            }
                        }

                        // Whole-day not-equal leaves out the span from D 00:00:00 through D
                        // 23:59:59.
                        return " not between '" + dateValue.Date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "' and '" + dateValue.Date.AddDays(1).AddSeconds(-1).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    if (isQuoted)
                    {
                        if (command != null)
                        {
                            command.Parameters.AddWithValue(paramKey, multiAnswer.FieldValue);
                            return " <> " + paramKey;
                        }
                        return " <> '" + EscapeText(multiAnswer.FieldValue) + "'";
                    }
                    return " <> " + EscapeText(multiAnswer.FieldValue);
                // The two value-first forms: the caller places the column after this text, wrapped
                // in % wildcards, so the test is whether the column text occurs inside the value.
                case ComparisonType.ContainedIn:
                    fieldBeforeClause = false;
                    if (command != null)
                    {
                        command.Parameters.AddWithValue(paramKey, multiAnswer.FieldValue);
                        return paramKey + " like ";
                    }
                    return "'" + EscapeText(multiAnswer.FieldValue) + "' like ";
                case ComparisonType.NotContainedIn:
                    fieldBeforeClause = false;
                    if (command != null)
                    {
                        command.Parameters.AddWithValue(paramKey, multiAnswer.FieldValue);
                        return paramKey + " not like ";
                    }
                    return "'" + EscapeText(multiAnswer.FieldValue) + "' not like ";
                // The default case covers Equals and any comparison type not listed above.
                // Whole-day equality on day D becomes a between from D 00:00:00 to D 23:59:59.
                default:
                    if (!(Information.IsNumeric(multiAnswer.FieldValue)) && Information.IsDate(multiAnswer.FieldValue))
                    {
                        dateValue = Convert.ToDateTime(multiAnswer.FieldValue);

                        if (this is TalrarixDatasource)
                        {
                            if (dateValue - dateValue.Date != TimeSpan.Zero)
                            {
                                return " = '" + dateValue.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) + "'";
                            }
                        }

                        return " between '" + dateValue.Date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "' and '" + dateValue.Date.AddDays(1).AddSeconds(-1).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    if (isQuoted)
                    {
                        if (command != null)
                        {
                            command.Parameters.AddWithValue(paramKey, multiAnswer.FieldValue);
                            return "= " + paramKey;
                        }
                        return "= '" + EscapeText(multiAnswer.FieldValue) + "'";
                    }
                    return " = " + EscapeText(multiAnswer.FieldValue);
            }
        }

        /// <summary>
        /// Doubles single quotes so a value can sit inside a '...' literal: it's becomes it''s.
        /// Null stays null.
        /// </summary>
        protected string EscapeText(string value)
        {
            return value?.Replace("'", "''");
        }

        /// <summary>
        /// Merges auth's username and password into connectionString whenever a username is given;
        /// with an empty username the string is left unchanged. Existing User Id, UId, Password and
        /// Pwd entries are overwritten in place, keeping their key spelling, and missing ones are
        /// appended. A second run just overwrites the same entries. That matters because the cached
        /// schema path in GetDataAsync calls GetSchemaAsync on a string that is already merged.
        /// </summary>
        protected void ReplaceCredentials(ref string connectionString, Authentication auth)
        {
            if (!string.IsNullOrEmpty(auth.Username))
            {
                bool hasUserNameInConnectionString = false;
                bool hasPasswordInConnectionString = false;

                // Each of the four keys ends in "d=", so a string without that text cannot hold
                // any of them, and the split is skipped.
                if (connectionString.IndexOf("d=", StringComparison.OrdinalIgnoreCase) > -1)
                {
                    // A ';' inside a quoted value does not end the value.
                    var split = System.Text.RegularExpressions.Regex.Split(connectionString, ";(?=(?:[^\"]*\"[^\"]*\")*[^\"]*$)");
                    for (int i = 0; i < split.Length; i++)
                    {
                        // Leading spaces are trimmed so " Password=x" still matches. The rewritten
                        // part then has no leading space.
                        var test = split[i].TrimStart();
                        if (test.StartsWith("user id=", StringComparison.OrdinalIgnoreCase))
                        {
                            split[i] = "User Id=" + QuoteValue(auth.Username);
                            hasUserNameInConnectionString = true;
                        }
                        else if (test.StartsWith("uid=", StringComparison.OrdinalIgnoreCase))
                        {
                            split[i] = "UId=" + QuoteValue(auth.Username);
                            hasUserNameInConnectionString = true;
                        }
                        else if (test.StartsWith("password=", StringComparison.OrdinalIgnoreCase))
                        {
                            split[i] = "Password=" + QuoteValue(auth.Password);
                            hasPasswordInConnectionString = true;
                        }
                        else if (test.StartsWith("pwd=", StringComparison.OrdinalIgnoreCase))
                        {
                            split[i] = "Pwd=" + QuoteValue(auth.Password);
                            hasPasswordInConnectionString = true;
                        }
                    }

                    // The string is rebuilt only when something was replaced, so an unmatched
                    // string keeps its exact text.
                    if (hasUserNameInConnectionString | hasPasswordInConnectionString)
                    {
                        connectionString = string.Join(";", split);
                    }
                }

                // Example: "Server=s;Pwd=old" with user u and password p gives
                // "Server=s;Pwd=p;User Id=u".
                if (!hasUserNameInConnectionString && !hasPasswordInConnectionString)
                {
                    connectionString = connectionString + ";User Id=" + QuoteValue(auth.Username) + ";Password=" + QuoteValue(auth.Password);
                }
                else if (!hasUserNameInConnectionString)
                {
                    connectionString = connectionString + ";User Id=" + QuoteValue(auth.Username);
                }
                else if (!hasPasswordInConnectionString)
                {
                    connectionString = connectionString + ";Password=" + QuoteValue(auth.Password);
                }
            }
        }

        /// <summary>
        /// Examples: a;b becomes "a;b" and x"y becomes "x""y", while a value with none of the three
        /// characters, or null, is returned as it is.
        /// </summary>
        internal static string QuoteValue(string value)
        {
            // A value holding ';' or a quote is put in double quotes, a quote in it doubled.
            return value == null || value.IndexOfAny(new[] { ';', '"', '\'' }) < 0 ? value : "\"" + value.Replace("\"", "\"\"") + "\"";
        }

        /// <summary>
        /// Brackets a column name after trimming it and doubling any ], so "a]b " becomes "[a]]b]".
        /// ComparisonSQL uses it for the compared column.
        /// </summary>
        protected virtual string FixFieldName(string value)
        {
            return "[" + value.Trim().Replace("]", "]]") + "]";
        }

        /// <summary>
        /// Brackets each dot-separated part of an object name, so "dbo.Orders" becomes
        /// "[dbo].[Orders]". Text that is already bracketed, such as "[Orders]" or
        /// "[dbo].[Orders]", is returned trimmed but otherwise unchanged. The second check removes
        /// every "].[" and accepts the text when its only remaining ] is the last character. Null
        /// is returned as null.
        /// </summary>
        protected string FixTableName(string value)
        {
            if (value == null)
                return value;

            value = value.Trim();
            if (value.Length >= 2 && (value.IndexOf(']') > -1) && value[0] == '[' && value[value.Length - 1] == ']')
            {
                if (value.IndexOf(']') == value.Length - 1)
                    return value;

                var test = value.Replace("].[", "");
                if (test.IndexOf(']') == (test.Length - 1))
                    return value;
            }

            // Any ] inside a part is doubled before the dots become "].[", so "a]b.c" becomes
            // "[a]]b].[c]".
            return "[" + value.Replace("]", "]]").Replace(".", "].[") + "]";
        }
        #endregion

        /// <summary>
        /// Cached form of GetAvailableFilterFieldsAsync, with the same ten-second absolute expiry
        /// and the same key shape as GetSchemaCachedAsync. The procedure paths of GetDataAsync and
        /// GetDataReaderAsync use it, so repeated calls within that window skip the
        /// INFORMATION_SCHEMA query.
        /// </summary>
        private async Task<DataTable> GetAvailableFilterFieldsCachedAsync(string connectionString, Query query, Authentication auth, DatasourceProperties properties)
        {
            var cacheKey = connectionString.GetHashCode().ToString() + query.DataObjectQuery + query.ObjectType.ToString();
            var data = (DataTable)m_Cache[cacheKey];
            if (data == null)
            {
                data = await GetAvailableFilterFieldsAsync(connectionString, query, auth, properties);

                var cacheItemPolicy = new CacheItemPolicy()
                {
                    AbsoluteExpiration = DateTimeOffset.UtcNow.AddSeconds(10)
                };

                m_Cache.Set(cacheKey, data, cacheItemPolicy);
            }

            return data;
        }

        /// <summary>
        /// MemoryCache.Default is a single cache for the whole process, so its entries are shared
        /// by every instance of this connector.
        /// </summary>
        private ObjectCache m_Cache = MemoryCache.Default;

        /// <summary>
        /// Describes what can be filtered on. For a procedure it returns a table whose columns are
        /// the procedure's parameters: DateTime for "datetime", Int32 for "int" and String for any
        /// other SQL type name. Any other object type gets the table schema from GetSchemaAsync.
        /// </summary>
        public async override Task<DataTable> GetAvailableFilterFieldsAsync(string connectionString, Query query, Authentication auth, DatasourceProperties properties)
        {
            if (query.ObjectType.ToString().Equals(PROC_GUID, StringComparison.OrdinalIgnoreCase))
            {
                DataTable data = new DataTable();
                ReplaceCredentials(ref connectionString, auth);
                SqlConnection conn;
                try
                {
                    conn = new SqlConnection(connectionString);
                    await conn.OpenAsync();
                }
                catch (Exception ex)
                {
                    throw new DatasourceException("Unable to open connection to data source", ex);
                }

                try
                {
                    // Parameters are looked up by the bare procedure name. trimAll drops the
                    // schema prefix, so "dbo.P(1)" is matched as "P".
                    SqlCommand dbcmd = new SqlCommand("SELECT Parameter_Name, DATA_TYPE FROM INFORMATION_SCHEMA.PARAMETERS WHERE SPECIFIC_NAME = @Name;", conn);
                    dbcmd.Parameters.AddWithValue("@Name", GetSpName(query.DataObjectQuery, true));
                    dbcmd.CommandTimeout = 60;
                    dbcmd.CommandType = CommandType.Text;

                    using (SqlDataReader dbReader = await dbcmd.ExecuteReaderAsync(CommandBehavior.CloseConnection))
                    {
                        data.Load(dbReader);
                    }

                    // Each parameter row becomes a new column named after the parameter, so a row
                    // "@Id" with type int adds an Int32 column "@Id". ApplyParameters later uses
                    // that column name as the SqlParameter name.
                    foreach (DataRow paramDr in data.Rows)
                    {
                        Type t = null;
                        switch (paramDr["DATA_TYPE"].ToString())
                        {
                            case "datetime":
                                t = typeof(DateTime);
                                break;
                            case "int":
                                t = typeof(Int32);
                                break;
                            default:
                                t = typeof(String);
                                break;
                        }

                        data.Columns.Add(new DataColumn(paramDr["Parameter_Name"] as string, t));
                    }

                    // The two query columns are removed from the last one back. Removing index 0
                    // first would shift DATA_TYPE to index 0, and index 1 would then hit the first
                    // parameter column.
                    data.Columns.RemoveAt(1);
                    data.Columns.RemoveAt(0);

                    return data;
                }
                catch (Exception ex)
                {
                    conn.Close();
                    LogEvent(ex.ToString(), EventLevel.Errored);
                    throw new DatasourceException("Unable to retrieve query data source", ex);
                }
            }
            else
            {
                // For tables the filterable fields are just the schema columns, so no criteria are
                // passed.
                return await GetSchemaAsync(connectionString, query, null, auth, properties);
            }
        }

        #region DatasourceConnector Members

        /// <summary>
        /// Fixed identity under which this connector is listed, with the display name "SQL Server".
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("20E42337-3958-4AA2-B572-03826E1DC314"),
            Name = "SQL Server"
        };

        /// <summary>
        /// Offers the two object types, built from the same GUID constants that the other methods
        /// compare against.
        /// </summary>
        public override ObjectType[] ObjectTypes()
        {
            return new ObjectType[] { new ObjectType(new Guid(TABLE_GUID), "TableView", false, true, true), new ObjectType(new Guid(PROC_GUID), "StoredProcedure", false, false, false) };
        }

        /// <summary>
        /// Opens and closes one connection with the merged credentials. It returns true on success;
        /// a failed open is logged and rethrown, so the method never returns false.
        /// </summary>
        public async override Task<bool> TestConnectionAsync(string connectionString, Authentication auth, DatasourceProperties properties)
        {
            bool success = false;

            ReplaceCredentials(ref connectionString, auth);

            SqlConnection conn = new SqlConnection(connectionString);
            success = false;
            try
            {
                await conn.OpenAsync();
                success = true;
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

            return success;
        }

        /// <summary>
        /// Lists object names that start with prefixText, sorted by name. The procedure type lists
        /// procedures; every other type lists INFORMATION_SCHEMA.TABLES, which covers tables and
        /// views. The prefix is bound as a parameter, but LIKE still treats any % or _ in it as
        /// wildcards. A failed open returns an empty array; a failed query is logged and returns
        /// the names read so far.
        /// </summary>
        public async override Task<string[]> ObjectListAsync(string connectionString, string prefixText, Guid objectType, Authentication auth, DatasourceProperties properties)
        {
            List<string> answer = new List<string>();
            string sql = null;

            ReplaceCredentials(ref connectionString, auth);

            SqlConnection conn = new SqlConnection(connectionString);

            try
            {
                await conn.OpenAsync();
            }
            catch
            {
                return answer.ToArray();
            }

            string fieldName;
            if (objectType.ToString().Equals(PROC_GUID, StringComparison.OrdinalIgnoreCase))
            {
                sql = "SELECT SPECIFIC_NAME FROM INFORMATION_SCHEMA.ROUTINES WHERE ROUTINE_TYPE = 'PROCEDURE' AND SPECIFIC_NAME LIKE @Prefix + '%' ORDER BY SPECIFIC_NAME;";
                fieldName = "SPECIFIC_NAME";
            }
            else
            {
                sql = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME LIKE @Prefix + '%' ORDER BY TABLE_NAME;";
                fieldName = "TABLE_NAME";
            }

            try
            {
                SqlCommand cmd = new SqlCommand(sql, conn);
                cmd.Parameters.AddWithValue("@Prefix", prefixText);
                cmd.CommandTimeout = 60;

                using (SqlDataReader reader = await cmd.ExecuteReaderAsync(CommandBehavior.CloseConnection))
                {
                    while (reader.Read())
                    {
                        answer.Add(reader[fieldName] as string);
                    }
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                conn.Close();
            }

            return answer.ToArray();
        }

        /// <summary>
        /// Tables get the base connector's comparison list. Procedures and any other type get only
        /// Equals, matching ApplyParameters, which passes each value straight into a parameter.
        /// </summary>
        public override List<Cybevex.Model.ComparisonType> SupportedFilterComparisons(Guid objectType)
        {
            if (objectType.ToString().Equals(TABLE_GUID, StringComparison.OrdinalIgnoreCase))
            {
                return base.SupportedFilterComparisons(objectType);
            }

            return new List<ComparisonType>() { ComparisonType.Equals };
        }

        /// <summary>
        /// Cuts the argument part off an object text: "dbo.P(1,2)" gives "dbo.P", and with trimAll
        /// it gives "P". The cut happens only when both ( and ) occur; a name without them is used
        /// whole.
        /// </summary>
        protected string GetSpName(string query, bool trimAll)
        {
            string spName = null;
            if (query.Contains("(") && query.Contains(")"))
            {
                spName = query.Substring(0, query.IndexOf('('));
            }
            else
            {
                spName = query;
            }

            if (trimAll)
            {
                int pos = spName.LastIndexOf('.');
                if (pos >= 0)
                {
                    return spName.Substring(pos + 1);
                }
            }

            return spName;
        }

        /// <summary>
        /// ReplaceCredentials edits the connection string only when a username is supplied, so an
        /// empty username leaves the connection string unchanged.
        /// </summary>
        public override List<AuthenticationMode> SupportedAuthenticationModes()
        {
            return new List<AuthenticationMode> { AuthenticationMode.UserNameAndPassword, AuthenticationMode.Windows };
        }

        #endregion
    }
}

/*
 * Connects the extension framework to an OLE DB source, running either a table/view query or a
 * stored procedure. Each public operation first merges any supplied credentials into the
 * connection string and opens an OleDbConnection. The query's object type, compared with
 * TABLE_GUID or PROC_GUID, then picks the path. Table queries become SELECT * FROM statements
 * whose WHERE clause is built recursively from a DataFilter tree, using the table's cached schema
 * to decide how each value is typed, quoted or bound as a positional ? parameter. Stored
 * procedures run by name, with parameters read from INFORMATION_SCHEMA.PARAMETERS, cached, and
 * filled from the filter in declared order. Identifier bracketing with escaping applies only when
 * the connection string mentions SQLOLEDB.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.OleDb;
using System.Globalization;
using System.Threading;
using System.Threading.Tasks;
using Cybevex.Extension;
using Cybevex.Extension.Datasource;
using Cybevex.Model;
using Cybevex.QAWizard;

namespace Cybevex.Extension.DatasourceBuiltin
{
    /// <summary>
    /// Datasource connector for OLE DB providers. Its connection, command and data-fetching methods
    /// rely on helpers shared between the table and stored-procedure paths, and on one process-wide
    /// cache.
    /// </summary>
    public class OleDBDatasource : DatasourceConnector
    {
        // Every object requires a unique ID, you can generate these with Tools->Create GUID
        protected const string TABLE_GUID = "d3ca3c10-8cd3-49bb-962a-13f0b12359e2";
        /// <summary>
        /// Compared case-insensitively with the text of a Guid, so it must stay in the hyphenated
        /// form Guid.ToString produces. Every query method checks it before TABLE_GUID to choose
        /// the stored-procedure path.
        /// </summary>
        private const string PROC_GUID = "a47a1514-70ad-4684-a255-ebf5b07467d7";

        /// <summary>
        /// MemoryCache.Default is shared across the whole process, not per instance, so schema and
        /// parameter tables cached here are visible to every OleDBDatasource object whose key
        /// matches.
        /// </summary>
        private System.Runtime.Caching.ObjectCache m_Cache = System.Runtime.Caching.MemoryCache.Default;

        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity()
        {
            Id = new Guid("BE142105-EE3F-410E-9A17-B813803B88C7"),
            Name = "OLEDB",
        };

        /// <summary>
        /// Returns the column schema for a table query, reusing a cached copy for up to ten
        /// seconds. On a miss it calls GetSchemaAsync and stores the result. Two concurrent misses
        /// each query the source, and the later Set replaces the earlier entry.
        /// </summary>
        private async Task<DataTable> GetSchemaCachedAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            // Key is the connection string's hash, then the query text, then the object type Guid
            // text. GetAvailableFilterFieldsCachedAsync builds keys the same way; the object type
            // part keeps procedure and table entries apart.
            var cacheKey = connectionString.GetHashCode().ToString() + query.DataObjectQuery + query.ObjectType.ToString();
            var schema = (DataTable)m_Cache[cacheKey];
            if (schema == null)
            {
                schema = await GetSchemaAsync(connectionString, query, criteria, auth, properties);
                var policy = new System.Runtime.Caching.CacheItemPolicy();
                // Absolute, not sliding, expiry: an entry is dropped ten seconds after it is
                // stored even if it is read constantly, so schema changes are picked up within
                // that window.
                policy.AbsoluteExpiration = System.DateTimeOffset.UtcNow.AddSeconds(10);
                m_Cache.Set(cacheKey, schema, policy);
            }

            return schema;
        }

        /// <summary>
        /// For tables, returns an empty DataTable whose columns describe the source. For stored
        /// procedures it runs the procedure and returns its full result set. Callers such as
        /// BuildSQL use the column DataType values to decide quoting.
        /// </summary>
        public override async Task<DataTable> GetSchemaAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            // By the time this runs from GetDataAsync, credentials are already in the string.
            // ReplaceCredentials then finds the keys and overwrites them in place rather than
            // appending duplicates.
            ReplaceCredentials(ref connectionString, auth);
            // Open the database connection
            OleDbConnection conn;
            try
            {
                conn = new OleDbConnection(connectionString);
                await conn.OpenAsync();
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                // Opening failures are logged and wrapped, so callers only ever see a
                // DatasourceException from this step.
                throw new DatasourceException("Unable to open connection to data source", ex);
            }

            var dt = new DataTable();
            try
            {
                // Stored procedures have no table schema, so the procedure is executed and the
                // loaded rows' columns serve as the field list.
                if (query.ObjectType.ToString().Equals(PROC_GUID, StringComparison.OrdinalIgnoreCase))
                {
                    // Parentheses in the stored query text become spaces, turning a call form such
                    // as "dbo.Proc(1,2)" into "EXEC dbo.Proc 1,2 " so any arguments written in the
                    // query are passed positionally.
                    OleDbCommand command = new OleDbCommand("EXEC " + query.DataObjectQuery.Replace("(", " ").Replace(")", " "), conn);
                    command.CommandTimeout = 60;

                    // Get the data
                    using (DbDataReader rdr = await command.ExecuteReaderAsync(CommandBehavior.CloseConnection))
                    {
                        // CommandBehavior.CloseConnection closes conn when the reader is disposed
                        // at the end of this using block, so this branch needs no explicit Close.
                        dt.Load(rdr);
                    }

                    return dt;
                }

                // Retrieve the schema
                var adapter = new OleDbDataAdapter(new OleDbCommand("SELECT * FROM " + FixTableName(query.DataObjectQuery, connectionString), conn) { CommandTimeout = 60 });
                // SchemaType.Source fills column names and types without reading any rows, keeping
                // the SELECT * cheap.
                adapter.FillSchema(dt, SchemaType.Source);
                // The adapter path did not use CloseConnection, so the connection is closed
                // explicitly before returning.
                conn.Close();
                
                return dt;
            }
            catch (Exception ex)
            {
                // Closes the connection on any failure after opening, so a bad query does not
                // leave it open.
                conn.Close();
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve data source fields", ex);
            }
        }

        /// <summary>
        /// Loads all matching rows into memory. Procedures are called with parameters bound from
        /// the filter; tables use a generated SELECT with a WHERE clause.
        /// </summary>
        public override async Task<DataTable> GetDataAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            // Create a table in which to store the data
            DataTable dt = new DataTable();
            // Credentials are applied before the cached helpers run, so their cache keys hash the
            // credential-bearing string.
            ReplaceCredentials(ref connectionString, auth);
            // Create the command
            OleDbConnection conn;
            try
            {
                conn = new OleDbConnection(connectionString);
                await conn.OpenAsync();
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to open connection to data source", ex);
            }
            string strCommand;
            try
            {
                OleDbCommand command;
                if (query.ObjectType.ToString().Equals(PROC_GUID, StringComparison.OrdinalIgnoreCase))
                {
                    // false keeps any schema prefix such as "dbo." in the name; only the argument
                    // list in parentheses is dropped.
                    strCommand = GetSpName(query.DataObjectQuery, false);
                    command = new OleDbCommand(strCommand, conn);
                    // With CommandType.StoredProcedure, the parameters added next are bound
                    // positionally to the procedure's declared parameters.
                    command.CommandType = CommandType.StoredProcedure;

                    // The returned table has one column per procedure parameter in ordinal order.
                    // ApplyParameters depends on that order to line values up with the procedure's
                    // parameters.
                    var paramsOrder = await GetAvailableFilterFieldsCachedAsync(connectionString, query, auth, properties);
                    ApplyParameters(ref command, paramsOrder, criteria);
                }
                else
                {
                    command = new OleDbCommand();
                    command.Connection = conn;

                    // The schema tells ComparisonSQL each column's DataType. Without it, every
                    // filter on a known column would fall into the untyped guessing branch.
                    var fields = await GetSchemaCachedAsync(connectionString, query, criteria, auth, properties);
                    // BuildSQL adds its ? parameters to this same command, so the command must
                    // exist and have its connection set before the call.
                    strCommand = BuildSQL(query.DataObjectQuery, criteria, command, fields);
                    command.CommandText = strCommand;
                }
                // Set after both branches so the 60-second limit covers procedure and table
                // commands alike.
                command.CommandTimeout = 60;

                // Get the data    
                using (var rdr = await command.ExecuteReaderAsync(CommandBehavior.CloseConnection))
                {
                    // The CloseConnection reader closes conn when this using block ends, on both
                    // success and exception.
                    dt.Load(rdr);
                }

                return dt;   
            }
            catch (Exception ex)
            {
                // Reached for failures in parameter lookup, SQL building or execution; the
                // connection is closed here because no reader took ownership of it.
                conn.Close();
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve query data source", ex);
            }
        }

        /// <summary>
        /// Returns an open reader instead of a loaded table. CloseConnection hands the connection
        /// to the reader, so the caller must dispose the reader to close it.
        /// </summary>
        public override async Task<System.Data.IDataReader> GetDataReaderAsync(string connectionString,
            Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {            
            string strCommand = null;

            ReplaceCredentials(ref connectionString, auth);

            // Create the command
            OleDbConnection conn;
            try
            {
                conn = new OleDbConnection(connectionString);
                await conn.OpenAsync();
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to open connection to data source", ex);
            }

            try
            {
                OleDbCommand command;
                if (query.ObjectType.ToString().Equals(PROC_GUID, StringComparison.OrdinalIgnoreCase))
                {
                    strCommand = GetSpName(query.DataObjectQuery, false);
                    command = new OleDbCommand(strCommand, conn);
                    command.CommandTimeout = 60;
                    command.CommandType = CommandType.StoredProcedure;

                    var paramsOrder = await GetAvailableFilterFieldsCachedAsync(connectionString, query, auth, properties);
                    ApplyParameters(ref command, paramsOrder, criteria);

                    // On success the connection stays open and belongs to the returned reader.
                    return await command.ExecuteReaderAsync(CommandBehavior.CloseConnection);
                }
                else if (query.ObjectType.ToString().Equals(TABLE_GUID, StringComparison.OrdinalIgnoreCase))
                {
                    command = new OleDbCommand();
                    command.CommandTimeout = 60;
                    command.Connection = conn;

                    var fields = await GetSchemaCachedAsync(connectionString, query, criteria, auth, properties);
                    strCommand = BuildSQL(query.DataObjectQuery, criteria, command , fields);
                    command.CommandText = strCommand;

                    // Get the data
                    // SequentialAccess cannot be easily gotten working, as additional booleans
                    // have to be passed around in the fillers. Also this affects stored
                    // procedures. As end of query data should be written after last fill,
                    // there shouldn't be much of a memory issue.
                    return await command.ExecuteReaderAsync(CommandBehavior.CloseConnection);
                }
                else
                {
                    // Thrown inside the try, so the catch below closes the connection and wraps it
                    // a second time as "Unable to retrieve query data source".
                    throw new DatasourceException("Object Type doesn't support multiple rows");
                }
            }
            catch (Exception ex)
            {
                conn.Close();
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve query data source", ex);
            }
        }

        /// <summary>
        /// Produces "SELECT * FROM &lt;table&gt;" plus an optional WHERE clause. Each value bound
        /// as a parameter is added to command while the text is built, so text and Parameters stay
        /// in step.
        /// </summary>
        protected string BuildSQL(string query, DataFilter criteria, OleDbCommand command, DataTable fields)
        {
            string strWhereClause = "";

            // Post-incremented by each parameter added, so the first parameter is named "@p-1",
            // then "@p0", "@p1". OLE DB binds ? markers by position, so only the order of
            // additions matters.
            int i = - 1;

            // Build the where clause
            if ((criteria != null))
            {
                // A filter tree that yields no clauses (only empty groups or comparisons with null
                // values) returns "", and then no WHERE keyword is added.
                strWhereClause = ApplyWhereClauseRecursive(criteria, command, fields, ref i);

                if (!string.IsNullOrEmpty(strWhereClause))
                {
                    strWhereClause = " WHERE " + strWhereClause;
                }
            }

            // With command null, the connection string is null and FixTableName returns the name
            // unchanged.
            return "SELECT * FROM " + FixTableName(query, command?.Connection?.ConnectionString) + strWhereClause;
        }

        /// <summary>
        /// Walks the filter tree depth-first. Groups join their children's clauses with AND or OR
        /// inside parentheses, and leaves become single comparisons. paramIndex is shared by ref so
        /// numbering continues across the whole tree.
        /// </summary>
        protected string ApplyWhereClauseRecursive(DataFilter criteria, OleDbCommand command, DataTable fields, ref int paramIndex)
        {
            string strWhereClause = "";

            try
            {
                if (criteria.DataFilterType == ClauseType.AllOf ||
                    criteria.DataFilterType == ClauseType.AnyOf)
                {
                    string strSubClause = "";

                    string tempSubClause = null;
                                        
                    //check each clause
                    foreach (DataFilter subFilter in criteria.SubFilters)
                    {
                        // Children are visited in list order, and each adds its parameters during
                        // this call, so ? markers and Parameters entries appear in the same
                        // left-to-right order.
                        tempSubClause = ApplyWhereClauseRecursive(subFilter, command, fields, ref paramIndex);

                        if (!string.IsNullOrEmpty(tempSubClause))
                        {
                            //added AND for next
                            if (criteria.DataFilterType == ClauseType.AllOf)
                            {
                                strSubClause += tempSubClause + " AND ";
                            }
                            else
                            {
                                // The two spaces make this separator five characters long, the
                                // same as " AND ", so the single trim below works for both group
                                // types.
                                strSubClause += tempSubClause + "  OR ";
                            }
                        }
                    }

                    // Removes the trailing five-character separator, e.g. "a = ? AND b = ? AND "
                    // becomes "(a = ? AND b = ?)". A group whose children all produced nothing
                    // yields "" and is dropped by its parent.
                    if (strSubClause.Length > 0)
                    {
                        //add brackets around subclause
                        strWhereClause = "(" + strSubClause.Substring(0, (strSubClause.Length - 5)) + ")";
                    }
                }
                else if (criteria.DataFilterType == ClauseType.Comparison && criteria.FieldValue != null)
                {
                    // Comparisons with a null FieldValue produce no clause, which effectively
                    // removes that filter from the query.
                    strWhereClause = ComparisonSQL(criteria, command, fields, ref paramIndex);
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                // Rethrown after logging so the calling data method wraps it as a
                // DatasourceException.
                throw;
            }

            return strWhereClause;
        }

        /// <summary>
        /// Builds one "field operator value" fragment. Columns found in the schema are treated by
        /// their declared type. Unknown columns fall back to guessing from the value text, but only
        /// when a command exists to bind parameters; otherwise they produce "".
        /// </summary>
        protected virtual string ComparisonSQL(DataFilter criteria, OleDbCommand command, DataTable fields, ref int paramIndex)
        {
            string strWhereClause = null;           
            
            bool boolFieldBeforeClause = true;

            if (fields.Columns.Contains(criteria.FieldName))
            {
                DataColumn column = fields.Columns[criteria.FieldName];

                // Only an int column with numeric text takes the unquoted path, where
                // GetComparisonTypeSignVal may write the value inline with quotes doubled instead
                // of binding it.
                if (column.DataType == typeof(int) && Microsoft.VisualBasic.Information.IsNumeric(criteria.FieldValue))
                {
                    //is number, no quotes needed, try convert to number
                    strWhereClause = GetComparisonTypeSignVal(criteria, out boolFieldBeforeClause, false, command, ref paramIndex);
                }
                else if (column.DataType == typeof(DateTime) && Microsoft.VisualBasic.Information.IsDate(criteria.FieldValue))
                {
                    // FieldValue is overwritten with the normalised text before building the
                    // comparison, so the filter object carries the reformatted value afterwards.
                    criteria.FieldValue = DateTime.Parse(criteria.FieldValue, CultureInfo.CurrentCulture)
                        .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.CurrentCulture);
                    strWhereClause = GetComparisonTypeSignVal(criteria, out boolFieldBeforeClause, true, command,
                        ref paramIndex);
                }
                else if (column.DataType == typeof(Guid) && !Guid.TryParse(criteria.FieldValue, out _))
                {
                    // An int-free Guid column given unparseable text is compared against the
                    // all-zero Guid text instead.
                    criteria.FieldValue = "00000000-0000-0000-0000-000000000000";
                    strWhereClause = GetComparisonTypeSignVal(criteria, out boolFieldBeforeClause, true, command, ref paramIndex);
                }
                else if (criteria.FieldValue.IndexOf('%') > -1)
                {
                    // A value containing % is matched with LIKE whatever CompareType says, letting
                    // the user supply their own wildcards.
                    if (command != null)
                    {
                        strWhereClause = " like ?";
                        command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), criteria.FieldValue);
                    }
                    else
                    {
                        // Without a command there is nowhere to bind a parameter, so the value is
                        // written inline.
                        strWhereClause = " like '" + criteria.FieldValue + "'";
                    }
                }
                else
                {
                    strWhereClause = GetComparisonTypeSignVal(criteria, out boolFieldBeforeClause, true, command, ref paramIndex);
                }
            }
            else if (command != null)
            {
                // Fallback for fields missing from the schema: the value's own text decides
                // numeric, date, wildcard or quoted handling.
                if (Microsoft.VisualBasic.Information.IsNumeric(criteria.FieldValue))
                {
                    //is number, no quotes needed, try convert to number
                    strWhereClause = GetComparisonTypeSignVal(criteria, out boolFieldBeforeClause, false, command, ref paramIndex);
                }
                else if (Microsoft.VisualBasic.Information.IsDate(criteria.FieldValue))
                {
                    criteria.FieldValue = DateTime.Parse(criteria.FieldValue, CultureInfo.CurrentCulture)
                        .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.CurrentCulture);
                    strWhereClause = GetComparisonTypeSignVal(criteria, out boolFieldBeforeClause, true, command, ref paramIndex);
                }
                else if (criteria.FieldValue.IndexOf('%') > -1)
                {
                    strWhereClause = " like ?";
                    command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), criteria.FieldValue);
                }
                else
                {
                    strWhereClause = GetComparisonTypeSignVal(criteria, out boolFieldBeforeClause, true, command, ref paramIndex);
                }
            }

            // An empty fragment means the comparison could not be built, and "" is returned so the
            // parent group skips it.
            if (!string.IsNullOrEmpty(strWhereClause))
            {
                if (boolFieldBeforeClause)
                {
                    return FixFieldName(criteria.FieldName, command?.Connection?.ConnectionString) + strWhereClause;
                }
                else
                {
                    // ContainedIn and NotContainedIn reverse the operands: the value is tested
                    // against the field wrapped in wildcards, e.g. "? like '%'+[Name]+'%'".
                    return strWhereClause + " '%'+" + FixFieldName(criteria.FieldName, command?.Connection?.ConnectionString) + "+'%'";
                }
            }
            else
            {
                return "";
            }
        }

        /// <summary>
        /// Adds one parameter per column of paramsOrder, in order, so positional binding matches
        /// the procedure's declaration. Parameters with no matching filter, or a filter with a null
        /// value, are added with no value set.
        /// </summary>
        private void ApplyParameters(ref OleDbCommand command, DataTable paramsOrder, DataFilter criteria)
        {
            Type dateTimeType = typeof(DateTime);
            try
            {
                // With no criteria, no parameters are added at all.
                if ((criteria != null))
                {
                    foreach (DataColumn column in paramsOrder.Columns)
                    {
                        // FindByFieldName matches on the column name taken from
                        // INFORMATION_SCHEMA, so filter field names must match the procedure's
                        // parameter names.
                        var matchingFilter = criteria.FindByFieldName(column.ColumnName);
                        if (matchingFilter != null)
                        {
                            if (matchingFilter.FieldValue != null)
                            {
                                if (column.DataType == dateTimeType && Microsoft.VisualBasic.Information.IsDate(matchingFilter.FieldValue))
                                {
                                    // Date values are normalised to "yyyy-MM-dd HH:mm:ss" text
                                    // before being bound; the filter object is updated with that
                                    // text too.
                                    matchingFilter.FieldValue = DateTime.Parse(matchingFilter.FieldValue, CultureInfo.CurrentCulture)
                                        .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.CurrentCulture);
                                    command.Parameters.AddWithValue(column.ColumnName, matchingFilter.FieldValue);
                                }
                                else
                                {
                                    command.Parameters.AddWithValue(column.ColumnName, matchingFilter.FieldValue);
                                }
                            }
                            else
                            {
                                command.Parameters.Add(new OleDbParameter() { ParameterName = column.ColumnName });
                            }
                        }
                        else
                        {
                            command.Parameters.Add(new OleDbParameter() { ParameterName = column.ColumnName });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Failures are logged but not rethrown, so the command may run with only the
                // parameters added before the error.
                LogEvent(ex.ToString(), EventLevel.Errored);
            }
        }

        /// <summary>
        /// Maps CompareType to an SQL operator fragment. When command is non-null, most cases add
        /// the value as a parameter and advance paramIndex. fieldBeforeClause is set false only for
        /// the two ContainedIn cases, which place the value before LIKE.
        /// </summary>
        protected string GetComparisonTypeSignVal(DataFilter multiAnswer, out bool fieldBeforeClause,
            bool isQuoted, OleDbCommand command, ref int paramIndex)
        {
            fieldBeforeClause = true;

            switch (multiAnswer.CompareType)
            {
                case ComparisonType.BeginsWith:
                    if (command != null)
                    {
                        command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), multiAnswer.FieldValue);
                        // "? + '%'" relies on + concatenating strings in the provider's SQL
                        // dialect; the wildcard is appended in SQL, not in the bound value.
                        return " like ? + '%'";
                    }
                    else
                    {
                        return " like '" + multiAnswer.FieldValue + "%'";
                    }
                case ComparisonType.Contains:
                    if (command != null)
                    {
                        command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), multiAnswer.FieldValue);
                        return " like '%' + ? + '%'";
                    }
                    else
                    {
                        return " like '%" + multiAnswer.FieldValue + "%'";
                    }
                case ComparisonType.NotContain:
                    if (command != null)
                    {
                        command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), multiAnswer.FieldValue);
                        return " not like '%' + ? + '%'";
                    }
                    else
                    {
                        return " not like '%" + multiAnswer.FieldValue + "%'";
                    }
                case ComparisonType.EndsWith:
                    if (command != null)
                    {
                        command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), multiAnswer.FieldValue);
                        return " like '%' + ?";
                    }
                    else
                    {
                        return " like '%" + multiAnswer.FieldValue + "'";
                    }
                case ComparisonType.GreaterThan:
                    // A non-numeric date value is written inline as a literal and never bound, so
                    // paramIndex is unchanged in this branch.
                    if (!Microsoft.VisualBasic.Information.IsNumeric(multiAnswer.FieldValue)
                        && Microsoft.VisualBasic.Information.IsDate(multiAnswer.FieldValue))
                    {
                        // "Greater than day D" becomes ">= midnight of D+1", so any time on D
                        // itself is excluded, e.g. a 14:30 value still starts the range at the
                        // next midnight.
                        return " >= '" + Convert.ToDateTime(multiAnswer.FieldValue).Date.AddDays(1)
                                .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    else if (isQuoted)
                    {
                        if (command != null)
                        {
                            command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), multiAnswer.FieldValue);
                            return " > ?";
                        }
                        else
                        {
                            return " > '" + multiAnswer.FieldValue + "'";
                        }
                    }
                    else
                    {
                        // Unquoted branch: the value goes inline as written, with any single quote
                        // doubled by EscapeText.
                        return " > " + EscapeText(multiAnswer.FieldValue);
                    }
                case ComparisonType.GreaterThanOrEquals:
                    if (!Microsoft.VisualBasic.Information.IsNumeric(multiAnswer.FieldValue)
                        && Microsoft.VisualBasic.Information.IsDate(multiAnswer.FieldValue))
                    {
                        // ">= day D" compares from midnight at the start of D, dropping the time
                        // part of the value.
                        return " >= '" + Convert.ToDateTime(multiAnswer.FieldValue).Date
                                .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    else if (isQuoted)
                    {
                        if (command != null)
                        {
                            command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), multiAnswer.FieldValue);
                            return " >= ?";
                        }
                        else
                        {
                            return " >= '" + multiAnswer.FieldValue + "'";
                        }
                    }
                    else
                    {
                        return " >= " + EscapeText(multiAnswer.FieldValue);
                    }
                case ComparisonType.LessThan:
                    if (!Microsoft.VisualBasic.Information.IsNumeric(multiAnswer.FieldValue)
                        && Microsoft.VisualBasic.Information.IsDate(multiAnswer.FieldValue))
                    {
                        // "< day D" excludes all of D by comparing against its midnight.
                        return " < '" + Convert.ToDateTime(multiAnswer.FieldValue).Date
                                .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    else if (isQuoted)
                    {
                        if (command != null)
                        {
                            command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), multiAnswer.FieldValue);
                            return " < ?";
                        }
                        else
                        {
                            return " < '" + multiAnswer.FieldValue + "'";
                        }
                    }
                    else
                    {
                        return " < " + EscapeText(multiAnswer.FieldValue);
                    }
                case ComparisonType.LessThanOrEquals:
                    if (!Microsoft.VisualBasic.Information.IsNumeric(multiAnswer.FieldValue)
                        && Microsoft.VisualBasic.Information.IsDate(multiAnswer.FieldValue))
                    {
                        // "<= day D" becomes "< midnight of D+1", so every time on D is included.
                        return " < '" + Convert.ToDateTime(multiAnswer.FieldValue).Date.AddDays(1)
                                .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    else if (isQuoted)
                    {
                        if (command != null)
                        {
                            command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), multiAnswer.FieldValue);
                            return " <= ?";
                        }
                        else
                        {
                            return " <= '" + multiAnswer.FieldValue + "'";
                        }
                    }
                    else
                    {
                        return " <= " + EscapeText(multiAnswer.FieldValue);
                    }
                case ComparisonType.NotEqualTo:
                    if (!Microsoft.VisualBasic.Information.IsNumeric(multiAnswer.FieldValue)
                        && Microsoft.VisualBasic.Information.IsDate(multiAnswer.FieldValue))
                    {
                        // Excludes the whole day, from 00:00:00 up to 23:59:59 of D, built as
                        // midnight of D+1 minus one second.
                        return " not between '" + Convert.ToDateTime(multiAnswer.FieldValue).Date
                                   .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) +
                               "' and '" + Convert.ToDateTime(multiAnswer.FieldValue).Date.AddDays(1).AddSeconds(-1)
                                   .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    else if (isQuoted)
                    {
                        if (command != null)
                        {
                            command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), multiAnswer.FieldValue);
                            return " <> ?";
                        }
                        else
                        {
                            return " <> '" + multiAnswer.FieldValue + "'";
                        }
                    }
                    else
                    {
                        return " <> " + EscapeText(multiAnswer.FieldValue);
                    }
                case ComparisonType.ContainedIn:
                    // The caller puts this fragment before the field, so the value side is the
                    // LIKE subject.
                    fieldBeforeClause = false;
                    if (command != null)
                    {
                        command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), multiAnswer.FieldValue);
                        return "? like ";
                    }
                    else
                    {
                        return "'" + multiAnswer.FieldValue + "' like ";
                    }
                case ComparisonType.NotContainedIn:
                    fieldBeforeClause = false;
                    if (command != null)
                    {
                        command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), multiAnswer.FieldValue);
                        return "? not like ";
                    }
                    else
                    {
                        return "'" + multiAnswer.FieldValue + "' not like ";
                    }
                default:
                    if (!Microsoft.VisualBasic.Information.IsNumeric(multiAnswer.FieldValue)
                        && Microsoft.VisualBasic.Information.IsDate(multiAnswer.FieldValue))
                    {
                        // Equality on a date matches the whole day, between 00:00:00 and 23:59:59
                        // of that date, instead of one exact instant.
                        return " between '" + Convert.ToDateTime(multiAnswer.FieldValue).Date
                                   .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) +
                               "' and '" + Convert.ToDateTime(multiAnswer.FieldValue).Date.AddDays(1).AddSeconds(-1)
                                   .ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + "'";
                    }
                    else if (isQuoted)
                    {
                        if (command != null)
                        {
                            command.Parameters.AddWithValue("@p" + (paramIndex++).ToString(), multiAnswer.FieldValue);
                            // No leading space; the field name is prepended directly, giving e.g.
                            // "[Name]= ?".
                            return "= ?";
                        }
                        else
                        {
                            return "= '" + multiAnswer.FieldValue + "'";
                        }
                    }
                    else
                    {
                        return " = " + EscapeText(multiAnswer.FieldValue);
                    }
            }
        }

        /// <summary>
        /// Doubles each single quote so the text can sit inside an SQL literal, e.g. O'Neil becomes
        /// O''Neil.
        /// </summary>
        protected string EscapeText(string value)
        {
            return value.Replace("'", "''");
        }

        /// <summary>
        /// With a non-empty username, overwrites any user and password keys already in the
        /// connection string and appends whichever is missing. With an empty username the string is
        /// left unchanged, which is the Windows authentication case.
        /// </summary>
        protected void ReplaceCredentials(ref string connectionString, Authentication auth)
        {
            if (!string.IsNullOrEmpty(auth.Username))
            {
                var userFound = false;
                var passFound = false;

                // Each of the four keys handled below ends in "d=", so a string without that text
                // cannot contain any of them and skips the split.
                if (connectionString.IndexOf("d=", StringComparison.OrdinalIgnoreCase) > -1)
                {
                    // Connection string has password, check that it is isn't empty.      
                    // A ';' inside a quoted value does not end the value.
                    var connectionStringParts = System.Text.RegularExpressions.Regex.Split(connectionString, ";(?=(?:[^\"]*\"[^\"]*\")*[^\"]*$)");
                    for (int i = 0; i < connectionStringParts.Length; i++)
                    {
                        // Leading spaces are trimmed only for matching; the whole part is
                        // replaced, so "  pwd=x" becomes "Pwd=" plus the quoted password.
                        var temp = connectionStringParts[i].TrimStart();
                        if (temp.StartsWith("user id=", StringComparison.OrdinalIgnoreCase))
                        {
                            connectionStringParts[i] = "User Id=" + SqlServerDatasource.QuoteValue(auth.Username);
                            userFound = true;
                        }
                        else if (temp.StartsWith("uid=", StringComparison.OrdinalIgnoreCase))
                        {
                            connectionStringParts[i] = "UId=" + SqlServerDatasource.QuoteValue(auth.Username);
                            userFound = true;
                        }
                        else if (temp.StartsWith("password=", StringComparison.OrdinalIgnoreCase))
                        {
                            connectionStringParts[i] = "Password=" + SqlServerDatasource.QuoteValue(auth.Password);
                            passFound = true;
                        }
                        else if (temp.StartsWith("pwd=", StringComparison.OrdinalIgnoreCase))
                        {
                            connectionStringParts[i] = "Pwd=" + SqlServerDatasource.QuoteValue(auth.Password);
                            passFound = true;
                        }
                    }

                    if (userFound || passFound)
                    {
                        // Rejoined only when something changed; otherwise the original string is
                        // kept as is.
                        connectionString = string.Join(";", connectionStringParts);
                    }
                }

                // Example: "Provider=P;Pwd=a" with a username becomes
                // "Provider=P;Pwd=<quoted>;User Id=<quoted>", since only the user key was missing.
                if (!userFound && !passFound)
                {
                    connectionString += ";User Id=" + SqlServerDatasource.QuoteValue(auth.Username) + ";Password=" + SqlServerDatasource.QuoteValue(auth.Password);
                    return;
                }
                else if (!userFound)
                {
                    connectionString += ";User Id=" + SqlServerDatasource.QuoteValue(auth.Username);
                    return;
                }
                else if (!passFound)
                {
                    connectionString += ";Password=" + SqlServerDatasource.QuoteValue(auth.Password);
                    return;
                }
            }
        }

        /// <summary>
        /// Virtual so subclasses can change quoting. For SQLOLEDB the name is trimmed, inner ']'
        /// doubled and bracketed, e.g. "Order]Id" becomes "[Order]]Id]". Other providers get plain
        /// brackets only when the name holds a space or hyphen, e.g. "First Name" becomes "[First
        /// Name]".
        /// </summary>
        protected virtual string FixFieldName(string value, string connectionString)
        {
            // quoted identifiers currently is only supported for Microsoft SQL Server so it will be quoted for Microsoft SQL Server only
            // more detail: https://docs.microsoft.com/en-us/office/client-developer/outlook/mapi/definition-of-quoted-identifiers
            if (connectionString != null &&
                connectionString.IndexOf("SQLOLEDB", StringComparison.OrdinalIgnoreCase) > -1)
            {
                return "[" + value.Trim().Replace("]", "]]") + "]";
            }
            else if (value.IndexOf(' ') > -1 || value.IndexOf('-') > -1)
            {
                return "[" + value + "]";
            }
            else
            {
                return value;
            }
        }

        /// <summary>
        /// For SQLOLEDB connections, brackets each dot-separated part unless the name is already
        /// fully bracketed. Other providers receive the name unchanged.
        /// </summary>
        protected string FixTableName(string value, string connectionString)
        {
            // quoted identifiers currently is only supported for Microsoft SQL Server so it will be quoted for Microsoft SQL Server only
            // more detail: https://docs.microsoft.com/en-us/office/client-developer/outlook/mapi/definition-of-quoted-identifiers
            if (connectionString != null &&
                connectionString.IndexOf("SQLOLEDB", StringComparison.OrdinalIgnoreCase) > -1)
            {
                // A null name is passed through; without this the Trim below would throw.
                if (value == null)
                {
                    return value;
                }

                value = value.Trim();

                // Wrap with namespace if not already namespaced
                if (value.Length >= 2 && value.IndexOf(']') > -1 && value[0] == '[' && value[value.Length - 1] == ']')
                {
                    // Check if no namespace 
                    if (value.IndexOf(']') == value.Length - 1)
                    {
                        return value;
                    }
                    // Check if the closing bracket the last one? 
                    else
                    {
                        // For "[dbo].[Orders]" removing "].[" leaves "[dboOrders]", whose only ']'
                        // is last, so the already-qualified name is kept.
                        var temp = value.Replace("].[", "");
                        if (temp.IndexOf(']') == temp.Length - 1)
                        {
                            return value;
                        }
                    }
                }

                // Escapes inner ']' first, then turns each dot into "].[", e.g. "dbo.Orders"
                // becomes "[dbo].[Orders]".
                return "[" + value.Replace("]", "]]").Replace(".", "].[") + "]";
            }
            else
            {
                return value;
            }
        }

        /// <summary>
        /// Caches the procedure parameter list (or table schema) for ten seconds, keyed like
        /// GetSchemaCachedAsync, so repeated GetDataAsync calls skip the INFORMATION_SCHEMA query.
        /// </summary>
        private async Task<DataTable> GetAvailableFilterFieldsCachedAsync(string connectionString, Query query, Authentication auth, DatasourceProperties properties)
        {
            var cacheKey = connectionString.GetHashCode().ToString() + query.DataObjectQuery + query.ObjectType.ToString();
            var paramsOrder = (DataTable)m_Cache[cacheKey];
            if (paramsOrder == null)
            {
                paramsOrder = await GetAvailableFilterFieldsAsync(connectionString, query, auth, properties);
                var policy = new System.Runtime.Caching.CacheItemPolicy();
                policy.AbsoluteExpiration = System.DateTimeOffset.UtcNow.AddSeconds(10);
                m_Cache.Set(cacheKey, paramsOrder, policy);
            }

            return paramsOrder;
        }

        /// <summary>
        /// For procedures, returns a table with one typed column per parameter, in ordinal order.
        /// For any other object type, returns the table schema from GetSchemaAsync.
        /// </summary>
        public override async Task<System.Data.DataTable> GetAvailableFilterFieldsAsync(string connectionString, Query query, Authentication auth, DatasourceProperties properties)
        {
            if (query.ObjectType.ToString().Equals(PROC_GUID, StringComparison.OrdinalIgnoreCase))
            {
                string strProcName;
                var dtparam = new DataTable();
                ReplaceCredentials(ref connectionString, auth);

                // Create the command
                OleDbConnection conn;
                try
                {
                    conn = new OleDbConnection(connectionString);
                    await conn.OpenAsync();
                }
                catch (Exception ex)
                {
                    throw new DatasourceException("Unable to open connection to data source", ex);
                }
                try
                {
                    // true strips any schema prefix, since SPECIFIC_NAME holds the bare procedure
                    // name, e.g. "dbo.Proc(@a)" becomes "Proc".
                    strProcName = GetSpName(query.DataObjectQuery, true);

                    // The procedure name is bound as a parameter; ORDER BY ORDINAL_POSITION gives
                    // the declared order that ApplyParameters relies on.
                    OleDbCommand command = new OleDbCommand("SELECT Parameter_Name, DATA_TYPE FROM INFORMATION_SCHEMA.PARAMETERS WHERE SPECIFIC_NAME = ? ORDER BY ORDINAL_POSITION;", conn);
                    command.CommandTimeout = 60;
                    command.CommandType = CommandType.Text;
                    command.Parameters.AddWithValue("@Name", strProcName);

                    // Get the data    
                    using (DbDataReader rdrParam = await command.ExecuteReaderAsync(CommandBehavior.CloseConnection))
                    {
                        dtparam.Load(rdrParam);
                    }

                    foreach (DataRow drParam in dtparam.Rows)
                    {
                        Type columnType = null;

                        // Only "datetime" and "int" get specific types; every other SQL type
                        // becomes a string column, which affects only date handling in
                        // ApplyParameters.
                        switch (drParam["DATA_TYPE"].ToString())
                        {
                            case "datetime":
                                columnType = typeof(DateTime);
                                break;
                            case "int":
                                columnType = typeof(int);
                                break;
                            default:
                                columnType = typeof(string);
                                break;
                        }
                        // Adding columns to dtparam while iterating its Rows is allowed because
                        // only the column collection changes.
                        dtparam.Columns.Add(new DataColumn(drParam["Parameter_Name"] as string, columnType));
                    }
                    // Removes the two loaded columns, index 1 before 0 so the first index stays
                    // valid. The remaining columns are the parameter definitions.
                    dtparam.Columns.RemoveAt(1);
                    dtparam.Columns.RemoveAt(0);
                    return dtparam;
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
                return await GetSchemaAsync(connectionString, query, null, auth, properties);
            }
        }

        /// <summary>
        /// The Guids built here are the same constants the query methods compare against, so they
        /// must stay in sync.
        /// </summary>
        public override ObjectType[] ObjectTypes()
        {
            // The first item in this array is the default when creating a new query.
            return new ObjectType[]
            {
                new ObjectType(new Guid(TABLE_GUID), "TableView", false, true, false),
                new ObjectType(new Guid(PROC_GUID), "StoredProcedure", false, false, false)
            };
        }

        /// <summary>
        /// Returns true when the connection opens; failures are logged and rethrown rather than
        /// returning false. The finally block closes the connection either way.
        /// </summary>
        public override async Task<bool> TestConnectionAsync(string connectionString, Authentication auth, DatasourceProperties properties)
        {
            var returnResult = false;

            ReplaceCredentials(ref connectionString, auth);

            var computedStr = new OleDbConnection(connectionString);
            try
            {
                await computedStr.OpenAsync();
                returnResult = true;
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw ex;
            }
            finally
            {
                computedStr.Close();
            }

            return returnResult;
        }

        /// <summary>
        /// Lists table or procedure names starting with prefixText, used for name lookup.
        /// Connection failures give an empty array, and query failures give whatever names were
        /// read before the error.
        /// </summary>
        public override async Task<string[]> ObjectListAsync(string connectionString, string prefixText, Guid objectType, Authentication auth, DatasourceProperties properties)
        {
            var items = new List<string>();
            string strCommand = null;

            ReplaceCredentials(ref connectionString, auth);

            var computedStr = new OleDbConnection(connectionString);
            try
            {
                await computedStr.OpenAsync();
            }
            catch
            {
                return items.ToArray();
            }

            string fieldName;
            if (objectType.ToString().Equals(PROC_GUID, StringComparison.OrdinalIgnoreCase))
            {
                // "? + '%'" makes the bound prefix a starts-with match, e.g. prefix "Ord" matches
                // "Orders" and "OrdLines".
                strCommand = "SELECT SPECIFIC_NAME FROM INFORMATION_SCHEMA.ROUTINES WHERE ROUTINE_TYPE = 'PROCEDURE' AND SPECIFIC_NAME LIKE ? + '%' ORDER BY SPECIFIC_NAME;";
                fieldName = "SPECIFIC_NAME";
            }
            else
            {
                // Any object type other than the procedure type lists tables from
                // INFORMATION_SCHEMA.TABLES.
                strCommand = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME LIKE ? + '%' ORDER BY TABLE_NAME;";
                fieldName = "TABLE_NAME";
            }

            try
            {

                OleDbCommand command = new OleDbCommand(strCommand, computedStr) { CommandTimeout = 60 };
                command.Parameters.AddWithValue("@Prefix", prefixText);

                // Get the data
                using (DbDataReader rdr = await command.ExecuteReaderAsync(CommandBehavior.CloseConnection))
                {
                    while (rdr.Read())
                    {
                        // A DBNull name is added as null because of the as-cast.
                        items.Add(rdr[fieldName] as string);
                    }
                }

            }
            catch (Exception ex)
            {
                // The error is logged and swallowed, so callers cannot tell a failed lookup from
                // an empty one.
                LogEvent(ex.ToString(), EventLevel.Errored);
                computedStr.Close();
            }

            return items.ToArray();
        }

        /// <summary>
        /// Procedure parameters can only be matched by equality, so only the table type gets the
        /// base class's full comparison list.
        /// </summary>
        public override List<ComparisonType> SupportedFilterComparisons(Guid objectType)
        {
            if (!objectType.ToString().Equals(TABLE_GUID, StringComparison.OrdinalIgnoreCase))
            {
                return new System.Collections.Generic.List<ComparisonType>() { ComparisonType.Equals };
            }

            return base.SupportedFilterComparisons(objectType);
        }

        /// <summary>
        /// Drops any "(...)" argument list from a query's text. With trimAll, also drops everything
        /// up to the last dot, e.g. "dbo.Proc(1)" gives "dbo.Proc" or, trimmed, "Proc".
        /// </summary>
        protected string GetSpName(string query, bool trimAll)
        {
            string strTrimmedSPName = null;

            // Both brackets must be present; text with only "(" is used whole.
            if (query.Contains("(") && query.Contains(")"))
            {
                strTrimmedSPName = query.Substring(0, query.IndexOf('('));
            }
            else
            {
                strTrimmedSPName = query;
            }
            if (trimAll)
            {
                if (strTrimmedSPName.Contains("."))
                {
                    return strTrimmedSPName.Substring(strTrimmedSPName.LastIndexOf('.') + 1);
                }
                else
                {
                    return strTrimmedSPName;
                }
            }
            else
            {
                return strTrimmedSPName;
            }
        }

        /// <summary>
        /// Windows mode relies on ReplaceCredentials leaving the string untouched when no username
        /// is supplied.
        /// </summary>
        public override List<AuthenticationMode> SupportedAuthenticationModes()
        {
            return new List<AuthenticationMode>() { AuthenticationMode.Windows, AuthenticationMode.UserNameAndPassword };
        }

        public OleDBDatasource()
        {
        }
    }
}

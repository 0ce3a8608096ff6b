/*
 * Serves the application's own SQL Server database as a datasource. Each object-type id maps to a
 * database view, a column list and a sort order, and requests against it become SQL text.
 * GetDataAsync and GetDataReaderAsync first complete the caller's filter with a business-unit,
 * task-list-state or current-user condition, then call GetSchemaAsync to learn column types.
 * CreateSQL then builds the SELECT, pivots user or response-metadata custom fields in through LEFT
 * OUTER JOINs, and appends the WHERE text that ApplyWhereClauseRecursiveTalrarixDatasource derives
 * from the filter tree. The project-results type instead loads submissions, hands them to
 * ProjectResults and re-applies the filter in memory. Several steps rewrite their inputs in place,
 * notably query.DataObjectQuery and filter values, so the order of these calls matters.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.Linq;
using System.Threading;
using Cybevex.Common;
using Cybevex.Controller;
using Microsoft.Extensions.Configuration;
using Microsoft.VisualBasic;

using Cybevex.Model;
using Cybevex.Extension.Datasource; 
using Cybevex.QAWizard;
using Microsoft.Practices.ServiceLocation; 

namespace Cybevex.Extension.DatasourceBuiltin
{
    /// <summary>
    /// Overrides the schema, data and comparison hooks of SqlServerDatasource. The guid strings
    /// repeated through this class are the ids published by ObjectTypes. GetViewName, GetOrderSql,
    /// GetLinkList, RequiresUserGuid and GetCustomFieldCheck each switch on them separately, so all
    /// of them need checking when an object type is added or changed.
    /// </summary>
    public class TalrarixDatasource : SqlServerDatasource
    {
        //Views Created in Database Upgrade
        private const string USER_VIEW = "vwUserDetails";
        /// <summary>
        /// The names in this block are the only ones QuoteViewName passes through unquoted, and
        /// GetViewName and GetSelect switch on them. A new view needs an entry in each of those
        /// places to get a column list and a mapping.
        /// </summary>
        private const string GROUP_VIEW = "vwUsersInGroups";
        private const string PROJECT_VIEW = "vwProjectDetails";
        private const string WORKFLOW_VIEW = "vwWorkflowHistory";
        private const string SUBMISSION_VIEW = "vwSubmissions";
        private const string USER_ASSIGNEDTASKS_VIEW = "vwUserAssignedTasks";
        private const string USER_ASSIGNEDANSWERS_VIEW = "vwUserAssignedAnswers";
        private const string USER_GROUPTASKS_VIEW = "vwUserGroupTasks";
        private const string USER_AVAILABLEFORMS_VIEW = "vwUserAvailableForms";
        private const string USER_FORMACTIVITY_VIEW = "vwUserFormActivity";
        private const string USER_ANSWERFILES_VIEW = "vwUserAnswerFiles";
        private const string USER_DOCUMENTS_VIEW = "vwUserDocuments";
        private const string SYSTEM_INPROGRESSTASKS_VIEW = "vwSystemInProgressTasks";
        private const string ANALYTICS_DEVICELOG_VIEW = "vwDeviceLog";
        private const string ANALYTICS_INTERACTIONLOG_VIEW = "vwInteractionLog";
        private const string ANALYTICS_INTERACTIONLOG_DROPOFF_VIEW = "vwInteractionLog_DropOff";
        private const string ANALYTICS_INTERACTIONLOG_SAVE_VIEW = "vwInteractionLog_Save";
        private const string ANALYTICS_INTERACTIONLOG_PAGE_VIEW = "vwInteractionLog_Page";
        private const string ANALYTICS_INTERACTIONLOG_INTERACTIONTIME_VIEW = "vwInteractionLog_InteractionTime";

        /// <summary>
        /// Filter field names the class recognises or injects itself. TaskListStateGuid filters are
        /// turned into an ActionListId lookup, and Template_Id and UserGuid are added as required
        /// comparisons.
        /// </summary>
        private const string TASKLISTSTATENAME = "TaskListStateGuid";
        private const string TEMPLATEID = "Template_Id";
        private const string USERGUID = "UserGuid";
        /// <summary>
        /// Token inside the pivot SQL templates in CreateSQL. Every occurrence is replaced with the
        /// comma-separated, bracket-quoted list of custom field titles for that join.
        /// </summary>
        private const string CUSTOMFIELDPLACEHOLDER = "{{TALRARIXCUSTOMFIELD}}";

        public override bool HasChildTableFields()
        {
            return true;
        }

        /// <summary>
        /// Result of GetCustomFieldCheck: which kind of custom fields an object type takes and the
        /// field titles, grouped by the way CreateSQL pivots them in. The lists stay null when the
        /// type takes no custom fields or when none are defined for the business unit.
        /// </summary>
        private class CustomFieldCheck
        {
            public CustomFieldType CustomFieldType;
            /// <summary>
            /// The lists hold lazy LINQ queries over the controller's collection, so the filtering
            /// and projection run again on every enumeration.
            /// </summary>
            public IEnumerable<string> TextCustomFields;
            public IEnumerable<string> DateCustomFields;
            public IEnumerable<string> BinaryCustomFields;
            public bool HasCustomFields
            {
                get { return HasTextCustomFields || HasDateCustomFields || HasBinaryCustomFields; }
            }
            public bool HasTextCustomFields
            {
                get { return TextCustomFields != null && TextCustomFields.Any(); }
            }
            public bool HasDateCustomFields
            {
                get { return DateCustomFields != null && DateCustomFields.Any(); }
            }
            public bool HasBinaryCustomFields
            {
                get { return BinaryCustomFields != null && BinaryCustomFields.Any(); }
            }

            /// <summary>
            /// SQL forms of the lists: each title is bracket-quoted so it can go straight into a
            /// PIVOT IN list and the matching SELECT list.
            /// </summary>
            public IEnumerable<string> TextCustomFieldsSql
            {
                get { return EscapeBrackets(TextCustomFields); }
            }

            public IEnumerable<string> DateCustomFieldsSql
            {
                get { return EscapeBrackets(DateCustomFields); }
            }

            public IEnumerable<string> BinaryCustomFieldsSql
            {
                get { return EscapeBrackets(BinaryCustomFields); }
            }

            /// <summary>
            /// Union both concatenates and drops repeated titles, so a title present in two lists
            /// appears once, taken in text, binary, date order. Returns an empty sequence when all
            /// three lists are null.
            /// </summary>
            public IEnumerable<string> AllFields
            {
                get
                {
                    IEnumerable<string> fields = Enumerable.Empty<string>();

                    if (TextCustomFields != null)
                    {
                        fields = fields.Union(TextCustomFields);
                    }

                    if (BinaryCustomFields != null)
                    {
                        fields = fields.Union(BinaryCustomFields);
                    }

                    if (DateCustomFields != null)
                    {
                        fields = fields.Union(DateCustomFields);
                    }

                    return fields;
                }
            }

            public IEnumerable<string> AllFieldsSql
            {
                get
                {
                    return EscapeBrackets(AllFields);
                }
            }

            /// <summary>
            /// Doubles every closing bracket and wraps the title. For example, Cost]Centre becomes
            /// [Cost]]Centre], which SQL Server reads back as the identifier Cost]Centre, and
            /// Region becomes [Region].
            /// </summary>
            private IEnumerable<string> EscapeBrackets(IEnumerable<string> list)
            {
                return list.Select(f => '[' + f.Replace("]", "]]") + ']');
            }
        }

        /// <summary>
        /// Selects which pivot joins CreateSQL emits. ResponseMetadata joins on task.RunID and User
        /// joins on task.Address_ID.
        /// </summary>
        private enum CustomFieldType
        {
            ResponseMetadata,
            User
        }


        /// <summary>
        /// Nineteen object types are offered. Only the results entry takes its id from
        /// ConstantValues, and only that id is routed to ProjectResults instead of a database view.
        /// </summary>
        public override ObjectType[] ObjectTypes()
        {
            return new[]
            {
                new ObjectType(new Guid("25DDE218-5E04-4BDE-B7DB-62C892DD6489"), "UserAvailableForms", false, true, false),
                new ObjectType(new Guid("96EF08A2-9876-4F6B-B523-A0AD7EE8CE15"), "UserAssignedTasks", false, true, false),
                new ObjectType(new Guid("B71E5A69-211B-4BED-B0C3-24AF01F4C783"), "UserGroupTasks", false, true, false),
                new ObjectType(new Guid("6A6E88E3-473B-41B4-B259-2CC3621EF602"), "UserAssignedAndGroupTasks", false, true, false),
                new ObjectType(new Guid("312228FA-6C99-421E-BC89-C86E0E72FCB3"), "UserFormActivity", false, true, false),
                new ObjectType(new Guid("8C248311-8F3E-46AF-99FE-F54DADB4D88E"), "UserAnswerFiles", false, true, false),
                new ObjectType(new Guid("99C4B42D-E500-4C01-916D-A7428AAB2AB8"), "UserDocuments", false, true, false),
                new ObjectType(new Guid("05137182-CE1F-4F2E-9ABB-9EBBC18A8D44"), "TalrarixUser", false, true, false),
                new ObjectType(new Guid("1F78A659-E544-47AF-A06D-90EE5E69ECA2"), "TalrarixGroup", false, true, false),
                new ObjectType(new Guid("CDF6926F-3DAA-440D-99BE-5AFB01BED388"), "TalrarixProject", false, true, false),
                new ObjectType(new Guid("AA323C07-4458-4F80-97FE-D5DF583BC681"), "SystemInProgressTasks", false, true, false),
                new ObjectType(new Guid("C35843FD-CA4B-4E53-AB48-0BD5ED4B7830"), "TalrarixWorkflow", false, true, false),
                new ObjectType(ConstantValues.TALRARIX_ANALYTICS_RESULTSGUID, "TalrarixResults", false, true, false),
                new ObjectType(new Guid("7DD5810A-5ABA-4C32-91F4-612699D95158"), "TalrarixDeviceLog", false, true, false),
                new ObjectType(new Guid("CD48BA11-490F-4764-B3D9-757964262880"), "TalrarixInteractionLog", false, true, false),
                new ObjectType(new Guid("B439B820-3294-4B6E-8FC7-F62AA5F6EC2C"), "TalrarixInteractionLogInteractionTime", false, true, false),
                new ObjectType(new Guid("AD85A774-5BED-48CE-92B0-A6A17D595635"), "TalrarixInteractionLogDropOff", false, true, false),
                new ObjectType(new Guid("83016F42-6F5F-490E-8256-30DAFECC6737"), "TalrarixInteractionLogSave", false, true, false),
                new ObjectType(new Guid("9F205E54-3A63-456B-9067-98C6C859B9E4"), "TalrarixInteractionLogPage", false, true, false),
            };
        }

        /// <summary>
        /// For the project-results type, query.DataObjectQuery holds a project guid and the schema
        /// comes from ProjectResults. Every other type is delegated to GetSchemaAsync with no
        /// criteria.
        /// </summary>
        public async override System.Threading.Tasks.Task<DataTable> GetAvailableFilterFieldsAsync(string connectionString, Query query, Authentication auth, DatasourceProperties properties)
        {
            // The connection string argument is replaced by the configured DefaultConnection, as
            // in every data method of this class.
            connectionString = ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection");

            if (query.ObjectType == ConstantValues.TALRARIX_ANALYTICS_RESULTSGUID)
                return await ProjectResults.GetProjectResultsSchemaAsync(ProjectController.GetProject(new Guid(query.DataObjectQuery)), properties.Context.BusinessUnitGuid, Controller.SchemaType.Produce);
            else
                return await GetSchemaAsync(connectionString, query, null, auth, properties);
        }

        /// <summary>
        /// Reports failure by logging the exception and returning false rather than throwing. The
        /// connection is opened and then disposed straight away by the using block.
        /// </summary>
        public async override System.Threading.Tasks.Task<bool> TestConnectionAsync(string connectionString, Authentication auth, DatasourceProperties properties)
        {
            connectionString = ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection");

            try
            {
                using (SqlConnection conn = new SqlConnection(connectionString))
                {
                    await conn.OpenAsync();
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Builds a DataTable describing the view's columns for the query's object type, plus one
        /// string column for each custom field. It overwrites query.DataObjectQuery with the view
        /// name, so the caller's Query object is changed by this call.
        /// </summary>
        public async override System.Threading.Tasks.Task<DataTable> GetSchemaAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            connectionString = ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection");

            if (query.ObjectType == ConstantValues.TALRARIX_ANALYTICS_RESULTSGUID)
                return await ProjectResults.GetProjectResultsSchemaAsync(ProjectController.GetProject(new Guid(query.DataObjectQuery)), properties.Context.BusinessUnitGuid, Controller.SchemaType.Produce);
            
            // Declared outside the try so the finally block can close it whether opening, schema
            // reading or the custom field lookup failed.
            SqlConnection conn = null;
            DataTable resultTable = new DataTable();

            try
            {
                try
                {
                    conn = new SqlConnection(connectionString);
                    await conn.OpenAsync();
                }
                catch (Exception ex1)
                {
                    LogEvent(ex1.ToString(), EventLevel.Errored);
                    // This wrapped exception is caught again by the outer catch below. It
                    // therefore surfaces as a second DatasourceException with this one as its
                    // inner exception, and is logged twice.
                    throw new DatasourceException("Unable to open connection to data source", ex1);
                }

                // Maps the object id to its view. An unknown value is bracket-quoted by
                // QuoteViewName and used as a table name.
                query.DataObjectQuery = GetViewName(query.DataObjectQuery);

                // Passing isSchema true leaves Address_ID out of the user view's column list. That
                // column is only needed by CreateSQL's custom field joins.
                string sql = "SELECT " + GetSelect(query.DataObjectQuery, properties.Context.UserGuid, true);
                // The condition 2=3 is never true, so the statement returns no rows. FillSchema
                // reads only the column names and types.
                sql += " FROM " + query.DataObjectQuery + " WHERE 2=3";

                SqlCommand command = new SqlCommand();
                command.Connection = conn;
                command.CommandTimeout = 60;
                command.CommandText = sql;

                SqlDataAdapter da = new SqlDataAdapter(command);
                da.FillSchema(resultTable, System.Data.SchemaType.Source);

                List<string> excludedFields = new List<string>();
                // Guid.ToString yields lowercase text, which is why GetCustomFieldCheck compares
                // ids case-insensitively.
                CustomFieldCheck customFieldCheck = GetCustomFieldCheck(query.ObjectType.ToString(), properties.Context.BusinessUnitGuid);

                if (customFieldCheck.HasCustomFields)
                {
                    foreach (string field in customFieldCheck.AllFields)
                    {
                        // column name might match a default column
                        if (resultTable.Columns.Contains(field))
                        {
                            // A custom field whose title matches a view column, for example a user
                            // field titled Title, keeps the view's column. Its title is reported
                            // through ExcludedFields instead.
                            excludedFields.Add(field);
                            continue;
                        }
                        // Columns.Add with only a name creates a string column, so date and image
                        // custom fields are typed as string in this schema.
                        resultTable.Columns.Add(field);
                    }
                }

                if (excludedFields.Any())
                {
                    // ExcludedFields is only assigned when something was excluded. Otherwise any
                    // value already on properties is left as it was.
                    properties.ExcludedFields = excludedFields;
                }
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                // Every failure in the block, including the open failure rethrown above and custom
                // field lookup errors, is logged and rethrown wrapped. The finally still closes
                // the connection.
                throw new DatasourceException("Unable to retrieve data source fields", ex);
            }
            finally
            {
                if (conn != null)
                    conn.Close();
            }

            return resultTable;
        }

        private CustomFieldCheck GetCustomFieldCheck(string dataObjectGuid, Guid businessUnitGuid)
        {
            // An object type that is neither the user type nor one of the task types gets a check
            // whose lists are all null, so HasCustomFields is false.
            CustomFieldCheck customFieldCheck = new CustomFieldCheck();

            // Only TalrarixUser takes user custom fields, split by validation type because each
            // type is pivoted by a different join. The four task object types take
            // response-metadata fields instead.
            if (string.Equals(dataObjectGuid, "05137182-CE1F-4F2E-9ABB-9EBBC18A8D44", StringComparison.OrdinalIgnoreCase))
            {
                customFieldCheck.CustomFieldType = CustomFieldType.User;
                // When the business unit defines no user custom fields, the lists stay null rather
                // than empty.
                CustomFieldCollection customFields = CustomFieldController.GetCustomFields(CustomFieldLocation.User, businessUnitGuid);
                if (customFields.Count > 0)
                {
                    // Fields with any validation type other than Text, DateType or Image are put
                    // in no list and never become columns or pivot targets.
                    customFieldCheck.TextCustomFields = customFields.Where(f => f.ValidationType == ValidationType.Text).Select(f => f.Title);
                    customFieldCheck.DateCustomFields = customFields.Where(f => f.ValidationType == ValidationType.DateType).Select(f => f.Title);
                    customFieldCheck.BinaryCustomFields = customFields.Where(f => f.ValidationType == ValidationType.Image).Select(f => f.Title);
                }
            }
            else if (string.Equals(dataObjectGuid, "96EF08A2-9876-4F6B-B523-A0AD7EE8CE15", StringComparison.OrdinalIgnoreCase) ||
                     string.Equals(dataObjectGuid, "6A6E88E3-473B-41B4-B259-2CC3621EF602", StringComparison.OrdinalIgnoreCase) ||
                     string.Equals(dataObjectGuid, "B71E5A69-211B-4BED-B0C3-24AF01F4C783", StringComparison.OrdinalIgnoreCase) ||
                     string.Equals(dataObjectGuid, "AA323C07-4458-4F80-97FE-D5DF583BC681", StringComparison.OrdinalIgnoreCase))
            {
                // Response metadata fields are all treated as text. Only the text list is filled,
                // so CreateSQL emits a single pivot join for them.
                ResponseMetadataFieldCollection responseMetadataFields = ResponseMetadataController.GetResponseMetadataFields(businessUnitGuid);
                customFieldCheck.CustomFieldType = CustomFieldType.ResponseMetadata;
                if (responseMetadataFields.Count > 0)
                {
                    customFieldCheck.TextCustomFields = responseMetadataFields.Select(f => f.Name);
                }
            }

            return customFieldCheck;
        }

        /// <summary>
        /// Two routes: the project-results type loads submissions and computes results in memory,
        /// and every other type runs CreateSQL's query directly. In both cases GetFullCriteria
        /// completes the filter first, and an invalid request yields an empty table rather than an
        /// error.
        /// </summary>
        public async override System.Threading.Tasks.Task<DataTable> GetDataAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            // Task list request should have an associated task list
            bool isValid;
            criteria = GetFullCriteria(query, properties, criteria, out isValid);
            // isValid is false only for a workflow request whose context carries no task list
            // state.
            if (!isValid)
                return new DataTable();

            connectionString = ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection");
            
            // Opened outside the main try so the finally below can close it. Open failures are
            // wrapped here and never reach that finally.
            SqlConnection conn;
            try
            {
                conn = new SqlConnection(connectionString);
                await conn.OpenAsync();
            }
            catch (Exception ex1)
            {
                LogEvent(ex1.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to open connection to data source", ex1);
            }

            try
            {
                DataTable dt = new DataTable();
                SqlCommand command = new SqlCommand();
                command.CommandTimeout = 60;

                if (query.ObjectType == ConstantValues.TALRARIX_ANALYTICS_RESULTSGUID)
                {
                    //Get all submissions to view for project.
                    var submissions = new DataTable();

                    // query.DataObjectQuery holds the project guid on this route. The project's
                    // numeric ProjectId is the value matched against Template_Id.
                    int templateId = ProjectController.GetProject(new Guid(query.DataObjectQuery)).ProjectId;

                    bool hasCompletedFilter = false;
                    // criteria cannot be null here, because GetFullCriteria adds a business unit
                    // comparison for every non-workflow type. CheckCriteria also normalises
                    // boolean filter values in place.
                    CheckCriteria(criteria, ref hasCompletedFilter);

                    criteria.AddRequired(new DataFilter { FieldName = TEMPLATEID, CompareType = ComparisonType.Equals, FieldValue = templateId.ToString() });

                    // Unless the caller filters on _Completed, _WorkflowInProgress or
                    // _CurrentState, only completed submissions are loaded. For example, a filter
                    // on _Username alone still gets _Completed = true added.
                    if (!hasCompletedFilter)
                    {
                        criteria.AddRequired(new DataFilter { FieldName = "_Completed", CompareType = ComparisonType.Equals, FieldValue = "true" });
                    }

                    // The submissions query always reads vwSubmissions with the caller's selected
                    // fields, whatever view the object type would otherwise map to.
                    command.CommandText = BuildSQL(new Query { DataObjectQuery = SUBMISSION_VIEW, ObjectType = query.ObjectType, SelectedSchemaFields = query.SelectedSchemaFields }, criteria, command, null);
                    command.Connection = conn;

                    using (SqlDataReader dr = await command.ExecuteReaderAsync())
                    {
                        submissions.Load(dr);
                    }

                    // ProjectResults turns the raw submission rows into the project's result
                    // table. The project is looked up again from its guid for this call.
                    dt = await ProjectResults.GetProjectResultsAsync(ProjectController.GetProject(new Guid(query.DataObjectQuery)), properties.Context.BusinessUnitGuid, submissions, Controller.SchemaType.Produce);

                    //New approach to run criteria when adapter with DataTable has been used: http://msdn.microsoft.com/en-us/library/system.data.dataview.rowfilter(v=vs.110).aspx#Anchor_4

                    int index = 0;
                    // The same criteria are re-applied in memory as a DataView RowFilter over the
                    // computed results table. Its date literals are invariant text, so the table
                    // reads them with the invariant culture.
                    dt.Locale = CultureInfo.InvariantCulture;
                    // The same criteria tree, now including the required Template_Id and, when
                    // added, _Completed comparisons, is turned into RowFilter text for this table.
                    dt.DefaultView.RowFilter = ApplyWhereClauseRecursive(criteria, null, dt, ref index);

                    // ToTable copies only the rows that pass the RowFilter, so the returned table
                    // holds just the filtered results.
                    dt = dt.DefaultView.ToTable();
                }
                else
                {
                    // The schema call opens a second connection and also rewrites
                    // query.DataObjectQuery to the view name. Calling GetViewName again on the
                    // next line is harmless because QuoteViewName returns known view names
                    // unchanged.
                    var schemaTable = await GetSchemaAsync(connectionString, query, criteria, auth, properties);
                    command.Connection = conn;
                    query.DataObjectQuery = GetViewName(query.DataObjectQuery);
                    // The schema table lets the WHERE builder choose how to send each filter value
                    // according to its column's type.
                    string sql = CreateSQL(conn, query, criteria, command, schemaTable, properties.Context.UserGuid, properties.Context.BusinessUnitGuid);
                    // ORDER BY is appended last because CreateSQL's text may already end with a
                    // WHERE clause.
                    sql = GetOrderSql(query, sql);
                    command.CommandText = sql;
                    using (SqlDataReader dr = await command.ExecuteReaderAsync())
                    {
                        dt.Load(dr);
                    }
                }
                return dt;
            }
            catch (Exception ex)
            {
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve query data source", ex);
            }
            finally
            {
                // Closes the connection on success and on error. The returned DataTable already
                // holds its own loaded rows.
                conn.Close();
            }
        }

        /// <summary>
        /// Appends a fixed ORDER BY for some object types. Users, groups, projects and the
        /// analytics views get no ORDER BY at all.
        /// </summary>
        private static string GetOrderSql(Query query, string sql)
        {
            // The CASE sorts rows with no DateUpdatedUtc after those that have one. Completed rows
            // come first because IsComplete is sorted descending.
            if (query.ObjectType == new Guid("C35843FD-CA4B-4E53-AB48-0BD5ED4B7830")) //Workflow
                sql += " ORDER BY IsComplete desc, case when DateUpdatedUtc is null then 1 else 0 end, DateUpdatedUtc";
            else if (query.ObjectType == new Guid("AA323C07-4458-4F80-97FE-D5DF583BC681") ||
                     query.ObjectType == new Guid("96EF08A2-9876-4F6B-B523-A0AD7EE8CE15") ||
                     query.ObjectType == new Guid("6A6E88E3-473B-41B4-B259-2CC3621EF602") ||
                     query.ObjectType == new Guid("B71E5A69-211B-4BED-B0C3-24AF01F4C783")) //Tasks
                sql += " ORDER BY HasDueDate DESC, DateDueUtc ASC, DateCreatedUtc ASC";
            else if (query.ObjectType == new Guid("312228FA-6C99-421E-BC89-C86E0E72FCB3")) //User Activity
                sql += " ORDER BY LASTUPDATEDUTC";
            else if (query.ObjectType == new Guid("25DDE218-5E04-4BDE-B7DB-62C892DD6489")) //Available Forms
                sql += " ORDER BY LastLaunchedUtc DESC, FolderName, DisplayName";
            else if (query.ObjectType == new Guid("8C248311-8F3E-46AF-99FE-F54DADB4D88E")) //Answer Files
                sql += " ORDER BY RunDate DESC";
            else if (query.ObjectType == new Guid("99C4B42D-E500-4C01-916D-A7428AAB2AB8")) //Documents
                sql += " ORDER BY DateCreated DESC";
            return sql;
        }
        /// <summary>
        /// Without a schema table, only a fixed set of field names produces a clause. Any other
        /// name returns an empty string and so adds no condition. With a schema table, the base
        /// class builds the comparison.
        /// </summary>
        protected override string ComparisonSQL(DataFilter criteria, SqlCommand command, DataTable fields, ref int paramIndex)
        {
            string result = null;
            bool exactMatch = true;

            //If no schema fields are set i.e. there are no definitions in the data table
            //The input values are just appended to the query
            if (fields == null)
            {
                switch (criteria.FieldName)
                {
                    case "_Completion_Time_UTC":
                        // Dates are re-emitted in yyyy-MM-dd HH:mm:ss form after parsing with the
                        // current culture. A value that is not a date yields no clause.
                        if (Information.IsDate(criteria.FieldValue))
                        {
                            criteria.FieldValue = DateTime.Parse(criteria.FieldValue, CultureInfo.CurrentCulture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.CurrentCulture);
                            result = GetComparisonTypeSignVal(criteria, out exactMatch, true, command, ref paramIndex);
                        }
                        break;
                    case "_Username":
                    case "_CurrentState":
                    case "_RunID":
                    case "Business_Unit_Guid":
                        result = GetComparisonTypeSignVal(criteria, out exactMatch, true, command, ref paramIndex);
                        break;
                    case "_Completed":
                    case "_WorkflowInProgress":
                    case TEMPLATEID:
                        // The third argument is false for these numeric fields and true for the
                        // text and date fields above. Non-numeric values produce no clause.
                        if (Information.IsNumeric(criteria.FieldValue))
                            result = GetComparisonTypeSignVal(criteria, out exactMatch, false, command, ref paramIndex);
                        break;
                }

                if (!String.IsNullOrEmpty(result))
                {
                    // exactMatch, set by GetComparisonTypeSignVal, decides the shape. Either the
                    // field name precedes the operator and value, or the value clause comes first
                    // and the field follows, wrapped in '%' concatenation.
                    if (exactMatch)
                    {
                        return FixFieldName(criteria.FieldName) + result;
                    }
                    else
                        return result + " '%'+" + FixFieldName(criteria.FieldName) + "+'%'";
                }
            }
            else
            {
                return base.ComparisonSQL(criteria, command, fields, ref paramIndex);
            }

            return "";
        }

        /// <summary>
        /// The list is the same for every object type; objectType is not consulted.
        /// </summary>
        public override List<ComparisonType> SupportedFilterComparisons(Guid objectType)
        {
            return new List<ComparisonType>()
            {
                ComparisonType.Equals,
                ComparisonType.GreaterThanOrEquals,
                ComparisonType.GreaterThanOrEquals,
                ComparisonType.Equals,
                ComparisonType.LessThanOrEquals,
                ComparisonType.LessThanOrEquals,
                ComparisonType.Contains,
                ComparisonType.NotContain,
                ComparisonType.BeginsWith,
                ComparisonType.EndsWith,
                ComparisonType.NotEqualTo,
                ComparisonType.NotEqualTo
            };
        }

        /// <summary>
        /// Turns a TaskListStateGuid comparison into an ActionListId comparison by looking up the
        /// list that owns the state. It mutates and returns the same filter object. If no row
        /// matches, the field name still changes but the value keeps the original state id.
        /// </summary>
        private DataFilter GetWorkflowHistoryId(SqlConnection conn, DataFilter subFilter)
        {
            DataTable dtwken = new DataTable();
            // Runs synchronously on the caller's already open connection, with the state id passed
            // as a parameter.
            SqlCommand cmdwken = new SqlCommand("SELECT ActionListId FROM ActionListState WHERE ActionListStateId = @ID", conn);
            cmdwken.Parameters.AddWithValue("@ID", subFilter.FieldValue);
            cmdwken.CommandTimeout = 60;
            SqlDataAdapter ada = new SqlDataAdapter(cmdwken);
            ada.Fill(dtwken);
            subFilter.FieldName = "ActionListId";
            if (dtwken.Rows.Count > 0)
            {
                subFilter.FieldValue = dtwken.Rows[0]["ActionListId"].ToString();
            }

            return subFilter;
        }

        /// <summary>
        /// Builds the complete SELECT for view-based object types: the view's columns wrapped as a
        /// derived table named task, optional pivot joins for custom fields, then the WHERE text.
        /// Parameters are added to command along the way, so the returned text only runs with that
        /// same command.
        /// </summary>
        protected string CreateSQL(SqlConnection conn, Query query, DataFilter criteria, SqlCommand command, DataTable fields,
            Guid userGuid, Guid businessUnitGuid)
        {
            string result;
            //If the query is for accessible tasks for the current user 
            if (query.ObjectType == new Guid("6A6E88E3-473B-41B4-B259-2CC3621EF602"))
            {
                // The combined type reads the same view as UserAssignedTasks and unions in answer
                // files and group tasks. UNION matches columns by position, so the three GetSelect
                // lists each give 24 columns in the same order, with names taken from the first
                // SELECT. UNION also drops identical rows.
                result = "SELECT * FROM (SELECT " + GetSelect(USER_ASSIGNEDTASKS_VIEW, userGuid, false) + ", Business_Unit_Guid FROM " + query.DataObjectQuery + " UNION ";
                result += "SELECT " + GetSelect(USER_ASSIGNEDANSWERS_VIEW, userGuid, false) + ", Business_Unit_Guid FROM vwUserAssignedAnswers UNION ";
                result += "SELECT " + GetSelect(USER_GROUPTASKS_VIEW, userGuid, false) + ", Business_Unit_Guid FROM vwUserGroupTasks) task";
            }
            //If the query is for task assigned to the current user
            else if (query.ObjectType == new Guid("96EF08A2-9876-4F6B-B523-A0AD7EE8CE15"))
            {
                // Assigned tasks are combined with the user's assigned answer files, without group
                // tasks.
                result = "SELECT * FROM (SELECT " + GetSelect(USER_ASSIGNEDTASKS_VIEW, userGuid, false) + ", Business_Unit_Guid FROM " + query.DataObjectQuery + " UNION ";
                result += "SELECT " + GetSelect(USER_ASSIGNEDANSWERS_VIEW, userGuid, false) + ", Business_Unit_Guid FROM vwUserAssignedAnswers) task";
            }
            //Produce correct grid for DataSource Wizard
            else
            {
                // isSchema false keeps Address_ID in the user view, so the custom field joins can
                // reach task.Address_ID.
                string builtSelect = GetSelect(query.DataObjectQuery, userGuid, false);

                // Only views with a column list get the task alias here. The SELECT * form is
                // wrapped later if custom fields need joining.
                if (builtSelect != "*")
                {
                    result = "SELECT * FROM (SELECT " + builtSelect;
                    result += ", Business_Unit_Guid FROM " + query.DataObjectQuery + ") task";
                }
                else
                {
                    result = "SELECT *, Business_Unit_Guid FROM " + query.DataObjectQuery;
                }
            }

            string sqlWhere = string.Empty;
            int paramIndex = 0;

            //USER GUID filter
            criteria = AddUserFilter(query, criteria, userGuid);

            // The user filter is added before the WHERE text is built, so per-user object types
            // are always restricted to the current user. paramIndex starts at 0 and is shared
            // across the whole tree, so parameter names do not repeat.
            if (criteria != null)
            {
                sqlWhere = ApplyWhereClauseRecursiveTalrarixDatasource(conn, criteria, command, fields, ref paramIndex);
            }

            // The same lookup GetSchemaAsync used decides which pivot joins are added, so the
            // joined columns correspond to the custom columns in the schema.
            CustomFieldCheck customFieldCheck = GetCustomFieldCheck(query.ObjectType.ToString(), businessUnitGuid);
            if (customFieldCheck.HasCustomFields)
            {
                // The joins refer to task.RunID or task.Address_ID, so a query not already aliased
                // task, such as the SELECT * form, is wrapped in one.
                if (!result.EndsWith(" task"))
                {
                    result = "SELECT * FROM ( " + result + " ) task";
                }
                if (customFieldCheck.CustomFieldType == CustomFieldType.ResponseMetadata)
                {
                    // PIVOT turns one row per run and field into one column per name in the IN
                    // list. MAX picks the value when a run has several for one field. The
                    // {{FieldName}} and {{FieldValue}} texts are only bracketed aliases and are
                    // never replaced.
                    result += @"
                            LEFT OUTER JOIN
                            (
                                SELECT ResponseMetadata_RunId, {{TALRARIXCUSTOMFIELD}}
                                FROM 
                                (
                                    SELECT v.RunId AS ResponseMetadata_RunId, [Name] AS [{{FieldName}}], v.[Value] AS [{{FieldValue}}]
                                    FROM ResponseMetaData_Value v
                                    JOIN ResponseMetaData_Field f ON v.FieldGuid = f.FieldGuid
                                    WHERE f.BusinessUnitGuid = @BusinessUnitGuid
                                ) verticalData PIVOT
                                (
                                    MAX(verticalData.[{{FieldValue}}])
                                    FOR verticalData.[{{FieldName}}] IN ({{TALRARIXCUSTOMFIELD}})
                                ) pivotData
                            ) ResponseMetadata ON ResponseMetadata.ResponseMetadata_RunId = task.RunID";

                    // Each template is filled in straight after it is appended, so both of its
                    // placeholders take this join's field list before another template adds new
                    // ones. For example, fields Region and Cost]Code give [Region],[Cost]]Code] in
                    // both the SELECT and IN lists.
                    result = result.Replace(CUSTOMFIELDPLACEHOLDER, string.Join(",", customFieldCheck.AllFieldsSql));
                }
                else if (customFieldCheck.CustomFieldType == CustomFieldType.User)
                {
                    // User custom fields get one join per validation type, each restricted by
                    // Validation_Type, so a title pivots only values of its own kind.
                    if (customFieldCheck.HasTextCustomFields)
                    {
                        result += @"
                            LEFT OUTER JOIN
                                (
                                SELECT Address_ID AS UserAddressID, {{TALRARIXCUSTOMFIELD}}
                                FROM
                                (
                                    SELECT v.Address_ID, [Title] AS [{{FieldName}}], v.[Custom_Value] AS [{{FieldValue}}]
                                    FROM Address_Book_Custom_Field v
                                    JOIN Custom_Field f ON v.Custom_Field_ID = f.Custom_Field_ID
                                    WHERE f.BusinessUnitGuid = @BusinessUnitGuid AND
                                    f.Validation_Type = " + (int)ValidationType.Text + @"
                                ) verticalData PIVOT
                                (
                                    MAX(verticalData.[{{FieldValue}}])
                                    FOR verticalData.[{{FieldName}}] IN ({{TALRARIXCUSTOMFIELD}})
                                ) pivotData
                            ) CustomFieldTextValues ON CustomFieldTextValues.UserAddressID = task.Address_ID";

                        result = result.Replace(CUSTOMFIELDPLACEHOLDER, string.Join(",", customFieldCheck.TextCustomFieldsSql));
                    }
                    if (customFieldCheck.HasDateCustomFields)
                    {
                        // Date values are cast to DATETIME before pivoting, so these pivoted
                        // columns come back as dates rather than text.
                        result += @"
                            LEFT OUTER JOIN
                                (
                                SELECT Address_ID AS UserAddressID, {{TALRARIXCUSTOMFIELD}}
                                FROM
                                (
                                    SELECT v.Address_ID, [Title] AS [{{FieldName}}], CAST(v.[Custom_Value] AS DATETIME) AS [{{FieldValue}}]
                                    FROM Address_Book_Custom_Field v
                                    JOIN Custom_Field f ON v.Custom_Field_ID = f.Custom_Field_ID
                                    WHERE f.BusinessUnitGuid = @BusinessUnitGuid AND
                                    f.Validation_Type = " + (int)ValidationType.DateType + @"
                                ) verticalData PIVOT
                                (
                                    MAX(verticalData.[{{FieldValue}}])
                                    FOR verticalData.[{{FieldName}}] IN ({{TALRARIXCUSTOMFIELD}})
                                ) pivotData
                            ) CustomFieldDateValues ON CustomFieldDateValues.UserAddressID = task.Address_ID";

                        result = result.Replace(CUSTOMFIELDPLACEHOLDER, string.Join(",", customFieldCheck.DateCustomFieldsSql));
                    }
                    if (customFieldCheck.HasBinaryCustomFields)
                    {
                        // Image fields keep a content id in Custom_Value. The join to
                        // ContentData_Binary pivots the binary content itself, and rows with a
                        // blank id are left out before the pivot.
                        result += @"
                            LEFT OUTER JOIN
                            (
                                SELECT Address_ID AS UserAddressID, {{TALRARIXCUSTOMFIELD}}
                                FROM
                                (
                                    SELECT v.Address_ID, [Title] AS [{{FieldName}}], b.ContentData AS [{{FieldValue}}]
                                    FROM Address_Book_Custom_Field v
                                    JOIN Custom_Field f ON v.Custom_Field_ID = f.Custom_Field_ID
                                    JOIN ContentData_Binary b ON v.Custom_Value = b.ContentData_Guid
                                    WHERE f.BusinessUnitGuid = @BusinessUnitGuid AND
                                    f.Validation_Type = " + (int)ValidationType.Image + @" AND
                                    NULLIF(v.Custom_Value, '') IS NOT NULL AND
                                    v.Custom_Value <> '00000000-0000-0000-0000-000000000000'
                                ) verticalData PIVOT
                                (
                                    MAX(verticalData.[{{FieldValue}}])
                                    FOR verticalData.[{{FieldName}}] IN ({{TALRARIXCUSTOMFIELD}})
                                ) pivotData
                            ) CustomFieldBinaryValues ON CustomFieldBinaryValues.UserAddressID = task.Address_ID";
                        result = result.Replace(CUSTOMFIELDPLACEHOLDER, string.Join(",", customFieldCheck.BinaryCustomFieldsSql));
                    }
                }
                // Added once after all joins, since every template refers to @BusinessUnitGuid.
                // Without custom fields the parameter is not added.
                command.Parameters.AddWithValue("@BusinessUnitGuid", businessUnitGuid);
            }

            if (!string.IsNullOrEmpty(sqlWhere))
            {
                // WHERE comes after the joins, so filters can name custom field columns as well as
                // view columns.
                result = result + " WHERE " + sqlWhere;
            }

            return result;
        }

        /// <summary>
        /// For the seven per-user object types, requires UserGuid to equal the current user. When
        /// there was no filter, the new comparison becomes the whole filter.
        /// </summary>
        private DataFilter AddUserFilter(Query query, DataFilter criteria, Guid userGuid)
        {
            if (RequiresUserGuid(query.ObjectType))
            {
                DataFilter userGuidFilter = new DataFilter
                {
                    FieldName = USERGUID,
                    CompareType = ComparisonType.Equals,
                    DataFilterType = ClauseType.Comparison,
                    FieldValue = userGuid.ToString()
                };

                if (criteria == null)
                {
                    criteria = userGuidFilter;
                }
                else
                {
                    criteria.AddRequired(userGuidFilter);
                }
            }

            return criteria;
        }

        /// <summary>
        /// Turns a filter tree into SQL text recursively. AllOf and AnyOf nodes join their
        /// children's clauses, and each Comparison leaf yields one condition. Values go into
        /// command parameters through GetComparisonTypeSignVal or the LIKE branch.
        /// </summary>
        protected string ApplyWhereClauseRecursiveTalrarixDatasource(SqlConnection conn, DataFilter criteria, SqlCommand command, DataTable fields, ref int paramIndex)
        {
            string result = "";

            try
            {
                if (criteria.DataFilterType == ClauseType.AllOf || criteria.DataFilterType == ClauseType.AnyOf)
                {
                    string clause = "";
                    // Go through setting the subfilters in criteria
                    foreach (DataFilter subFilter in criteria.SubFilters)
                    {
                        string subClause = ApplyWhereClauseRecursiveTalrarixDatasource(conn, subFilter, command, fields, ref paramIndex);

                        // Children that give no text, such as comparisons with a null value, are
                        // skipped. An AllOf or AnyOf with no usable child therefore yields an
                        // empty string.
                        if (!string.IsNullOrEmpty(subClause))
                        {
                            if (criteria.DataFilterType == ClauseType.AllOf)
                                clause = clause + subClause + " AND ";
                            else
                                clause = clause + subClause + "  OR ";
                        }
                    }

                    //remove the last operator
                    if (clause.Length > 0)
                    {
                        // Both separators are five characters long, " AND " and "  OR " with two
                        // spaces, so cutting five characters removes the trailing one. For
                        // example, "a AND b AND " becomes "(a AND b)".
                        result = "(" + clause.Substring(0, clause.Length - 5) + ")";
                    }
                }

                else if (criteria.DataFilterType == ClauseType.Comparison && criteria.FieldValue != null)
                {
                    string clause = null;

                    bool exactMatch = true;
                    //Search for the column name, if it exists use it's type to check value type
                    if (fields.Columns.Contains(criteria.FieldName))
                    {
                        DataColumn col = fields.Columns[criteria.FieldName];
                        // TaskListStateGuid is matched case-insensitively and swapped for the
                        // ActionListId lookup before the comparison is built.
                        if (String.Compare(col.ColumnName, TASKLISTSTATENAME, true) == 0)
                        {
                            DataFilter localfilter = GetWorkflowHistoryId(conn, criteria);
                            clause = GetComparisonTypeSignVal(localfilter, out exactMatch, true, command, ref paramIndex); 
                        }
                        else if (col.DataType == typeof(int) && Information.IsNumeric(criteria.FieldValue))
                        {
                            // Integer columns use the numeric form only when the value parses as a
                            // number. Otherwise the value falls through to the later branches and
                            // is treated as text.
                            clause = GetComparisonTypeSignVal(criteria, out exactMatch, false, command, ref paramIndex);
                        }
                        else if (col.DataType == typeof(DateTime) && Information.IsDate(criteria.FieldValue))
                        {
                            // The value is reformatted to yyyy-MM-dd HH:mm:ss before being sent as
                            // text. The filter object itself keeps the reformatted value.
                            criteria.FieldValue = DateTime.Parse(criteria.FieldValue).ToString("yyyy-MM-dd HH:mm:ss", Thread.CurrentThread.CurrentCulture);
                            clause = GetComparisonTypeSignVal(criteria, out exactMatch, true, command, ref paramIndex);
                        }
                        else if (col.DataType == typeof(Guid))
                        {
                            Guid guid;
                            // A value that does not parse as a Guid is replaced by Guid.Empty's
                            // text before the comparison is built.
                            if (Guid.TryParse(criteria.FieldValue, out guid) == false)
                                criteria.FieldValue = "00000000-0000-0000-0000-000000000000";
                            clause = GetComparisonTypeSignVal(criteria, out exactMatch, true, command, ref paramIndex);
                        }
                        else if (criteria.FieldValue.IndexOf("%") > -1)
                        {
                            // A value already containing % is used as a LIKE pattern as given. For
                            // example, Smi% with paramIndex 2 yields " like @p2" and leaves the
                            // index at 3.
                            string paramName = "@p" + paramIndex++;
                            clause = " like " + paramName;
                            command.Parameters.AddWithValue(paramName, criteria.FieldValue);
                        }
                        else
                        {
                            clause = GetComparisonTypeSignVal(criteria, out exactMatch, true, command, ref paramIndex);
                        }
                    }
                    else if (String.Compare(criteria.FieldName, TASKLISTSTATENAME, true) == 0)
                    {
                        // Without a schema column the branches are tried in this order:
                        // TaskListStateGuid, number, date, LIKE pattern, then plain text. The
                        // first match wins.
                        DataFilter localfilter = GetWorkflowHistoryId(conn, criteria);
                        clause = GetComparisonTypeSignVal(localfilter, out exactMatch, true, command, ref paramIndex); 
                    }
                    //else if sub-filter contains a numeric then get clause for it like comparing with a generic comparison type
                    else if (Information.IsNumeric(criteria.FieldValue))
                    {
                        clause = GetComparisonTypeSignVal(criteria, out exactMatch, false, command, ref paramIndex);
                    }
                    //Field DateTime value
                    else if (Information.IsDate(criteria.FieldValue))
                    {
                        criteria.FieldValue = DateTime.Parse(criteria.FieldValue,CultureInfo.CurrentCulture).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.CurrentCulture);
                        clause = GetComparisonTypeSignVal(criteria, out exactMatch, true, command, ref paramIndex);
                    }
                    else if (criteria.FieldValue.IndexOf("%") > -1)
                    {
                        string paramName = "@p" + paramIndex++;
                        clause = " like " + paramName;
                        command.Parameters.AddWithValue(paramName, criteria.FieldValue);
                    }
                    else
                    {
                        clause = GetComparisonTypeSignVal(criteria, out exactMatch, true, command, ref paramIndex); 
                    }

                    // Only for cases where a valid comparison type can be found add it to the result
                    if (!string.IsNullOrEmpty(clause))
                    {
                        if (exactMatch)
                        {
                            // exactMatch decides whether the field name precedes the clause or
                            // follows it wrapped in '%' concatenation.
                            result = FixFieldName(criteria.FieldName) + clause;
                        }
                        else
                            result = clause + " '%'+" + FixFieldName(criteria.FieldName) + "+'%'";
                    }
                }
            }
            catch (Exception e)
            {
                LogEvent(e.ToString(), EventLevel.Errored);
                // A bare throw keeps the original stack trace after logging.
                throw;
            }

            return result;
        }

        /// <summary>
        /// Guid.ToString gives lowercase text, so it is upper-cased to match the case labels.
        /// Object types without an entry get an empty list.
        /// </summary>
        public override List<LinkType> GetLinkList(Guid dataObject)
        {
            List<LinkType> linkList = new List<LinkType>();

            switch (dataObject.ToString().ToUpper())
            {
                case "312228FA-6C99-421E-BC89-C86E0E72FCB3": //User Activity
                    linkList.Add(LinkType.LaunchHistory);
                    linkList.Add(LinkType.LaunchHistoryProject);
                    break;
                case "96EF08A2-9876-4F6B-B523-A0AD7EE8CE15": //UserAssignedTasks
                    linkList.Add(LinkType.LaunchTask);
                    break;
                case "6A6E88E3-473B-41B4-B259-2CC3621EF602": //UserAssignedAndGroupTasks
                    linkList.Add(LinkType.LaunchTask);
                    break;
                case "B71E5A69-211B-4BED-B0C3-24AF01F4C783": //UserGroupTasks
                    linkList.Add(LinkType.LaunchGroupTask);
                    break;
                case "AA323C07-4458-4F80-97FE-D5DF583BC681": //SystemInProgressTasks
                   linkList.Add(LinkType.LaunchTask);
                    break;
                case "25DDE218-5E04-4BDE-B7DB-62C892DD6489": //UserAvailableForms
                    linkList.Add(LinkType.LaunchNewProject);
                    break;
                case "8C248311-8F3E-46AF-99FE-F54DADB4D88E": //UserAnswerFiles
                    linkList.Add(LinkType.LaunchSavedAnswer);
                    break;
                case "99C4B42D-E500-4C01-916D-A7428AAB2AB8": //UserDocuments
                    linkList.Add(LinkType.DownloadDocument);
                    break;
            }

            return linkList;
        }

        /// <summary>
        /// Same preparation as GetDataAsync's view route, but returns a live reader instead of a
        /// loaded table. The project-results route is not taken here. An invalid workflow request
        /// returns a reader over an empty table.
        /// </summary>
        public async override System.Threading.Tasks.Task<IDataReader> GetDataReaderAsync(string connectionString, Query query, DataFilter criteria, Authentication auth, DatasourceProperties properties)
        {
            // Task list request should have an associated task list
            bool isValid;
            criteria = GetFullCriteria(query, properties, criteria, out isValid);
            if (!isValid)
                return new DataTable().CreateDataReader();

            connectionString = ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection");

            SqlConnection conn;
            try
            {
                conn = new SqlConnection(connectionString);
                await conn.OpenAsync();
            }
            catch (Exception ex1)
            {
                LogEvent(ex1.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to open connection to data source", ex1);
            }

            try
            {
                SqlCommand command = new SqlCommand();
                command.Connection = conn;
                command.CommandTimeout = 60;

                var schemaTable = await GetSchemaAsync(connectionString, query, criteria, auth, properties);

                query.DataObjectQuery = GetViewName(query.DataObjectQuery);
                string sql = CreateSQL(conn, query, criteria, command, schemaTable, properties.Context.UserGuid, properties.Context.BusinessUnitGuid);
                sql = GetOrderSql(query, sql);
                command.CommandText = sql;

                // CommandBehavior.CloseConnection gives ownership of the connection to the reader,
                // so it closes when the caller closes the reader. That is why there is no finally
                // here. The query itself runs synchronously.
                return command.ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch (Exception ex)
            {
                // On failure no reader owns the connection, so it is closed here before the
                // exception is wrapped.
                conn.Close();
                LogEvent(ex.ToString(), EventLevel.Errored);
                throw new DatasourceException("Unable to retrieve query data source", ex);
            }
        }
        
        /// <summary>
        /// Same upper-casing as GetLinkList. SystemInProgressTasks is absent, so that task type is
        /// not limited to the current user.
        /// </summary>
        private bool RequiresUserGuid(Guid guid)
        {
            switch (guid.ToString().ToUpper())
            {
                case "312228FA-6C99-421E-BC89-C86E0E72FCB3": //User Activity
                case "96EF08A2-9876-4F6B-B523-A0AD7EE8CE15": //UserAssignedTasks
                case "6A6E88E3-473B-41B4-B259-2CC3621EF602": //UserAssignedAndGroupTasks
                case "B71E5A69-211B-4BED-B0C3-24AF01F4C783": //UserGroupTasks
                case "25DDE218-5E04-4BDE-B7DB-62C892DD6489": //UserAvailableForms
                case "8C248311-8F3E-46AF-99FE-F54DADB4D88E": //UserAnswerFiles
                case "99C4B42D-E500-4C01-916D-A7428AAB2AB8": //UserDocuments
                    return true;
            }
            
            return false;
        }

        /// <summary>
        /// Compares the id case-insensitively against each known object type and returns that
        /// type's view. UserAssignedAndGroupTasks maps to the assigned-tasks view because CreateSQL
        /// unions the others in. Anything else, including a view name returned by an earlier call,
        /// goes to QuoteViewName in its original case.
        /// </summary>
        private string GetViewName(string dataObjectGuid)
        {
            string dataGuid = dataObjectGuid.ToUpper();

            switch (string.Compare(dataGuid, "05137182-CE1F-4F2E-9ABB-9EBBC18A8D44", true))
            {
                case 0:
                    return USER_VIEW;
            }

            switch (String.Compare(dataGuid, "1F78A659-E544-47AF-A06D-90EE5E69ECA2", true))
            {
                case 0: 
                    return GROUP_VIEW;
            }

            switch (String.Compare(dataGuid, "CDF6926F-3DAA-440D-99BE-5AFB01BED388", true))
            {
                case 0:
                    return PROJECT_VIEW;
            }

            switch (String.Compare(dataGuid, "C35843FD-CA4B-4E53-AB48-0BD5ED4B7830", true))
            {
                case 0:
                    return WORKFLOW_VIEW;
            }

            switch (String.Compare(dataGuid, "7DD5810A-5ABA-4C32-91F4-612699D95158", true))
            {
                case 0:
                    return ANALYTICS_DEVICELOG_VIEW;
            }

            switch (String.Compare(dataGuid, "CD48BA11-490F-4764-B3D9-757964262880", true))
            {
                case 0:
                    return ANALYTICS_INTERACTIONLOG_VIEW;
            }

            switch (String.Compare(dataGuid, "AD85A774-5BED-48CE-92B0-A6A17D595635", true))
            {
                case 0:
                    return ANALYTICS_INTERACTIONLOG_DROPOFF_VIEW;
            }

            switch (String.Compare(dataGuid, "83016F42-6F5F-490E-8256-30DAFECC6737", true))
            {
                case 0:
                    return ANALYTICS_INTERACTIONLOG_SAVE_VIEW;
            }

            switch (String.Compare(dataGuid, "9F205E54-3A63-456B-9067-98C6C859B9E4", true))
            {
                case 0:
                    return ANALYTICS_INTERACTIONLOG_PAGE_VIEW;
            }

            switch (String.Compare(dataGuid, "B439B820-3294-4B6E-8FC7-F62AA5F6EC2C", true))
            {
                case 0:
                    return ANALYTICS_INTERACTIONLOG_INTERACTIONTIME_VIEW;
            }

            switch (String.Compare(dataGuid, "96EF08A2-9876-4F6B-B523-A0AD7EE8CE15", true))
            {
                case 0:
                    return USER_ASSIGNEDTASKS_VIEW;
            }

            switch (String.Compare(dataGuid, "B71E5A69-211B-4BED-B0C3-24AF01F4C783", true))
            {
                case 0:
                    return USER_GROUPTASKS_VIEW;
            }

            switch (String.Compare(dataGuid, "6A6E88E3-473B-41B4-B259-2CC3621EF602", true))
            {
                case 0:
                    return USER_ASSIGNEDTASKS_VIEW;
            }

            switch (string.Compare(dataGuid, "AA323C07-4458-4F80-97FE-D5DF583BC681", true))
            {
                case 0:
                    return SYSTEM_INPROGRESSTASKS_VIEW;
            }

            switch (string.Compare(dataGuid, "25DDE218-5E04-4BDE-B7DB-62C892DD6489", true))
            {
                case 0:
                    return USER_AVAILABLEFORMS_VIEW;
            }

            switch (String.Compare(dataGuid, "312228FA-6C99-421E-BC89-C86E0E72FCB3", true))
            {
                case 0:
                    return USER_FORMACTIVITY_VIEW;
            }

            switch (String.Compare(dataGuid, "8C248311-8F3E-46AF-99FE-F54DADB4D88E", true))
            {
                case 0:
                    return USER_ANSWERFILES_VIEW;
            }

            switch (String.Compare(dataGuid, "99C4B42D-E500-4C01-916D-A7428AAB2AB8", true))
            {
                case 0:
                    return USER_DOCUMENTS_VIEW;
            }

            return QuoteViewName(dataObjectGuid);
        }

        /// <summary>
        /// Known view names are returned as they are, so GetViewName can run twice on one query.
        /// Any other name is wrapped with its closing brackets doubled; for example, Sales becomes
        /// [Sales].
        /// </summary>
        private static string QuoteViewName(string name)
        {
            string[] viewNames =
            {
                USER_VIEW, GROUP_VIEW, PROJECT_VIEW, WORKFLOW_VIEW, SUBMISSION_VIEW, USER_ASSIGNEDTASKS_VIEW,
                USER_ASSIGNEDANSWERS_VIEW, USER_GROUPTASKS_VIEW, USER_AVAILABLEFORMS_VIEW, USER_FORMACTIVITY_VIEW,
                USER_ANSWERFILES_VIEW, USER_DOCUMENTS_VIEW, SYSTEM_INPROGRESSTASKS_VIEW, ANALYTICS_DEVICELOG_VIEW,
                ANALYTICS_INTERACTIONLOG_VIEW, ANALYTICS_INTERACTIONLOG_DROPOFF_VIEW, ANALYTICS_INTERACTIONLOG_SAVE_VIEW,
                ANALYTICS_INTERACTIONLOG_PAGE_VIEW, ANALYTICS_INTERACTIONLOG_INTERACTIONTIME_VIEW
            };
            if (viewNames.Contains(name, StringComparer.OrdinalIgnoreCase))
                return name;

            // A name already in brackets is kept when removing every ]] pair leaves no ] inside.
            // For example, [a]]b] stays, while [a]b] is wrapped again as [[a]]b]]]. Names of two
            // characters or fewer skip this check.
            if (name.Length > 2 && name[0] == '[' && name[name.Length - 1] == ']' &&
                name.Substring(1, name.Length - 2).Replace("]]", "").IndexOf(']') < 0)
                return name;

            return "[" + name.Replace("]", "]]") + "]";
        }
        /// <summary>
        /// Takes a view name, not an object id, so it must run after GetViewName. Returns that
        /// view's column list, or * for any other name. The current user's id is written into the
        /// task lists' CASE expressions as a literal.
        /// </summary>
        private string GetSelect(string query, Guid userGuid, bool isSchema)
        {
            switch (query)
            {
                case USER_VIEW:
                    // Address_ID is left out of the schema query and included for data queries,
                    // where the user custom field joins match on it.
                    return "Username, User_Guid, TemporaryUser, Prefix, First_Name, Last_Name, Full_Name, Salutation_Name, Title, Organisation_Name, Phone_Number, Fax_Number, Email_Address, Street_Address_1, Street_Address_2, Street_Address_Suburb, Street_Address_State, Street_Address_Postcode, Street_Address_Country, Postal_Address_1, Postal_Address_2, Postal_Address_Suburb, Postal_Address_State, Postal_Address_Postcode, Postal_Address_Country" + (isSchema ? string.Empty : ", Address_ID");
                case GROUP_VIEW:
                    return "GroupName,Group_Guid,Username,User_Guid,FullName,First_Name,Last_Name,Prefix,Email_Address,Phone_Number";
                case PROJECT_VIEW:
                    return "Name, Modified_Date, Modified_By, Template_Guid As Project_Guid, Template_Group_Guid AS Published_Project_Guid, Project_Type";
                case WORKFLOW_VIEW:
                    return "AssignedBy, AssignedByFullName, AssignedTo, AssignedToFullName, AssignedGroupName, DateCreatedUtc, StateName, Comment, DateUpdatedUtc, IsComplete, AssignedToUserGuid, AssignedToGroupGuid, ActionListId, SubmittedByGuid, SubmittedByName";
                case SYSTEM_INPROGRESSTASKS_VIEW:
                    // AssignedType 0 reads as User and any other value as Group. DisplayName
                    // appends " - " and the state name only when the state name is not empty; for
                    // example, Intake with state Review gives Intake - Review.
                    return "TaskListStateId, DateCreatedUtc,ProjectGroupGuid,Comment,ProjectName, ProjectGuid, ProjectName + CASE WHEN StateName != '' THEN ' - ' + StateName ELSE '' END AS DisplayName, CASE WHEN AssignedType = 0 THEN 'User' ELSE 'Group' END AS AssignedType, StateName,AssignedByGuid, AssignedBy,AssignedByName,AssignedByEmail,LockedByUserGuid as LockedByUser, LockedBy, LockedByName, AssignedGuid, AssignedTo, AssignedToName, AssignedToEmail, AllowReassign,AllowCancellation, DateDueUtc, StateGuid, RunID, HasDueDate";
                case USER_ASSIGNEDANSWERS_VIEW:
                    // Constant Guid.Empty, NULL, 0, 'User' and bit values fill the positions of
                    // task columns that answer files lack. This keeps 24 columns in the same order
                    // as the assigned-tasks list for the UNION.
                    return "AnswerFileID,'" + Guid.Empty + "',RunDate,ProjectGroupGuid,Description,ProjectName,ProjectName AS DisplayName, " +
                            "NULL,NULL, NULL, 0, 0, '" + Guid.Empty + "', 'User', CAST(0 as bit), CAST(0 as bit), NULL, '" + Guid.Empty + "', RunID,  " +
                            "InProgress, 0 AS HasDueDate, UserGuid,UserGuid AS AssignedGuid, AnswerFileGuid";
                case USER_ASSIGNEDTASKS_VIEW:
                    // Lock flags are computed for the current user. With AssignedType 1 and the
                    // lock held by this user, AllowUnlock is 1. IsLockedBySomeoneElse is 0 when
                    // the lock is this user's or Guid.Empty, and 1 otherwise. AllowReassign needs
                    // AssignedType 0, and AllowCancellation needs the task unlocked or locked by
                    // this user.
                    return "0 AS AnswerFileID,TaskListStateId,DateCreatedUtc,ProjectGroupGuid,Comment,ProjectName, ProjectName + CASE WHEN StateName != '' THEN ' - ' + StateName ELSE '' END AS DisplayName, StateName,AssignedBy, AssignedByName, " +
                        "CAST(CASE WHEN LockedByUserGuid = '" + userGuid + "' AND AssignedType = 1 THEN 1 ELSE 0 END as bit) AS AllowUnlock, " +
                        "CAST(CASE WHEN LockedByUserGuid = '" + userGuid + "' OR LockedByUserGuid = '" + Guid.Empty + "' THEN 0 ELSE 1 END as bit) AS IsLockedBySomeoneElse, " +
                        "LockedByUserGuid as LockedByUser, CASE WHEN AssignedType = 0 THEN 'User' ELSE 'Group' END AS AssignedType, CAST(CASE WHEN AllowReassign = 1 AND AssignedType = 0 THEN 1 ELSE 0 END as bit) AS AllowReassign, " +
                        "CAST(CASE WHEN AllowCancellation = 1 AND (LockedByUserGuid = '" + Guid.Empty + "' OR LockedByUserGuid = '" + userGuid + "') THEN 1 ELSE 0 END AS bit) AS AllowCancellation, " +
                        "DateDueUtc,StateGuid, RunID, CAST(0 as bit) AS InProgress, HasDueDate,UserGuid, AssignedGuid, '" + Guid.Empty + "' as AnswerFileGuid";
                case USER_GROUPTASKS_VIEW:
                    // Group tasks never allow unlock. Any non-empty lock, including the current
                    // user's own, counts as locked by someone else.
                    return "0 AS AnswerFileID, TaskListStateId, DateCreatedUtc, ProjectGroupGuid, Comment, ProjectName, ProjectName + CASE WHEN StateName != '' THEN ' - ' + StateName ELSE '' END AS DisplayName, StateName, AssignedBy, AssignedByName, CAST(0 as bit) AS AllowUnlock, " +
                        "CAST(CASE WHEN LockedByUser != '" + Guid.Empty + "' THEN 1 ELSE 0 END as bit) AS IsLockedBySomeoneElse, " +
                        "LockedByUser, 'Group' AS AssignedType, " +
                        "AllowReassign, CAST(CASE WHEN AllowCancellation = 1 AND (LockedByUser = '" + Guid.Empty + "' OR LockedByUser ='" + userGuid + "') THEN 1 ELSE 0 END as bit) AS AllowCancellation, " +
                        "DateDueUtc, StateGuid, RunID, CAST(0 as bit) AS InProgress, HasDueDate, UserGuid, AssignedGuid, '" + Guid.Empty + "' as AnswerFileGuid";
                case USER_AVAILABLEFORMS_VIEW:
                    return "FolderName, ProjectHelpText, ProjectName AS DisplayName, ProjectGroupGuid,FeatureFlags,LogGuid, UserGuid, DateTimeStart AS LastLaunchedUtc, ProjectType";
                case USER_FORMACTIVITY_VIEW:
                    return "TaskListStateId, TaskListId, ProjectGroupGuid, ProjectName AS DisplayName, StateName, AssignedByUserName, AssignedByName, LockedByUserGuid as LockedByUser, LockedByUserName, LockedByName, CASE WHEN AssignedType = 0 THEN 'User' ELSE 'Group' END AS AssignedType, AllowReassign, CreatedByUserName, CreatedByName, AssignedToUserName, AssignedToName, AssignedToGroupName, AssignedGuid, LastUpdatedUtc,UserGuid";
                case USER_ANSWERFILES_VIEW:
                    return "AnswerFileId, UserGuid, Description,RunDate, AnswerFileGuid,RunID, ProjectName AS DisplayName, ProjectGroupGuid, FirstLaunchTimeUtc, MatchProjectVersion";
                case USER_DOCUMENTS_VIEW:
                    return "DocumentId,Extension, DisplayName, ProjectDocumentGuid, DateCreated, JobId, ProjectName, UserGuid, DisplayName + Extension as DocumentName";
                case ANALYTICS_DEVICELOG_VIEW:
                    return "UserGuid, Username, IPAddress, OS, OSVersionMajor, OSVersionMinor, City, Country, CountryCode, Region, RegionCode, PostalCode, TimeZone, Browser, BrowserVersionMajor, BrowserVersionMinor, Device, Model, Platform, Latitude, Longitude, Languages, LoginTimeUtc, LocationAccuracy";
                case ANALYTICS_INTERACTIONLOG_VIEW:
                    return "Log_Guid, Form, Page, ControlID, EventType, FocusTimeUTC, BlurTimeUTC";
                case ANALYTICS_INTERACTIONLOG_DROPOFF_VIEW:
                    return "Log_Guid, Form, Page, PageFocusTimeUTC, Question, QuestionFocusTimeUTC";
                case ANALYTICS_INTERACTIONLOG_SAVE_VIEW:
                    return "Log_Guid, LastSaveTimeUTC, Form, LastSavePage, SaveCount";
                case ANALYTICS_INTERACTIONLOG_PAGE_VIEW:
                    return "Form, Page, FocusTimeUTC, SecondsOnPage";
                case ANALYTICS_INTERACTIONLOG_INTERACTIONTIME_VIEW:
                    return "Log_Guid, Form, Page, ControlID, EventType, FocusTimeUTC, InteractionSeconds";
            }

            return "*";
        }

        /// <summary>
        /// Matches the current user's publishable project names by case-insensitive prefix. The
        /// connection string, object type and auth are not used. An empty prefix matches every
        /// name, and the returned task is already complete.
        /// </summary>
        public override System.Threading.Tasks.Task<string[]> ObjectListAsync(string connectionString, string prefixText, Guid objectType, Authentication auth, DatasourceProperties properties)
        {
            List<string> results = new List<string>();
            foreach (Project project in ProjectController.GetPublishableProjects(properties.Context.UserGuid))
            {
                if (project.Name.StartsWith(prefixText, StringComparison.OrdinalIgnoreCase))
                    results.Add(project.Name);
            }
            return System.Threading.Tasks.Task.FromResult(results.ToArray());
        }

        /// <summary>
        /// Walks the whole tree and sets hasCompletedFilter when any comparison names _Completed,
        /// _WorkflowInProgress or _CurrentState. The flag is only ever set, never cleared, so one
        /// match anywhere in the tree is enough.
        /// </summary>
        private void CheckCriteria(DataFilter criteria, ref bool hasCompletedFilter)
        {
            if (criteria.DataFilterType == ClauseType.AllOf || criteria.DataFilterType == ClauseType.AnyOf)
            {
                foreach (DataFilter subFilter in criteria.SubFilters)
                {
                    CheckCriteria(subFilter, ref hasCompletedFilter);
                }
            }
            else if (criteria.DataFilterType == ClauseType.Comparison)
            {
                switch (criteria.FieldName)
                {
                    // Fields that need to be filtered to only show
                    // data for the correct job instance.
                    case "_Completed":
                    case "_WorkflowInProgress":
                        {
                            hasCompletedFilter = true;
                            bool result;
                            // Values for the two boolean fields are normalised in place. TRUE
                            // parses to True, 1 or T becomes true, 0 or F becomes false, and
                            // anything else is left as given.
                            if (bool.TryParse(criteria.FieldValue, out result))
                            {
                                criteria.FieldValue = result.ToString();
                            }
                            else if (criteria.FieldValue == "1" || criteria.FieldValue.ToUpper() == "T")
                            {
                                criteria.FieldValue = "true";
                            }
                            else if (criteria.FieldValue == "0" || criteria.FieldValue.ToUpper() == "F")
                            {
                                criteria.FieldValue = "false";
                            }
                        }
                        break;
                    case "_CurrentState":
                        {
                            // _CurrentState only marks the filter as present; its value is not
                            // changed.
                            hasCompletedFilter = true;
                        }
                        break;
                }
            }
        }

        /// <summary>
        /// No modes are offered, since the connection always comes from the configured
        /// DefaultConnection string.
        /// </summary>
        public override List<AuthenticationMode> SupportedAuthenticationModes()
        {
            return new List<AuthenticationMode>();
        }

        public override bool AllowConnectionAttributes()
        {
            return false;
        }

        /// <summary>
        /// Workflow requests must be scoped to the context's task list state. Without one, isValid
        /// is false and null is returned, and these requests get no business unit comparison. Every
        /// other type gets a required Business_Unit_Guid match for the context's business unit.
        /// </summary>
        private DataFilter GetFullCriteria(Query query, DatasourceProperties properties, DataFilter criteria, out bool isValid)
        {
            isValid = true;
            if (query.ObjectType == new Guid("C35843FD-CA4B-4E53-AB48-0BD5ED4B7830"))
            {
                if (properties.Context.TaskListStateGuid == Guid.Empty)
                {
                    isValid = false;
                    return null;
                }

                DataFilter taskStateGuidFilter = new DataFilter
                {
                    FieldName = TASKLISTSTATENAME,
                    FieldValue = properties.Context.TaskListStateGuid.ToString(),
                    DataFilterType = ClauseType.Comparison,

                };

                if (criteria == null)
                {
                    criteria = taskStateGuidFilter;
                }
                else
                {
                    // A new AllOf node wraps the existing filter as one child next to the state
                    // filter, and that node becomes the criteria returned.
                    DataFilter filter = new DataFilter { DataFilterType = ClauseType.AllOf };
                    filter.Add(criteria);
                    filter.Add(taskStateGuidFilter);
                    criteria = filter;
                }
            }
            else
            {
                // Unlike the task list state filter above, this comparison sets CompareType
                // explicitly to Equals.
                DataFilter businessUnitGuidFilter = new DataFilter
                {
                    FieldName = "Business_Unit_Guid",
                    FieldValue = properties.Context.BusinessUnitGuid.ToString(),
                    DataFilterType = ClauseType.Comparison,
                    CompareType = ComparisonType.Equals,

                };

                if (criteria == null)
                {
                    criteria = businessUnitGuidFilter;
                }
                else
                {
                    criteria.AddRequired(businessUnitGuidFilter);
                }
            }

            return criteria;
        }

        /// <summary>
        /// Fixed id and name this datasource extension reports.
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("3E70CD98-EFC0-4C57-94CC-E1FACE830581"),
            Name = "Talrarix"
        };
    }
}

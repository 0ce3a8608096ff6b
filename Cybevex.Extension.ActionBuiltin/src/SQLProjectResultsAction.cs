/*
 * Copies a finished interview's results into SQL Server, writing one table for the project and one
 * for each nested result table found in the results. RunAsync resolves the connection string,
 * serializes the session, obtains a tree of DataTables whose nested tables sit in columns of type
 * DataTable, optionally deletes earlier rows for the same run, rebuilds the database schema when
 * the project or its dependent projects changed, then bulk-inserts the tree. Schema building and
 * insertion both derive table and column names through GetTableName, GetColumnName and
 * GetSafeSqlName, so the names they produce must stay in step. One SqlConnection opened in
 * RunAsync is shared by every helper and closed in its finally block.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Cybevex.Controller;
using Cybevex.Extension.Action;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using AvailableInput = Cybevex.Extension.Action.AvailableInput;
using AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder;
using SchemaType = Cybevex.Controller.SchemaType;

namespace Cybevex.Extension.ActionBuiltin
{
    /// <summary>
    /// Save result of completed interview to a SQL Server database.
    /// </summary>
    internal class SQLProjectResultsAction : ActionConnector
    {

        /// <summary>
        /// Caption used for every message this action adds and for the event log entry written when
        /// a run fails.
        /// </summary>
        private const string ERRORTITLE = "SQL Server Project Results Action Error";

        /// <summary>
        /// The default SQL Server conn
        /// </summary>
        private readonly Guid m_SettingsElementDefaultConn = new Guid("AAD2B622-5E9C-4CDC-B3EB-A0E0D12E6B07");

        /// <summary>
        /// The override SQL Server conn
        /// </summary>
        private readonly Guid m_AttributeConnOverride = new Guid("6E77D515-8D9A-4E32-83C6-C7637001E9C8");

        /// <inheritdoc/>
        public override GlobalSettingIdentity GlobalSettingIdentity { get; protected set; } = new GlobalSettingIdentity
        {
            Id = new Guid("B772A946-1096-4357-8275-4A8C015929F3"),
            Name = "Project Results to SQL"
        };

        /// <inheritdoc/>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("BE2021EB-8A4A-4C9E-B9B3-AD4B1CA4D6BE"),
            Name = "Copy Project Results to SQL",
            ModuleId = "1003",
            UsesDocuments = DocumentUsage.Never
        };

        /// <inheritdoc/>
        public override List<GlobalSetting> GetAvailableGlobalSettings()
        {
            // The default connection string is stored encrypted and shown masked; it is used
            // whenever the per-action override input is empty.
            return new List<GlobalSetting>
            {
                new GlobalSetting()
                {
                    Id = m_SettingsElementDefaultConn,
                    Name = "Default SQL Server Connection String",
                    ObfuscateDisplay = true,
                    Encrypt = true,
                    SortOrder = 0,
                    DefaultValue = null
                }
            };
        }

        /// <inheritdoc/>
        public override List<AvailableInput> GetAvailableInputs()
        {
            // Per-action connection string that takes precedence over the global default.
            return new List<AvailableInput>
            {
                new AvailableInput
                {
                    Id = m_AttributeConnOverride,
                    Name = "SQL Server Connection String"
                }
            };
        }

        public override bool SupportsUI() => false;

        public override bool SupportsRun() => true;

        /// <inheritdoc/>
        public override async Task<ActionResult> RunAsync(ActionProperties properties)
        {
            var result = new ActionResult();
            SqlConnection connection = new SqlConnection();

            // Reads the override input first, falls back to the global setting, and yields an
            // empty string when neither is set.
            var connString = properties.GetInputValue<string>(m_AttributeConnOverride, m_SettingsElementDefaultConn, string.Empty);
            if (string.IsNullOrEmpty(connString))
            {
                // This is thrown before the try block, so a missing connection string escapes
                // RunAsync as an exception instead of becoming a Fail result with a message.
                throw new ApplicationException("No SQL Server connection string. Set a default in Manage or check action properties in Design.");
            }
            connection.ConnectionString = connString;

            // Create the table if required.
            try
            {
                string workflowState = null;
                // The run counts as "workflow in progress" only when the project has a workflow
                // and the next selected state is not the finishing state.
                var isWorkflow = properties.Context.Wizard.WizardSession.WizardModel.Workflow.HasWorkflow && !properties.Context.Wizard.WizardSession.Workflow.IsNextStateFinish();
                if (isWorkflow)
                {
                    workflowState = properties.Context.Wizard.WizardSession.Workflow.NextSelectedState.StateNameFormatted;
                    // When the formatted state name is empty, the raw state model name is
                    // evaluated as an answer expression against the session to produce the stored
                    // state text.
                    if (string.IsNullOrEmpty(workflowState))
                    {
                        workflowState = AnswerExpressionBuilder.EvaluateValidReferences(properties.Context.Wizard.WizardSession.Workflow.NextSelectedState.WorkflowStateModel.Name, properties.Context.Wizard.WizardSession, null, false);
                    }
                }

                connection.Open();

                // The serialized session is passed along as the answer file from which the result
                // rows are built; an empty serialization aborts the run through the catch block.
                var answerFile = properties.Context.Wizard.WizardSession.WizardToString();
                if (string.IsNullOrEmpty(answerFile))
                {
                    throw new ApplicationException("Unable to create answerfile");
                }

                var project = ProjectController.GetProject(properties.Context.Wizard.ProjectGuid);
                
                // The result is a DataTable tree stamped with the current UTC time; its
                // "fragmentList" extended property lists dependent project guids as strings, used
                // below to decide whether the schema is stale.
                var results = await ProjectResults.GetProjectResultAsync(
                   project,
                   properties.Context.Wizard.BusinessUnitGuid,
                   UserController.GetUser(properties.Context.Wizard.UserGuid).Username,
                   DateTime.UtcNow,
                   true,
                   isWorkflow,
                   workflowState,
                   answerFile,
                   SchemaType.Json);

                if (properties.Context.Wizard.WizardModel.Workflow.HasWorkflow)
                {
                    // Rows from an earlier pass of the same run are removed before inserting, so a
                    // workflow that returns to a task list or runs parallel states does not leave
                    // duplicate results under one RunID.
                    if (properties.Context.Wizard.Workflow.PreviousTaskListStateGuid != Guid.Empty ||
                        properties.Context.Wizard.Workflow.AllAvailableStatesSameParallel())
                    {
                        DeleteExistingProjectResults(properties, connection);
                    }
                }

                // The schema is rebuilt only when the tracking table says the project or one of
                // its dependent projects changed since the last build; this must happen before the
                // insert so every target column exists.
                if (RequiresUpdate(connection, project, (List<string>)results.ExtendedProperties["fragmentList"]))
                {
                    await BuildDatabaseSchema(connection, project);
                }

                // Starts at level 0 with no repeater id or parent, which targets the project's
                // root table.
                InsertResultsRecursive(connection, results, properties.Context.Wizard, 0, null, null);



                result.Result = ActionResultType.Success;
            }
            catch (Exception ex)
            {
                // Any failure after the connection string check, including SQL errors and the
                // rethrow from bulk copy, is reported to the user, logged and turned into a Fail
                // result.
                properties.AddMessage(ex.Message, ERRORTITLE);
                EventLogController.LogException(ERRORTITLE, ex);

                result.Result = ActionResultType.Fail;
            }
            finally
            {
                // Runs even after a failure, so the shared connection is released on every path
                // out of the try block.
                if (connection != null)
                {
                    connection.Close();
                }
            }

            return result;
        }

        /// <summary>
        /// Deletes any existing project result for the current wizard
        /// </summary>
        private void DeleteExistingProjectResults(ActionProperties properties, SqlConnection connection)
        {
            // Collects every table whose name starts with this project's table name and that has a
            // RunID column, which covers the root table and its nested result tables.
            var resultTables = new List<string>();
            // Get tables for this project
            using (var cmd = new SqlCommand()
            {
                Connection = connection,
                CommandTimeout = 60,
                CommandText = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE COLUMN_NAME = 'RunID' AND TABLE_NAME LIKE @TableName + '%'"
            })
            {
                // The LIKE pattern is the root table name followed by '%', for example
                // "Results_MyProject%".
                cmd.Parameters.AddWithValue("@TableName", GetTableName(properties.Context.Wizard.WizardModel.Name));

                using (var sqlReader = cmd.ExecuteReader())
                {
                    while (sqlReader.Read())
                    {
                        resultTables.Add(sqlReader["TABLE_NAME"].ToString());
                    }
                }
            }

            // Each matched table is cleared separately of rows carrying this session's RunID;
            // table names are bracket-escaped because they cannot be parameterized.
            foreach (var resultTable in resultTables)
            {
                using (var cmd = new SqlCommand()
                {
                    Connection = connection,
                    CommandTimeout = 60,
                    CommandText = "DELETE FROM [" + EscapeBrackets( resultTable) + "] WHERE RunID = @RunID"
                })
                {
                    cmd.Parameters.AddWithValue("@RunID", properties.Context.Wizard.Variables.RunId);
                    cmd.ExecuteNonQuery();
                }
            }
        }

        /// <summary>
        /// Returns true when the schema must be rebuilt: when the tracking table is missing, when
        /// it has no row for the project, or when the project or any listed dependent project was
        /// modified after the stored ModifiedDateUTC.
        /// </summary>
        private bool RequiresUpdate(SqlConnection connection, Project contentProject, List<string> projectGuidList)
        {
            // Check on the SQL side
            using (var cmd = new SqlCommand()
            {
                Connection = connection,
                CommandTimeout = 60,
                CommandText = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'Results_SchemaUpdate' AND TABLE_SCHEMA = 'dbo'"
            })
            {
                var res = cmd.ExecuteScalar();
                // A missing Results_SchemaUpdate table means no schema has ever been built on this
                // database, so the table is created with one row per project guid.
                if (res == null)
                {
                    // Create the table
                    using (var cmdCreate = new SqlCommand()
                    {
                        Connection = connection,
                        CommandTimeout = 60,
                        CommandText = "CREATE TABLE [dbo].[Results_SchemaUpdate]([ProjectGuid] [uniqueidentifier] NOT NULL, [ModifiedDateUTC] [DateTime] NOT NULL CONSTRAINT [PK_Results_SchemaUpdate] PRIMARY KEY CLUSTERED ([ProjectGuid] ASC))"
                    })
                    {
                        cmdCreate.ExecuteNonQuery();
                    }
                    // A freshly created tracking table has no entry for this project, so a rebuild
                    // is always needed.
                    return true;
                }
            }

            using (var cmd = new SqlCommand()
            {
                Connection = connection,
                CommandTimeout = 60,
                CommandText = "SELECT ModifiedDateUTC FROM Results_SchemaUpdate WHERE ProjectGuid = @ProjectGuid"
            })
            {
                cmd.Parameters.AddWithValue("@ProjectGuid", contentProject.ProjectGuid);
                var res = cmd.ExecuteScalar();
                if (res != null)
                {
                    // For example, a stored date of 10:00 with a project modified at 10:05
                    // triggers a rebuild, while a modification at 09:55 moves on to the dependent
                    // project checks.
                    DateTime lastUpdated = Convert.ToDateTime(res);
                    // Check current project then check dependent projects, which are stored in datatable extended properties
                    if (contentProject.ModifiedDateUtc > lastUpdated)
                    {
                        return true;
                    }

                    // Each entry is parsed as a Guid and its project is loaded to compare its
                    // modified date with the same stored timestamp.
                    foreach (string projectGuid in projectGuidList)
                    {
                        if (ProjectController.GetProject(new Guid( projectGuid)).ModifiedDateUtc > lastUpdated)
                        {
                            return true;
                        }
                    }
                }
                else
                {
                    // No row for this project means its tables were never recorded as built.
                    return true;
                }
            }

            return false;
        }


        /// <summary>
        /// Builds the in-memory schema for the whole result tree, rejects any table over the column
        /// limit, creates or alters the SQL tables with child tables first, and then records the
        /// project's modified date in Results_SchemaUpdate.
        /// </summary>
        private async Task BuildDatabaseSchema(SqlConnection connection, Project project)
        {
            DataTable tableSchema = new DataTable();
            var tenantKey = BusinessUnitController.GetTenantKey(project.BusinessUnitGuid);

            var tableSchemas = new List<DataTable>();
            var resultFragmentList = new List<ProjectResults.ResultFragment>();
            var table = new DataTable();
            // Add Meta Data columns
            table.Columns.Add("Username");
            // These metadata columns match the names the root results table carries after
            // InsertResultsRecursive renames its underscore-prefixed columns, so the bulk copy
            // mappings line up.
            table.Columns.Add("CompletionTimeUTC", typeof(DateTime));
            table.Columns.Add("Completed", typeof(bool));
            table.Columns.Add("WorkflowInProgress", typeof(bool));
            table.Columns.Add("CurrentState");
            table.Columns.Add("RunID", typeof(Guid));

            tableSchemas.Add(table);
            // The root fragment is registered under the project name with no project guid, so
            // FindSchema can resolve nested tables against the list.
            resultFragmentList.Add(new ProjectResults.ResultFragment(null, project.Name));
            // The root table is passed in both as the table to fill and as the first entry of
            // tableSchemas, so tableSchemas[0] below refers to it.
            await ProjectResults.GetProjectResultsSchemaRecursive(project, null, null, table, tableSchemas, resultFragmentList, SchemaType.Json, tenantKey);

            foreach (var schema in tableSchemas)
            {
                // SQL Server allows at most 1024 columns in an ordinary table, so the build stops
                // before any table is changed when a schema exceeds that.
                if (schema.Columns.Count > 1024)
                {
                    throw new Exception($"{schema.Columns.Count} columns is greater than the 1024 maximum allowed by SQL");
                }
            }

            tableSchema = tableSchemas[0];
            // Each DataTable-typed column of the root names a nested table; its schema is resolved
            // and built at level 1 with the column name as its repeater id.
            for (int i = 0; i < tableSchema.Columns.Count; i++)
            {
                if (tableSchema.Columns[i].DataType == typeof(DataTable))
                {
                    DataTable newTableSchema = FindSchema(tableSchema.Columns[i].ColumnName, tableSchemas, resultFragmentList);
                    BuildDatabaseSchemaRecursive(connection, newTableSchema, tableSchemas, project.Name, 1, tableSchema.Columns[i].ColumnName, resultFragmentList);
                }
            }

            // The root table is created or altered last, at level 0, so it gets no ParentRowId
            // column.
            ModifyResultsTable(connection, tableSchema, project.Name, 0);

            // Update schema update table

            using (var cmd = new SqlCommand()
            {
                Connection = connection,
                CommandTimeout = 60,
                CommandText = "DELETE FROM Results_SchemaUpdate WHERE ProjectGuid = @ProjectGuid; INSERT INTO Results_SchemaUpdate (ProjectGuid , ModifiedDateUTC) VALUES (@ProjectGuid, @ModifiedDate)"
            })
            {
                cmd.Parameters.AddWithValue("@ProjectGuid", project.ProjectGuid);
                // The modified date is read from a freshly loaded project rather than the instance
                // passed in, and the DELETE-then-INSERT leaves exactly one row per project guid.
                cmd.Parameters.AddWithValue("@ModifiedDate", ProjectController.GetProject(project.ProjectGuid).ModifiedDateUtc);
                cmd.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Resolves the schema for a nested table, first by exact table name, otherwise through the
        /// fragment whose instance names contain that name, whose schema is stored under the
        /// fragment's project guid; several fragment instances therefore share one schema. Returns
        /// null when neither lookup matches.
        /// </summary>
        private static DataTable FindSchema(string tableName, List<DataTable> resultTableList, List<ProjectResults.ResultFragment> resultFragmentList)
        {
            DataTable tableSchema = null;

            tableSchema = resultTableList.Find(t => t.TableName == tableName);
            if (tableSchema == null)
            {
                // Only the first fragment listing the name is used.
                var fragment = resultFragmentList.Find(r => r.InstanceNames.ContainsKey(tableName));
                if (fragment != null)
                {
                    tableSchema = resultTableList.Find(t => t.TableName == fragment.ProjectGuid);
                }
            }
            return tableSchema;
        }

        /// <summary>
        /// Depth-first walk: every nested table is created one level deeper, named after its column
        /// name, before the current table is created or altered.
        /// </summary>
        private void BuildDatabaseSchemaRecursive(
            SqlConnection connection,
            DataTable currentTable,
            List<DataTable> tableSchemas,
            string projectName,
            int level,
            string tableId,
            List<ProjectResults.ResultFragment> resultFragmentList)
        {
            // Recurse first so that any child tables are created, before the following table (which likely contains a parent id) is created.
            for (int i = 0; i < currentTable.Columns.Count; i++)
            {
                if (currentTable.Columns[i].DataType == typeof(DataTable))
                {
                    DataTable newTableSchema = FindSchema(currentTable.Columns[i].ColumnName, tableSchemas, resultFragmentList);
                    BuildDatabaseSchemaRecursive(connection, newTableSchema, tableSchemas, projectName, level + 1, currentTable.Columns[i].ColumnName, resultFragmentList);
                }
            }
            // tableId becomes the repeater id, so a nested column "Addresses" under project "My
            // Project" yields the table name "Results_MyProject_Addresses".
            ModifyResultsTable(connection, currentTable, projectName, level, tableId);
        }

        /// <summary>
        /// Ensures the SQL table for this schema exists and has a column for every non-table
        /// column. A new table starts with RowId and RunID as a composite clustered primary key;
        /// nested tables (level 1 and deeper) also get a ParentRowId column linking them to the
        /// parent row's RowId.
        /// </summary>
        private void ModifyResultsTable(SqlConnection connection, DataTable results, string projectName, int level, string repeaterId = null)
        {
            if (repeaterId == null)
            {
                repeaterId = string.Empty;
            }

            string tableName = GetTableName(projectName, repeaterId);

            // Check on the sql side
            using (var cmd = new SqlCommand()
            {
                Connection = connection,
                CommandTimeout = 60,
                CommandText = "SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = @tableName AND TABLE_SCHEMA = 'dbo'"
            })
            {
                cmd.Parameters.AddWithValue("@tableName", tableName);
                var res = cmd.ExecuteScalar();
                // When the table already exists its key and constraint are left untouched; only
                // columns are added or changed below.
                if (res == null)
                {
                    // Create the table
                    using (var cmdCreate = new SqlCommand()
                    {
                        Connection = connection,
                        CommandTimeout = 60,
                        CommandText = "CREATE TABLE [dbo].[" + EscapeBrackets(tableName) + "] ([RowId] [uniqueidentifier] NOT NULL, [RunID] [uniqueidentifier] NOT NULL CONSTRAINT [" + EscapeBrackets(GetPrimaryKeyName(projectName, repeaterId)) + "] PRIMARY KEY CLUSTERED ([RowId], [RunID] ASC));"
                    })
                    {
                        cmdCreate.ExecuteNonQuery();
                    }
                }
            }

            // We need to create some columns, check what we have
            if (level >= 1)
            {
                // Child aka parent row id
                UpdateColumn(connection, tableName, "ParentRowId", typeof(Guid));
            }

            // DataTable-typed columns are skipped because they become separate tables, and each
            // remaining name is passed through GetColumnName so it matches what
            // InsertResultsRecursive maps during bulk copy.
            for (int i = 0; i < results.Columns.Count; i++)
            {
                Type colType = results.Columns[i].DataType;
                if (colType != typeof(DataTable))
                {
                    string columnName = GetColumnName(results.Columns[i].ColumnName);

                    // Don't bother with columns we've already created exempt them
                    if (columnName != "_RunID" && columnName != "RowId" && columnName != "ParentRowId")
                    {
                        UpdateColumn(connection, tableName, columnName, colType);
                    }
                }
            }
        }

        /// <summary>
        /// Brings one column in line with the wanted name and CLR type. If no column exists it is
        /// created; if one matches only without regard to case it is renamed to the exact casing;
        /// if its SQL type differs, the old column is renamed with a UTC timestamp prefix so its
        /// data is kept, and a fresh column with the new type is added.
        /// </summary>
        private static void UpdateColumn(SqlConnection connection, string tableName, string columnName, Type columnType)
        {
            string exitingColumnName = null;
            string existingColumnType = null;
            using (var cmdUpdate = new SqlCommand()
            {
                Connection = connection,
                CommandTimeout = 60,
                CommandText = "SELECT DATA_TYPE, COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @TableName AND COLUMN_NAME = @ColumnName"
            })
            {
                cmdUpdate.Parameters.AddWithValue("@tableName", tableName);
                cmdUpdate.Parameters.AddWithValue("@columnName",  columnName);

                using (var sqlReader = cmdUpdate.ExecuteReader())
                {
                    if (sqlReader.HasRows)
                    {
                        sqlReader.Read();
                        exitingColumnName = sqlReader["COLUMN_NAME"].ToString();
                        existingColumnType = sqlReader["DATA_TYPE"].ToString();
                    }
                }
            }

            // The lookup compares names under the database collation, so under a case-insensitive
            // collation a column differing only in case is found here and renamed below.
            if (exitingColumnName == null)
            {
                // Create a new column
                CreateColumn(connection, tableName, columnName, columnType);
            }
            else
            {
                // Column with different capitalization
                if (!string.Equals( exitingColumnName, columnName, StringComparison.Ordinal))
                {
                    // The returned name becomes the column's current name for the type check and
                    // any further rename.
                    exitingColumnName = RenameColumn(connection, tableName, exitingColumnName, columnName);
                }

                if (!GetSQLDataType(columnType).StartsWith(existingColumnType, StringComparison.OrdinalIgnoreCase))
                {
                    // Type changed, rename old column then create a new one
                    exitingColumnName = RenameColumn(connection, tableName, exitingColumnName, $"{DateTime.UtcNow:yyyyMMddhhmmss}_{columnName}");
                    // Runs after the old column was moved aside, so the original name is free; for
                    // example a text column "Age" replaced by a decimal becomes "<timestamp>_Age"
                    // beside a new DECIMAL(18,6) "Age".
                    CreateColumn(connection, tableName, columnName, columnType);
                }
            }
        }

        private static string RenameColumn(SqlConnection connection, string tableName, string currentName, string newName)
        {
            using (var cmdUpdate = new SqlCommand()
            {
                Connection = connection,
                CommandTimeout = 60,
                CommandType = CommandType.StoredProcedure,
                CommandText = "sp_rename"
            })
            {
                cmdUpdate.Parameters.AddWithValue("@objname", $"[{EscapeBrackets(tableName)}].[{EscapeBrackets(currentName)}]");
                // The new name goes through GetColumnName, so a renamed column gets the same
                // treatment as every other generated column name.
                cmdUpdate.Parameters.AddWithValue("@newname", GetColumnName(EscapeBrackets(newName)));
                cmdUpdate.Parameters.AddWithValue("@objtype", "COLUMN");
                cmdUpdate.ExecuteNonQuery();
            }

            return newName;
        }

        /// <summary>
        /// Adds one nullable column whose SQL type comes from GetSQLDataType; table and column
        /// names are bracket-escaped because DDL cannot take them as parameters.
        /// </summary>
        private static void CreateColumn(SqlConnection connection, string tableName, string columnName, Type columnType)
        {
            // Column doesn't exist, create it
            using (SqlCommand cmdUpdate = new SqlCommand())
            {
                cmdUpdate.Connection = connection;
                cmdUpdate.CommandTimeout = 60;
                // No NOT NULL is given, so rows inserted earlier simply get NULL in the new
                // column.
                cmdUpdate.CommandText = "ALTER TABLE DBO.[" + EscapeBrackets(tableName) + "]  ADD [" + EscapeBrackets(columnName) + "] " + GetSQLDataType(columnType) + ";";
                cmdUpdate.ExecuteNonQuery();
            }
        }

        /// <summary>
        /// Builds a SQL identifier of at most 128 characters from a prefix, a description with
        /// square brackets removed (optionally camel-cased) and an optional "_id" suffix. Only the
        /// description is shortened, so the prefix and suffix are always kept whole.
        /// </summary>
        private static string GetSafeSqlName(string prefix, string description, string id, bool descriptionToCamelCase)
        {
            // SQL error if database or table name too long (limit default to 128) so strip the description
            description = description.Replace("[", string.Empty).Replace("]", string.Empty);
            if (descriptionToCamelCase)
            {
                description = ToCamelCase(description);
            }

            if (!string.IsNullOrEmpty(id))
            {
                // For example, prefix "Results_" (8), id "Items" (5) and a 200-character
                // description: 8 + 200 + 1 + 5 exceeds 128, so the description is cut to 128 - 14
                // = 114 characters and the total is exactly 128.
                if (prefix.Length + description.Length + "_".Length + id.Length > 128)
                {
                    description = description.Substring(0, 128 - (prefix.Length + "_".Length + id.Length));
                }
                return prefix + description + "_" + id;
            }
            else
            {
                // Without an id no underscore is added, so the description keeps up to 128 minus
                // the prefix length characters.
                if ((prefix + description).Length > 128)
                {
                    description = description.Substring(0, 128 - prefix.Length);
                }
                return prefix + description;
            }
        }

        /// <summary>
        /// Joins space-separated words, capitalizing the first letter of each and lowercasing the
        /// rest; " my  SQL project " becomes "MySqlProject".
        /// </summary>
        private static string ToCamelCase(string sourceString)
        {
            // Format sourceString in CamelCase by removing spaces
            string formatedString = string.Empty;
            int formatedWordStart = 0;
            int i = 0;
            // The trailing space makes the loop's space check also close the last word.
            sourceString = sourceString.Trim() + " ";
            while (i < sourceString.Length)
            {
                if (sourceString[i] == ' ')
                {
                    // Appends the word from formatedWordStart up to i, with only its first
                    // character upper-cased.
                    formatedString += char.ToUpper(sourceString[formatedWordStart]).ToString() + ((sourceString.Substring(formatedWordStart + 1, i - formatedWordStart - 1)).ToLower());
                    // Move to the next unformated word
                    formatedWordStart = i + 1;
                    // Skip spaces that are not needed
                    while (formatedWordStart < sourceString.Length && sourceString[formatedWordStart] == ' ')
                    {
                        // Both indexes advance together over runs of spaces, so consecutive spaces
                        // never produce empty words.
                        formatedWordStart++;
                        i++;
                    }
                }
                i++;
            }
            return formatedString;
        }

        /// <summary>
        /// Maps result column types to SQL types; UpdateColumn checks whether this string starts
        /// with the DATA_TYPE reported by INFORMATION_SCHEMA, so "DECIMAL(18,6)" matches "decimal"
        /// and "NVARCHAR(MAX)" matches "nvarchar".
        /// </summary>
        private static string GetSQLDataType(Type columnType)
        {
            if (columnType == typeof(bool))
            {
                return "BIT";
            }
            else if (columnType == typeof(DateTime))
            {
                return "DATETIME";
            }
            else if (columnType == typeof(decimal))
            {
                return "DECIMAL(18,6)";
            }
            else if (columnType == typeof(Guid))
            {
                return "UNIQUEIDENTIFIER";
            }
            else
            {
                // Every other type, including string, becomes NVARCHAR(MAX).
                return "NVARCHAR(MAX)";
            }
        }

        

        /// <summary>
        /// Insert the results into the named table.  If the results DataTable has a child DataTable, recurse and insert this into its
        /// relevant table.
        /// </summary>
        /// <param name="connection">SQL connection</param>
        /// <param name="results">Datatable to insert</param>
        /// <param name="wizardSession">Wizard session</param>
        /// <param name="level">Table level, 0=parent, 1=child, 2=grandchild etc</param>
        /// <param name="repeatLayoutId">Repeat layout identifier for tables that aren't the parent table (used for child relationships)</param>
        /// <param name="parentId">ParentId from previous level (null for parent table)</param>
        private void InsertResultsRecursive(SqlConnection connection, DataTable results, WizardSession wizardSession, int level, string repeatLayoutId, string parentId)
        {
            // One bulk copy per DataTable; it stays open while the nested tables are inserted
            // below, so child rows reach the server before this table's rows.
            using (SqlBulkCopy bulkCopy = new SqlBulkCopy(connection))
            {
                // Uses the same naming as schema creation, so a null repeatLayoutId targets the
                // root table and a column name targets the matching nested table.
                bulkCopy.DestinationTableName = "[" + GetTableName(wizardSession.WizardModel.Name, repeatLayoutId) + "]";

                // The root table is expected to have exactly one row, identified by the session's
                // ProjectLog value.
                if (level == 0)
                {
                    #region Parent Table
                    // Add extra columns
                    results.Columns.Add(new DataColumn("RowId", typeof(Guid)));

                    // Add the guid to the parent
                    results.Rows[0]["RowId"] = wizardSession.ProjectLog;

                    // Column map (want nice looking column names)
                    results.Columns["_RunID"].ColumnName = "RunID";
                    // These renames give the columns created in BuildDatabaseSchema; after
                    // renaming, the names carry no underscore prefix, so GetColumnName leaves them
                    // unchanged.
                    results.Columns["_Username"].ColumnName = "Username";
                    results.Columns["_Completion_Time_UTC"].ColumnName = "CompletionTimeUTC";
                    results.Columns["_Completed"].ColumnName = "Completed";
                    results.Columns["_WorkflowInProgress"].ColumnName = "WorkflowInProgress";
                    results.Columns["_CurrentState"].ColumnName = "CurrentState";
                    #endregion Parent Table
                }
                else if (level >= 1)
                {
                    #region Child Tables
                    // Tables marked as fragments get a new RowId for their first row; any other
                    // nested table must already have a RowId column, since it is read below for
                    // its own children.
                    if (results.ExtendedProperties.ContainsKey("isFragment"))
                    {
                        results.Columns.Add(new DataColumn("RowId", typeof(Guid)));
                        results.Rows[0]["RowId"] = Guid.NewGuid();
                    }

                    // Every nested row carries the session's RunID, which
                    // DeleteExistingProjectResults uses to clear it on a later pass, and the RowId
                    // of the parent row it belongs to.
                    results.Columns.Add(new DataColumn("RunID", typeof(Guid)));
                    results.Columns.Add(new DataColumn("ParentRowId", typeof(Guid)));

                    foreach (DataRow row in results.Rows)
                    {
                        row["ParentRowId"] = parentId;
                        row["RunID"] = wizardSession.Variables.RunId;
                    }
                    #endregion Child Tables
                }

                // recurse into any child tables
                for (int i = 0; i < results.Columns.Count; ++i)
                {
                    // DataTable-typed columns are not mapped for bulk copy, so their cells are
                    // written only through the recursion into their own tables.
                    string colName = results.Columns[i].ColumnName;
                    if (results.Columns[i].DataType == typeof(DataTable))
                    {
                        for (int j = 0; j < results.Rows.Count; j++)
                        {
                            // Each non-null nested table cell is inserted one level deeper, named
                            // after this column and linked to the RowId of the row that holds it.
                            if (results.Rows[j][i] != DBNull.Value)
                            {
                                InsertResultsRecursive(connection, (DataTable)results.Rows[j][i], wizardSession, level + 1, colName, results.Rows[j]["RowId"].ToString());
                            }
                        }
                    }
                    else
                    {
                        // The column is renamed in place so the source and destination mapping
                        // names are identical and match the column UpdateColumn created.
                        colName = GetColumnName(colName);

                        results.Columns[i].ColumnName = colName;
                        bulkCopy.ColumnMappings.Add(colName, colName);

                    }

                }

                try
                {
                    // Only mapped columns are sent; any destination column not mapped, such as a
                    // column left behind by a type change, receives NULL.
                    bulkCopy.WriteToServer(results);
                }
                catch (InvalidOperationException ex)
                {
                    string columns = string.Empty;
                    foreach (SqlBulkCopyColumnMapping bulkCol in bulkCopy.ColumnMappings)
                    {
                        columns += bulkCol.DestinationColumn + Environment.NewLine;
                    }
                    EventLogController.LogException("ProjectResultsToSqlAction SqlBulkCopy.WriteToServer InvalidOperationException" + Environment.NewLine + "TABLE:" + bulkCopy.DestinationTableName +
                                                    Environment.NewLine + "COLUMNS:" + columns, ex);
                    // The failure is logged with the destination table and mapped column names,
                    // then rethrown so RunAsync's catch marks the whole run as failed.
                    throw;
                }

            }
        }

        /// <summary>
        /// Generates a unique name
        /// </summary>
        /// <param name="projectName">the project name</param>
        /// <param name="repeaterIdentifer">Repeat layout identifier; leave null for parent table</param>
        private string GetPrimaryKeyName(string projectName, string repeaterIdentifer = null)
        {
            // A null or empty repeater id yields a name without the "_id" suffix.
            if (string.IsNullOrEmpty(repeaterIdentifer))
            {
                repeaterIdentifer = string.Empty;
            }

            // Built like the table name but with "PK_Results_", so each table's constraint name
            // stays distinct, for example "PK_Results_MyProject_Items".
            return GetSafeSqlName("PK_Results_", projectName, repeaterIdentifer, true);
        }

        /// <summary>
        /// Generates a unique name
        /// </summary>
        /// <param name="projectName">the project name</param>
        /// <param name="repeaterIdentifer">Repeat layout identifier; leave null for parent table</param>
        private string GetTableName(string projectName, string repeaterIdentifer = null)
        {
            // A null or empty repeater id selects the root table of the project.
            if (string.IsNullOrEmpty(repeaterIdentifer))
            {
                repeaterIdentifer = string.Empty;
            }

            // For example, project "my project" with repeater "Items" gives
            // "Results_MyProject_Items", and with no repeater gives "Results_MyProject".
            return GetSafeSqlName("Results_", projectName, repeaterIdentifer, true);
        }

        /// <summary>
        /// Generates a unique name
        /// </summary>
        /// <param name="columnName">Column name to format</param>
        private static string GetColumnName(string columnName)
        {
            // Table column names need a unique indentifier appened if the column is coming from a repeating node;
            // so remove the _qid.rid bit
            Regex expr = new Regex("_q[0-9]*.[0-9]*$");

            // The pattern matches a trailing "_q", digits, any one character and more digits, such
            // as "_q12.3".
            if (expr.IsMatch(columnName))
            {
                // Splits at the last underscore, so "Name_q12.3" gives the description "Name" and
                // the id "q12.3".
                int lastDelimiter = columnName.LastIndexOf('_');
                // The suffix is kept and only the text before it is shortened, so the result stays
                // within 128 characters; short names such as "Name_q12.3" come back unchanged.
                columnName = GetSafeSqlName(string.Empty, columnName.Substring(0, lastDelimiter),
                      columnName.Substring(lastDelimiter + 1, columnName.Length - lastDelimiter - 1), false);
            }

            return columnName;
        }

        /// <summary>
        /// Escapes ] character in SQL names
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        private static string EscapeBrackets(string value)
        {
            // Null and empty names both become an empty string, so callers can concatenate the
            // result without checking.
            if (string.IsNullOrEmpty(value))
            {
                return "";
            }
            // Doubling ']' keeps a name intact inside a bracket-quoted SQL identifier, for example
            // "a]b" becomes "[a]]b]".
            return value.Replace("]", "]]");
        }
    }
}

/*
 * Runs a SQL Server stored procedure as a wizard action and returns its scalar result as the
 * single Response output. RunAsync resolves the connection string, the procedure name and any
 * key/value parameters, and rejects missing values. It then passes them to
 * CallStoredProcedureAsync, which opens a connection, binds each parameter, swaps a placeholder
 * value for the serialized answer file, and executes the procedure. Any failure along the way is
 * recorded in the action's messages and makes the result Fail instead of propagating.
 */
using Cybevex.Extension.Action;
using Cybevex.QAWizard;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Threading.Tasks;

namespace Cybevex.Extension.ActionBuiltin
{
    internal class SQLServerAction : ActionConnector
    {
        /// <summary>
        /// These GUIDs link the setting, inputs and output declared by the GetAvailable methods to
        /// the values RunAsync reads and writes. Changing one on only one side breaks that link.
        /// </summary>
        private readonly Guid m_SettingsElementDefaultConn = new Guid("1ADAC843-D5C6-4843-B2FB-AFA7B23ACEDC");
        private readonly Guid m_AttributeConnOverride = new Guid("B9C2C419-2395-4EA2-9511-43E38CC7A46A");
        private readonly Guid m_AttributeStoredProcName = new Guid("CBD95F32-3C0D-4DBB-A9AE-27365CF1484F");
        private readonly Guid m_AttributeStoredProcParams = new Guid("DF33399F-F148-450E-AC23-004634AAF41A");
        private readonly Guid m_ActionOutputProcOutput = new Guid("F5B0E2D0-0982-4053-809C-7BF029888CD8");
        /// <summary>
        /// Shared by the output declaration and the output object built in RunAsync, so the two
        /// names stay identical.
        /// </summary>
        private const string RESPONSE_OUTPUT = "Response";

        public override ExtensionIdentity ExtensionIdentity { get; protected set; } =
            new ExtensionIdentity()
            {
                Id = new Guid("A2A5A7BF-D138-462A-B3BC-1E1378B5FAD3"),
                Name = "Save to SQL Server Database",
                UsesDocuments = DocumentUsage.Never
            };

        public override GlobalSettingIdentity GlobalSettingIdentity { get; protected set; } = new GlobalSettingIdentity()
        {
            Id = new Guid("0E792312-BAFE-444A-A789-C7B0B4111938"),
            Name = "SQL Server"
        };

        /// <summary>
        /// Declares one global setting that holds the default connection string, encrypted and
        /// masked when displayed. Because DefaultValue is null, RunAsync fails unless this setting
        /// or the per-action override has a value.
        /// </summary>
        public override List<GlobalSetting> GetAvailableGlobalSettings()
        {
            var result = new List<GlobalSetting>()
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
            return result;
        }

        public override List<AvailableInput> GetAvailableInputs()
        {
            // The parameter input is key/value: in CallStoredProcedureAsync each key becomes a
            // parameter name and each value its argument.
            var result = new List<AvailableInput>
            {
                new AvailableInput() { Id = m_AttributeConnOverride, Name = "SQL Server Connection String" },
                new AvailableInput() { Id = m_AttributeStoredProcName, Name = "Stored Procedure Name" },
                new AvailableInput() { Id = m_AttributeStoredProcParams, Name = "Stored Procedure Parameter", InstanceLimit = 0, IsKeyValue = true }
            };
            return result;
        }

        public override List<AvailableOutput> GetAvailableOutputs()
        {
            var result = new List<AvailableOutput>
            {
                new AvailableOutput() { Id = m_ActionOutputProcOutput, Name = RESPONSE_OUTPUT },
            };
            return result;
        }

        public SQLServerAction() { }

        public override bool SupportsUI()
        {
            return false;
        }

        public override bool SupportsRun()
        {
            return true;
        }

        public override async Task<ActionResult> RunAsync(ActionProperties properties)
        {
            ActionResult sqlServerRoutingResult = new ActionResult();

            try
            {
                // The per-action connection input is tried first, then the global default setting,
                // then null.
                var connSettingRaw = properties.GetInputValue<string>(
                    m_AttributeConnOverride, m_SettingsElementDefaultConn, null);
                var spName = properties.GetInputValue<string>(m_AttributeStoredProcName, null);
                var spParams = properties.GetInputKeyValues<string>(m_AttributeStoredProcParams);

                // Throwing here sends control to the catch below, which records the text and sets
                // Fail before anything is executed.
                if (string.IsNullOrEmpty(connSettingRaw))
                    throw new ApplicationException("No SQL Server connection string. Set a default in Manage or check action properties in Design.");

                if (string.IsNullOrEmpty(spName))
                    throw new ApplicationException("No stored procedure name. Check action properties in Design.");

                // The output object is attached to the result only after the procedure call
                // succeeds.
                Model.ActionOutput executeScalarResponse = new Model.ActionOutput()
                {
                    ID = m_ActionOutputProcOutput,
                    Name = RESPONSE_OUTPUT
                };

                executeScalarResponse.Value = await CallStoredProcedureAsync(
                            spParams, connSettingRaw, spName, properties.Context.Wizard);

                sqlServerRoutingResult.Result = QAWizard.Design.ActionResultType.Success;
                sqlServerRoutingResult.Outputs = new List<Model.ActionOutput>() { executeScalarResponse };
            }
            catch (System.Exception ex)
            {
                // Every exception, including the wrapped one from CallStoredProcedureAsync,
                // becomes a user message; Outputs stays unset on failure.
                properties.AddMessage(ex.Message, "SQL Server Action Error");
                sqlServerRoutingResult.Result = QAWizard.Design.ActionResultType.Fail;
            }

            return sqlServerRoutingResult;
        }

        private async Task<string> CallStoredProcedureAsync(IDictionary<string, string> parameters,
            string connStr, string spName, WizardSession wizard)
        {
            try
            {
                // SqlConnection rejects a Provider keyword, so this exact, case-sensitive token is
                // removed to let OLE DB-style strings work. Other provider text is left untouched.
                using (var conn = new SqlConnection(connStr.Replace("Provider=SQLOLEDB.1", "")))
                {
                    await conn.OpenAsync();

                    SqlCommand cmd = new SqlCommand(spName, conn);
                    cmd.CommandType = CommandType.StoredProcedure;
                    // Allows up to 300 seconds for the procedure to run.
                    cmd.CommandTimeout = 300;

                    foreach (var spParam in parameters)
                    {
                        string key = spParam.Key;
                        // A missing prefix is added, so "CustomerId" becomes "@CustomerId" while
                        // "@Id" stays as it is.
                        if (!key.StartsWith("@", StringComparison.Ordinal)) key = "@" + key;

                        // The placeholder token, matched case-insensitively, is replaced by the
                        // whole answer file in Standard format rather than passed literally.
                        if (spParam.Value.Equals("[cybevexanswerfile]",
                        StringComparison.OrdinalIgnoreCase))
                        {
                            var answerFile = wizard.WizardToString(
                                QAWizard.AnswerFileFormat.Standard);
                            cmd.Parameters.AddWithValue(key, answerFile);
                        }
                        else
                        {
                            // Every value is a string, so AddWithValue binds each parameter as a
                            // string type and SQL Server converts it where the procedure expects
                            // another type.
                            cmd.Parameters.AddWithValue(key, spParam.Value);
                        }
                    }

                    // ExecuteScalar returns the first column of the first row. It returns null
                    // when there are no rows, which becomes an empty string; a DBNull also
                    // converts to an empty string.
                    var scalar = await cmd.ExecuteScalarAsync();

                    return scalar == null ? String.Empty : scalar.ToString();
                }
            }
            catch (Exception ex)
            {
                // The procedure name is included in the message because RunAsync shows only the
                // message text to the user.
                throw new Exception("Execution of stored procedure '" + spName + "' failed with error: '" + ex.Message + "'");
            }
        }
    }
}

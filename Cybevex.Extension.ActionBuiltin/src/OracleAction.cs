/*
 * Runs an Oracle stored procedure through OLE DB and returns its scalar result as the Response
 * output; the action uses no documents. RunAsync reads a connection string, a procedure name and a
 * parameter text block, and fails early if any of them is empty. EvaluateParameters turns the text
 * block into name/value pairs, putting the wizard's serialized answers in place of a placeholder
 * value. CallStoredProcedureAsync then binds those pairs and runs the procedure. Any exception
 * from these steps ends in RunAsync's catch, which adds the message and sets Fail.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.Threading.Tasks;
using Cybevex.Extension.Action;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using AvailableOutput = Cybevex.Extension.Action.AvailableOutput;
using AvailableInput = Cybevex.Extension.Action.AvailableInput;

namespace Cybevex.Extension.ActionBuiltin
{
    class OracleAction : ActionConnector
    {
        public override GlobalSettingIdentity GlobalSettingIdentity { get; protected set; } = new GlobalSettingIdentity() { Id = new Guid("431A79C9-E9D7-4C40-B6A6-04C7AF692ADD"), Name = "Oracle" };
        private readonly Guid m_SettingsElementDefaultConn = new Guid("854E3346-2B9C-4C23-9C92-BBA089DAF6FA");
        private readonly Guid m_AttributeConnOverride = new Guid("E1BE65D8-A813-449B-B306-407DCE5AF547");
        private readonly Guid m_AttributeStoredProcName = new Guid("BE592C17-35D1-478A-B486-EAE6F7E5E16B");
        private readonly Guid m_AttributeStoredProcParams = new Guid("997D6E8E-AC49-4B8B-8FD1-95552C58997C");
        private readonly Guid m_ActionOutputProcOutput = new Guid("64305E1A-92B3-4043-8A49-C158A99D0C8F");
        private const string RESPONSE_OUTPUT = "Response";
        private const string ACTIONNAME = "Save to Oracle Database";

        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity()
        {
            Id = new Guid("6C8F8992-D770-4309-9BDD-1911014565F2"),
            Name = ACTIONNAME,
            UsesDocuments = DocumentUsage.Never
        };

        public override List<GlobalSetting> GetAvailableGlobalSettings()
        {
            return new List<GlobalSetting>() 
            {
                new GlobalSetting() 
                { 
                    // This setting is the fallback connection string, and its default is null.
                    // With no override input either, RunAsync stops at the empty-connection check.
                    Id = m_SettingsElementDefaultConn,
                    Name = "Default Oracle Connection String",
                    ObfuscateDisplay = true,
                    Encrypt = true,
                    SortOrder = 0, 
                    DefaultValue = null 
                }             
            };
        }

        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>() 
            {
                new AvailableInput() { Id = m_AttributeConnOverride, Name = "Oracle Connection String" },
                new AvailableInput() { Id = m_AttributeStoredProcName, Name = "Stored Procedure Name" },
                new AvailableInput() { Id = m_AttributeStoredProcParams, Name = "Stored Procedure Parameters" }
            };
        }

        public override List<AvailableOutput> GetAvailableOutputs()
        {
            return new List<AvailableOutput>() 
            {
                new AvailableOutput() { Id = m_ActionOutputProcOutput, Name = RESPONSE_OUTPUT }             
            };
        }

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
            // Result is set to Success only after the procedure call returns; any exception before
            // that leaves it to the catch block, which sets Fail.
            var oleDbRoutingResult = new ActionResult();
            List<ActionOutput> outputs = new List<ActionOutput>();

            try
            {
                // Retreive custom settings
                string connStr = properties.GetInputValue(m_AttributeConnOverride, m_SettingsElementDefaultConn, (string)null);
                string spName = properties.GetInputValue(m_AttributeStoredProcName, (string)null);
                string processedParams = properties.GetInputValue(m_AttributeStoredProcParams, (string)null);

                // The lookup above is given both the override input id and the default-setting id;
                // if it still yields nothing, the run fails here.
                if (string.IsNullOrEmpty(connStr))
                {
                    throw new ApplicationException("No Oracle connection string. Set a default in Manage or check action properties in Design.");
                }
                if (string.IsNullOrEmpty(spName))
                {
                    throw new ApplicationException("No stored procedure name. Check action properties in Design.");
                }
                // All three checks throw ApplicationException into the catch below, so the parsing
                // and the call never see a null value.
                if (string.IsNullOrEmpty(processedParams))
                {
                    throw new ApplicationException("No stored procedure parameters'. Check action properties in Design.");
                }

                //Read Parameters
                var spParams = EvaluateParameters(processedParams, properties.Context.Wizard);

                //Execute SP
                outputs.Add(new ActionOutput()
                {
                    ID = m_ActionOutputProcOutput,
                    Name = RESPONSE_OUTPUT,
                    Value = await CallStoredProcedureAsync(spParams, connStr, spName)
                });

                // Outputs is assigned only on success; a failed run leaves it at ActionResult's
                // default.
                oleDbRoutingResult.Outputs = outputs;
                oleDbRoutingResult.Result = ActionResultType.Success;
            }
            catch (Exception ex)
            {
                properties.AddMessage(ex.Message, "Oracle Action Error");
                oleDbRoutingResult.Result = ActionResultType.Fail;
            }

            return oleDbRoutingResult;
        }

        /// <summary>
        /// Evaluate the stored procedure parameters in the format of newline delimited values p_paramname=value  
        /// </summary>
        /// <param name="processedParams"></param>
        /// <returns></returns>
        private Dictionary<string, string> EvaluateParameters(string processedParams, WizardSession wizard)
        {
            Dictionary<string, string> dictParams = new Dictionary<string, string>();

            //trim first two chars ("p_") off the string so that we can check for subsequent carriage returns when iterating over the collection.
            processedParams = processedParams.Substring(2);

            //split input into array of parameter=value'
            string[] paramArr = processedParams.Split(new string[] { "\rp_", "\np_" }, StringSplitOptions.RemoveEmptyEntries);

            // The input is split on "p_" at the start of each line, after its first two characters
            // were cut off above. For example, "p_id=5\np_doc=x" gives "id=5" and "doc=x", and the
            // prefix is re-added to give "p_id" and "p_doc". With "\r\n" line ends, the split
            // matches "\np_", so a trailing "\r" stays on the earlier entry.
            for (int paramCounter = 0; paramCounter <= paramArr.Length - 1; paramCounter++)
            {
                if (!string.IsNullOrEmpty(paramArr[paramCounter]))
                {
                    //Get param name by taking all chars up to the '=' sign
                    var paramName = "p_" + paramArr[paramCounter].Substring(0, paramArr[paramCounter].IndexOf('=')).Trim();

                    //Param Val 
                    //Substring param val to start at '=' + 1 character and go to the length of the input less the param name.
                    var paramVal = paramArr[paramCounter].Substring(paramArr[paramCounter].IndexOf('=') + 1,
                        paramArr[paramCounter].Length -
                        paramArr[paramCounter].IndexOf('=') - 1);

                    // Trimming removes the trailing "\r" left by "\r\n" line ends, as well as
                    // spaces around the '='.
                    paramVal = paramVal.Trim();

                    // Only the first '=' separates name from value, so "doc = a=b" yields "p_doc"
                    // with value "a=b". The placeholder is matched case-insensitively after
                    // trimming.
                    if (!paramVal.Equals("[cybevexanswerfile]", StringComparison.OrdinalIgnoreCase))
                    {
                        // A repeated parameter name makes Dictionary.Add throw, and RunAsync then
                        // reports the run as failed.
                        dictParams.Add(paramName, paramVal);
                    }
                    else
                    {
                        // The whole wizard, serialized in the standard answer-file format, becomes
                        // this parameter's value.
                        dictParams.Add(paramName, wizard.WizardToString(AnswerFileFormat.Standard));
                    }
                }
            }

            return dictParams;
        }

        /// <summary>
        /// Call Stored Procedure
        /// </summary>
        /// <param name="parameters">Params incl. param names and Answerfile should be added in order.</param>
        /// <param name="connStr">OLEDB Conn Str</param>
        /// <param name="spName">SP Name</param>
        private async Task<string> CallStoredProcedureAsync(Dictionary<string, string> parameters, string connStr, string spName)
        {
            OleDbConnection conn = null;

            try
            {
                // The connection is created inside the try, so the finally block closes it whether
                // opening, binding or executing fails.
                conn = new OleDbConnection(connStr);
                await conn.OpenAsync();

                using (OleDbCommand cmd = new OleDbCommand(spName, conn))
                {
                    cmd.CommandType = CommandType.StoredProcedure;
                    // The command timeout is 300 seconds, i.e. five minutes.
                    cmd.CommandTimeout = 300;

                    foreach (string paramName in parameters.Keys)
                    {
                        // Every value is bound as a string. OleDbCommand matches parameters by
                        // position rather than by name, so the procedure receives them in the
                        // order the dictionary enumerates them.
                        cmd.Parameters.AddWithValue(paramName, parameters[paramName]);
                    }

                    // Execute and return the result back to the hidden variable
                    var executeScalar = await cmd.ExecuteScalarAsync();
                    // A null scalar, meaning no result row, falls through to String.Empty below.
                    if (executeScalar != null)
                    {
                        return executeScalar.ToString();
                    }
                }
            }
            catch (Exception ex)
            {
                // This wraps the error with the procedure name, keeping only the original message
                // and not the original exception.
                throw new Exception("Execution of stored procedure '" + spName + "' failed with error: '" + ex.Message + "'");
            }
            finally
            {
                if (conn != null)
                {
                    // Close runs on every exit path, including the early return from inside the
                    // using block.
                    conn.Close();
                }
            }
            // This is reached only when the scalar result was null.
            return String.Empty;
        }
    }
}

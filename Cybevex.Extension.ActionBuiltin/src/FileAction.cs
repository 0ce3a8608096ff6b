/*
 * Saves each document of a run as a file in the folder given by the Output Folder input. It can
 * create that folder first, and it can log how long the writes took. The describe methods publish
 * one global setting, two inputs and one output under fixed Guids, and RunAsync reads values back
 * by those same Guids. RunAsync echoes the folder path as the output before checking it, then
 * writes each document under its cleaned display name plus extension. Every exception inside
 * RunAsync is caught and turned into a message plus a Fail result instead of propagating.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Cybevex.Extension.Action;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using ValueTypes = Cybevex.Extension.Action.ValueTypes;
using AvailableOutput = Cybevex.Extension.Action.AvailableOutput;
using AvailableInput = Cybevex.Extension.Action.AvailableInput;

namespace Cybevex.Extension.ActionBuiltin
{
    class FileAction : ActionConnector
    {
        /// <summary>
        /// Each Guid below is used both in the describe methods and in RunAsync's lookups, so the
        /// two places must change together.
        /// </summary>
        private readonly Guid m_SettingsElementLogWriteTime = new Guid("C8540F3C-1763-4DDC-83A9-39A72E7BF034");
        private readonly Guid m_PathInput = new Guid("0425FDB3-25DF-4D6C-A97D-6A8F0885BF68");
        private readonly Guid m_CreatePathInput = new Guid("2910C9D8-97F6-4D3A-886F-3CCC0F5F243A");
        private readonly Guid m_PathOutput = new Guid("7A7D89D2-CB97-4FDF-94D4-EE994EDD19AF");
        private const string ACTIONNAME = "Save to Disk";
        private const string FILE_PATH = "Output Folder";

        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity()
        {
            Id = new Guid("83025E4C-6A8D-448E-8267-75B7DE91510A"),
            Name = ACTIONNAME
        };

        public override GlobalSettingIdentity GlobalSettingIdentity { get; protected set; } = new GlobalSettingIdentity()
        {
            Id = new Guid("619B7471-DAC1-4E8E-8BC6-5FB49C253563"),
            Name = ACTIONNAME
        };

        public override List<GlobalSetting> GetAvailableGlobalSettings()
        {
            return new List<GlobalSetting>() 
            {
                new GlobalSetting() 
                { 
                    // The default is the string "False"; RunAsync reads the setting as a bool and
                    // falls back to false.
                    Id = m_SettingsElementLogWriteTime,
                    Name = "Add Write Time Message [True/False]",
                    DefaultValue = "False"
                }
            };
        }

        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>()
            {
                new AvailableInput()
                {
                    // The folder input has no ValueType, and RunAsync reads it as a string with a
                    // null fallback.
                    Id = m_PathInput,
                    Name = FILE_PATH,
                    Required = true, 
                },
                new AvailableInput()
                {
                    Id = m_CreatePathInput,
                    Name = "Create Folder",
                    ValueType = ValueTypes.Boolean
                }
            };
        }

        public override List<AvailableOutput> GetAvailableOutputs()
        {
            // The single output reuses the folder label and carries the input path back out
            // unchanged.
            return new List<AvailableOutput>() { new AvailableOutput() { Id = m_PathOutput, Name = FILE_PATH } };
        }

        public override bool SupportsUI()
        {
            // No End User interface for this Action so far
            return false;
        }

        public override bool SupportsRun()
        {
            return true;
        }

        public override async Task<ActionResult> RunAsync(ActionProperties properties)
        {
            var actionResult = new ActionResult();
            List<ActionOutput> outputs = new List<ActionOutput>();
            string path = null;

            try
            {
                // Result starts as Success and becomes Fail only in the missing-folder branch or
                // the catch blocks, so a run with no documents still succeeds.
                actionResult.Result = ActionResultType.Success;

                // The timing flag is read per business unit and defaults to false when no value is
                // found.
                var storeWriteTime = properties.GetGlobalSettingsValue(properties.Context.BusinessUnitGuid,
                    m_SettingsElementLogWriteTime, false);

                // Start by fetching the path, esp. so we can fail as early as possible 
                path = properties.GetInputValue(m_PathInput, (string)null);
                var createPath = properties.GetInputValue(m_CreatePathInput, false);

                // The path output is added before the empty check, so even a run that fails here
                // reports the path, possibly null, as its output.
                outputs.Add(new ActionOutput()
                {
                    ID = m_PathOutput,
                    Name = FILE_PATH,
                    Value = path
                });

                actionResult.Outputs = outputs;

                if (string.IsNullOrEmpty(path))
                {
                    // This reaches the general catch below, which records the message and sets
                    // Fail.
                    throw new ApplicationException("No output folder. Check action properties in Design.");
                }

                // Bail if we don't have any Documents to save
                if (properties.Documents.Count > 0)
                {
                    // Ensure the path exists; create if required
                    var pathExists = Directory.Exists(path);

                    // The folder is created only when the Create Folder input is true; otherwise a
                    // missing folder leads to the Fail branch.
                    if (createPath && !pathExists)
                    {
                        Directory.CreateDirectory(path);
                        // CreateDirectory throws if it cannot create the folder, so reaching this
                        // line means the folder exists.
                        pathExists = true;
                    }

                    if (pathExists)
                    {
                        //DateTime to store the start time of when the action was invoked, if opted.
                        var startTime = DateTime.MinValue;
                        if (storeWriteTime)
                        {
                            // startTime stays at MinValue, and is not used, when timing is off.
                            startTime = DateTime.UtcNow;
                        }

                        // Save the document(s) to disk.
                        foreach (var doc in properties.Documents)
                        {
                            // Only the display name is cleaned; the extension is appended as is,
                            // e.g. "Q1/Report" with ".pdf" gives "Q1Report.pdf". Documents that
                            // clean to the same name overwrite each other, because FileMode.Create
                            // truncates an existing file.
                            string fullPath = Path.Combine(path, GetCleanFilename(doc.DisplayName) + doc.Extension);

                            // The 1024-byte buffer with useAsync true lets CopyToAsync use
                            // asynchronous file IO, and FileShare.None locks the file while it is
                            // written. Both streams are disposed at the end of each iteration.
                            using (var binaryStream = await properties.GetDocumentStreamAsync(doc))
                            using (System.IO.Stream file = new FileStream(fullPath, FileMode.Create, FileAccess.Write, FileShare.None, 1024, true))
                            {
                                // Asynchronous file copy as per https://msdn.microsoft.com/en-us/library/hh873181%28vs.110%29.aspx
                                await binaryStream.CopyToAsync(file);
                            }
                        }

                        // Allow the log to store the time of when the Action is invoked.
                        if (storeWriteTime)
                        {
                            // The elapsed time spans every document together, including fetching
                            // each stream from the host, not a single file.
                            var totalDiskWriteTime = DateTime.UtcNow - startTime;
                            properties.Context.Wizard.AddMessage(
                                new Message(
                                    "Disk write to path '" + path + "' completed in " +
                                    totalDiskWriteTime.TotalMilliseconds + " milliseconds.", MessageLevel.Info));
                        }
                    }
                    else
                    {
                        // The folder is missing and was not created, so the run fails with a
                        // message instead of throwing.
                        properties.AddMessage(("Folder '" + path + "' does not exist"), "Save to Disk Action Error");
                        actionResult.Result = ActionResultType.Fail;
                    }
                }
                else
                {
                    // Having no documents is not an error: only a message is added, and Result
                    // stays Success.
                    properties.AddMessage("No documents generated to save to folder.", "Save to Disk Action Error");
                }
            }
            catch (NotSupportedException nsex)
            {
                // Path APIs throw NotSupportedException for some malformed paths, such as a colon
                // in the wrong place. This catch must stay before the general one to add the
                // folder hint.
                properties.AddMessage(nsex.Message + " Check output folder '" + path + "' property for illegal characters in Design.", "Save to Disk Action Error");
                actionResult.Result = ActionResultType.Fail;
            }
            catch (Exception ex)
            {
                properties.AddMessage(ex.Message, "Save to Disk Action Error");
                actionResult.Result = ActionResultType.Fail;
            }

            return actionResult;
        }

        private string GetCleanFilename(string name)
        {
            // The index check means the regex is built only when the name actually contains an
            // invalid character.
            var index = name.IndexOfAny(Path.GetInvalidFileNameChars());

            if (index > -1)
            {
                // Regex.Escape is needed because the invalid set includes characters such as the
                // backslash, which would otherwise break the character class. For example, "a:b?c"
                // becomes "abc".
                string invalid = "[" + Regex.Escape(new string(Path.GetInvalidFileNameChars())) + "]";
                name = System.Text.RegularExpressions.Regex.Replace(name, invalid, "");
            }

            return name;
        }
    }
}

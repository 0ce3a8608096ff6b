/*
 * Uploads each document of a wizard run to a SharePoint-style web location with HTTP PUT. The
 * target library and folder are first read from wizard metadata. They are then passed, with the
 * credentials, to GetInputValue together with run input ids and global setting ids, which
 * GetAvailableGlobalSettings and GetAvailableInputs declare. RunAsync builds one URL per document
 * from the library, the folder path and a cleaned, URL-encoded display name, and streams the
 * document there with a WebClient. Failures mark the whole result Fail instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Cybevex.Extension;
using Cybevex.Extension.Action;
using Microsoft.Security.Application;
using Cybevex.QAWizard.Design;
using AvailableInput = Cybevex.Extension.Action.AvailableInput;

namespace Cybevex.Connector.SharePoint
{
    /// <summary>
    /// Action connector whose setting and input ids are fixed constants, so every instance reports
    /// the same settings and inputs.
    /// </summary>
    public class SharePointAction : ActionConnector
    {
        /// <summary>
        /// Ids of the global settings holding the default root URL and credentials;
        /// GetAvailableGlobalSettings publishes them and RunAsync passes them to GetInputValue.
        /// </summary>
        private readonly Guid m_SettingsRootUrl;
        private readonly Guid m_SettingsUsername;
        private readonly Guid m_SettingsPassword;
        private readonly Guid m_SettingsDomain;
        /// <summary>
        /// Ids of the per-run inputs; RunAsync passes each one with its matching setting id, except
        /// the folder input, which has no setting.
        /// </summary>
        private readonly Guid m_InputRootUrl;
        private readonly Guid m_InputFolder;
        private readonly Guid m_InputUsername;
        private readonly Guid m_InputPassword;
        private readonly Guid m_InputDomain;
        /// <summary>
        /// Passed to GetInputValue as the final fallback for the credentials.
        /// </summary>
        private string m_UserName;
        private string m_Password;
        private string m_Domain;
        /// <summary>
        /// Characters the running platform forbids in file names, cached once for
        /// MakeValidFileName.
        /// </summary>
        private char[] m_InvalidChars;

        public SharePointAction()
        {
            ExtensionIdentity = new ExtensionIdentity { Id = new Guid("C9C7602B-D31D-4B68-AD07-CAF1B4F57922"), Name = "SharePoint" };
            GlobalSettingIdentity = new GlobalSettingIdentity { Id = ExtensionIdentity.Id, Name = ExtensionIdentity.Name };
            m_SettingsRootUrl = new Guid("E031CFCF-9255-4842-A160-4F248515CF50");
            m_SettingsUsername = new Guid("51BEAF57-8099-4C6E-9351-B0AC6A3ED7EE");
            m_SettingsPassword = new Guid("B3D68970-BA8D-4FA8-B24E-7D9B48B459B5");
            m_SettingsDomain = new Guid("E32A3D03-DA17-4D8F-8B4A-983992A1C02D");
            m_InputRootUrl = new Guid("F6E59A85-25EC-4F28-81BD-8CE2976D940D");
            m_InputFolder = new Guid("C61C2E0A-8527-4842-A081-4E33825E4831");
            m_InputUsername = new Guid("381B11BA-DE3A-47C5-A044-425FB7D1DB49");
            m_InputPassword = new Guid("0A583FFA-801A-4C90-B4EC-DB1AAEB2C04F");
            m_InputDomain = new Guid("E37A4117-B445-4940-8301-57E21CB40C53");
            m_InvalidChars = System.IO.Path.GetInvalidFileNameChars();
        }

        public override GlobalSettingIdentity GlobalSettingIdentity { get; protected set;}

        /// <summary>
        /// Declares four global settings in SortOrder 0 to 3; only the password is flagged to be
        /// masked on display and encrypted.
        /// </summary>
        public override List<GlobalSetting> GetAvailableGlobalSettings()
        {
            return new List<GlobalSetting>
            {
                new GlobalSetting
                {
                    Id = m_SettingsRootUrl,
                    Name = "Default Root Url",
                    SortOrder = 0
                },
                new GlobalSetting
                {
                    Id = m_SettingsUsername,
                    Name = "Default Username",
                    SortOrder = 1
                },
                new GlobalSetting
                {
                    Id = m_SettingsPassword,
                    Name = "Default Password",
                    ObfuscateDisplay = true,
                    Encrypt = true,
                    SortOrder = 2
                },
                new GlobalSetting
                {
                    Id = m_SettingsDomain,
                    Name = "Default Domain",
                    SortOrder = 3
                }
            };
        }

        public override ExtensionIdentity ExtensionIdentity { get; protected set; }

        /// <summary>
        /// Declares the five run inputs; their ids match those RunAsync passes to GetInputValue.
        /// </summary>
        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>
            {
                new AvailableInput
                {
                    Id = m_InputRootUrl,
                    Name = "Root Url"
                },
                new AvailableInput
                {
                    Id = m_InputFolder,
                    Name = "Folder"
                },
                new AvailableInput
                {
                    Id = m_InputUsername,
                    Name = "Username"
                },
                new AvailableInput
                {
                    Id = m_InputPassword,
                    Name = "Password"
                },
                new AvailableInput
                {
                    Id = m_InputDomain,
                    Name = "Domain"
                }
            };
        }

        /// <summary>
        /// The connector reports no UI and does support running, so it is driven through RunAsync.
        /// </summary>
        public override bool SupportsUI()
        {
            return false;
        }

        public override bool SupportsRun()
        {
            return true;
        }

        public override async Task<QAWizard.ActionResult> RunAsync(QAWizard.ActionProperties properties)
        {
            var result = new QAWizard.ActionResult();
            // Starts as Success; every failure below only downgrades it to Fail, and a later
            // successful document never sets it back.
            result.Result = ActionResultType.Success;

            var documentLibrary = "";
            var folders = new List<string>();

            // Takes the library from #sharepoint_documentlibrary and folder segments from ids such
            // as #sharepoint_folder1. A bare #sharepoint_folder has an empty suffix, fails
            // IsNumeric and is ignored. Segments keep metadata order and are not sorted by their
            // number.
            foreach (var item in properties.Context.Wizard.Metadata)
            {
                if (string.Equals(item.ID, "#sharepoint_documentlibrary", StringComparison.OrdinalIgnoreCase))
                    documentLibrary = item.Value.ToString();
                else if (item.ID.StartsWith("#sharepoint_folder", StringComparison.InvariantCultureIgnoreCase) && IsNumeric(item.ID.Substring("#sharepoint_folder".Length)))
                    folders.Add(item.Value.ToString());
            }

            // For example segments A and B give A/B; no segments give an empty path.
            var folderPath = string.Join("/", folders);

            // Each value goes to GetInputValue with the run input id, the global setting id and a
            // fallback; the folder call has no setting id, and the metadata values are the
            // fallbacks for library and folder.
            var username = properties.GetInputValue(m_InputUsername, m_SettingsUsername, m_UserName);
            var password = properties.GetInputValue(m_InputPassword, m_SettingsPassword, m_Password);
            var domain = properties.GetInputValue(m_InputDomain, m_SettingsDomain, m_Domain);
            documentLibrary = properties.GetInputValue(m_InputRootUrl, m_SettingsRootUrl, documentLibrary);
            folderPath = properties.GetInputValue(m_InputFolder, folderPath);

            // With no library resolved, nothing is uploaded and the result stays Success.
            if (!string.IsNullOrEmpty(documentLibrary))
            {
                foreach (Model.Document doc in properties.Documents)
                {
                    try
                    {
                        //set up file to write to
                        var remoteFileURL = documentLibrary + "/" + folderPath + "/";
                        remoteFileURL = remoteFileURL.Replace(" ", "%20");
                        remoteFileURL = remoteFileURL.Replace("\\", "/");
                        remoteFileURL = remoteFileURL.Replace("//", "/");
                        remoteFileURL = remoteFileURL.Replace(":/", "://");
                        // Only the display name is cleaned and URL-encoded; the extension is
                        // appended unchanged.
                        remoteFileURL = remoteFileURL + Encoder.UrlEncode(MakeValidFileName(doc.DisplayName.Trim())) + doc.Extension;

                        //local copies cannot be made
                        if (remoteFileURL.StartsWith("file", System.StringComparison.OrdinalIgnoreCase))
                        {
                            // A file-scheme URL fails the result and breaks the loop, so the
                            // remaining documents are not uploaded.
                            result.Result = ActionResultType.Fail;
                            break;
                        }

                        using (var client = new WebClient())
                        {
                            //authenticate
                            if (string.IsNullOrEmpty(username))
                            {
                                // Without a username, the process's default credentials are sent.
                                client.Credentials = CredentialCache.DefaultCredentials;
                            }
                            else
                            {
                                // The same account is registered for this URL under NTLM, Kerberos
                                // and Negotiate with the domain, and under Basic without it,
                                // leaving the choice of scheme to the server.
                                var cache = new CredentialCache();
                                cache.Add(new System.Uri(remoteFileURL), "NTLM", new NetworkCredential(username, password, domain));
                                cache.Add(new System.Uri(remoteFileURL), "Kerberos", new NetworkCredential(username, password, domain));
                                cache.Add(new System.Uri(remoteFileURL), "Negotiate", new NetworkCredential(username, password, domain));
                                cache.Add(new System.Uri(remoteFileURL), "Basic", new NetworkCredential(username, password));
                                client.Credentials = cache;
                            }

                            try
                            {
                                // The document stream is copied into the PUT request body, and
                                // closing the write stream completes the upload. Any error here
                                // marks Fail and moves on to the next document.
                                using (var docStream = await properties.GetDocumentStreamAsync(doc))
                                using (var putStream = client.OpenWrite(remoteFileURL, "PUT"))
                                {
                                    await docStream.CopyToAsync(putStream);
                                    putStream.Close();
                                }
                            }
                            catch
                            {
                                result.Result = ActionResultType.Fail;
                            }
                        }
                    }
                    catch
                    {
                        // Catches failures while building the URL or Uri objects, e.g. a malformed
                        // root URL; the loop then continues with the next document.
                        result.Result = ActionResultType.Fail;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Replaces every platform-invalid file name character with an underscore, using an escaped
        /// regex character class. It then turns each .. into a single dot in one pass, so ...
        /// becomes .. in the result.
        /// </summary>
        private string MakeValidFileName(string name)
        {
            var escaped = Regex.Escape(new string(m_InvalidChars));
            var invalidRegStr = string.Format(@"[{0}]", escaped);
            name = Regex.Replace(name, invalidRegStr, "_");
            return name.Replace("..", ".");
        }

        /// <summary>
        /// True when the value's invariant string parses as a double under NumberStyles.Any, so 1,
        /// 01 and 1.5 all count; null and empty give false.
        /// </summary>
        private static bool IsNumeric(object expression)
        {
            if (expression == null)
                return false;

            double retNum;
            return double.TryParse(Convert.ToString(expression, CultureInfo.InvariantCulture)
                , System.Globalization.NumberStyles.Any
                , NumberFormatInfo.InvariantInfo
                , out retNum);
        }
    }
}

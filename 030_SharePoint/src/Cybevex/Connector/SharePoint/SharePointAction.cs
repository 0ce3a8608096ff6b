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

namespace Cybevex.Connector.SharePoint
{
    public class SharePointAction : ActionConnector
    {
        private readonly Guid m_SettingsRootUrl;
        private readonly Guid m_SettingsUsername;
        private readonly Guid m_SettingsPassword;
        private readonly Guid m_SettingsDomain;
        private readonly Guid m_InputRootUrl;
        private readonly Guid m_InputFolder;
        private readonly Guid m_InputUsername;
        private readonly Guid m_InputPassword;
        private readonly Guid m_InputDomain;
        private string m_UserName;
        private string m_Password;
        private string m_Domain;
        private char[] m_InvalidChars;

        public override GlobalSettingIdentity GlobalSettingIdentity { get; protected set;}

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
            result.Result = ActionResultType.Success;

            var documentLibrary = "";
            var folders = new List<string>();

            foreach (var item in properties.Context.Wizard.Metadata)
            {
                if (string.Equals(item.ID, "#sharepoint_documentlibrary", StringComparison.OrdinalIgnoreCase))
                    documentLibrary = item.Value.ToString();
                else if (item.ID.StartsWith("#sharepoint_folder", StringComparison.InvariantCultureIgnoreCase) && IsNumeric(item.ID.Substring("#sharepoint_folder".Length)))
                    folders.Add(item.Value.ToString());
            }

            var folderPath = string.Join("/", folders);

            var username = properties.GetInputValue(m_InputUsername, m_SettingsUsername, m_UserName);
            var password = properties.GetInputValue(m_InputPassword, m_SettingsPassword, m_Password);
            var domain = properties.GetInputValue(m_InputDomain, m_SettingsDomain, m_Domain);
            documentLibrary = properties.GetInputValue(m_InputRootUrl, m_SettingsRootUrl, documentLibrary);
            folderPath = properties.GetInputValue(m_InputFolder, folderPath);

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
                        remoteFileURL = remoteFileURL + Encoder.UrlEncode(MakeValidFileName(doc.DisplayName.Trim())) + doc.Extension;

                        //local copies cannot be made
                        if (remoteFileURL.StartsWith("file", System.StringComparison.OrdinalIgnoreCase))
                        {
                            result.Result = ActionResultType.Failed;
                            break;
                        }

                        using (var client = new WebClient())
                        {
                            //authenticate
                            if (string.IsNullOrEmpty(username))
                            {
                                client.Credentials = CredentialCache.DefaultCredentials;
                            }
                            else
                            {
                                var cache = new CredentialCache();
                                cache.Add(new System.Uri(remoteFileURL), "NTLM", new NetworkCredential(username, password, domain));
                                cache.Add(new System.Uri(remoteFileURL), "Kerberos", new NetworkCredential(username, password, domain));
                                cache.Add(new System.Uri(remoteFileURL), "Negotiate", new NetworkCredential(username, password, domain));
                                cache.Add(new System.Uri(remoteFileURL), "Basic", new NetworkCredential(username, password));
                                client.Credentials = cache;
                            }

                            try
                            {
                                using (var docStream = await properties.GetDocumentStreamAsync(doc))
                                using (var putStream = client.OpenWrite(remoteFileURL, "PUT"))
                                {
                                    await docStream.CopyToAsync(putStream);
                                    putStream.Close();
                                }
                            }
                            catch
                            {
                                result.Result = ActionResultType.Failed;
                            }
                        }
                    }
                    catch
                    {
                        result.Result = ActionResultType.Failed;
                    }
                }
            }

            return result;
        }

        private string MakeValidFileName(string name)
        {
            var escaped = Regex.Escape(new string(m_InvalidChars));
            var invalidRegStr = string.Format(@"[{0}]", escaped);
            name = Regex.Replace(name, invalidRegStr, "_");
            return name.Replace("..", ".");
        }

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

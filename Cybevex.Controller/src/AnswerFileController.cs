/*
 * Loads, saves and rewrites answer files: the answer XML stored for a user and template group,
 * plus run metadata, and reads header values out of that XML. Single-file reads go through
 * FillAnswerFile, which uses the plain AnswerString column when it is set and otherwise decrypts
 * EncryptedAnswerString with the tenant key; the NoXml lookups skip that step and need no key.
 * Update writes either plain or encrypted XML depending on the global encrypt-data option.
 * EncryptAnswerFiles and DecryptAnswerFiles convert stored files by loading each one and saving it
 * again. The XML helpers turn any parse or lookup failure into a default value, and the methods
 * suffixed 08050012 repeat the fill, bulk and save path with fewer columns.
 */
using Cybevex.Common;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Xml;
using System.Xml.Linq;
using Talrarix.Encryption;
using Cybevex.Controller;
using System.Linq;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    public class AnswerFileController
    {
        /// <summary>
        /// Fills an AnswerFile instance using teh provided DbDataReader
        /// </summary>
        /// <param name="answerFileInfo">An AnswerFile instance to fill</param>
        /// <param name="dr">A DbDataReader positioned on the required record</param>
        private static void FillAnswerFile(AnswerFile answerFileInfo, DbDataReader dr, byte[] tenantKey, bool aes256 = true, bool fillXml = true)
        {
            // Convert.ToInt32 and the direct Guid cast throw on DBNull, so the row must carry both
            // keys before anything else is filled.
            answerFileInfo.AnswerFileId = Convert.ToInt32(dr["AnswerFile_ID"]);
            answerFileInfo.AnswerFileGuid = (Guid)dr["AnswerFile_Guid"];

            // When fillXml is false, AnswerString is left unset and tenantKey and aes256 are never
            // touched, which is why the NoXml lookups can pass a null key.
            if (fillXml)
            {
                // The plain column wins. The encrypted column is consulted only when AnswerString
                // is DBNull, and when both are DBNull the result is an empty string rather than
                // null.
                if (dr["AnswerString"] == DBNull.Value)
                {
                    if (dr["EncryptedAnswerString"] == DBNull.Value)
                    {
                        answerFileInfo.AnswerString = "";
                    }
                    else
                    {
                        // The stored tenant key is first run through Security.AppDecrypt, and its
                        // result is the key handed to Security.Decrypt; the same aes256 flag is
                        // passed to both calls.
                        answerFileInfo.AnswerString = Security.Decrypt((byte[])dr["EncryptedAnswerString"], Security.AppDecrypt(tenantKey, aes256), aes256);
                    }
                }
                else
                {
                    answerFileInfo.AnswerString = dr["AnswerString"].ToString();
                }
            }

            answerFileInfo.Description = dr["Description"].ToString();
            answerFileInfo.InProgress = DbUtils.ToBool(dr["InProgress"]);
            // The RunDate column lands in RunDateUtc through DbUtils.ToUtcDate, and Update later
            // saves RunDateUtc back.
            answerFileInfo.RunDateUtc = DbUtils.ToUtcDate(dr["RunDate"]);
            answerFileInfo.UserGuid = DbUtils.ToGuid(dr["User_Guid"]);
            answerFileInfo.ProjectGroupGuid = DbUtils.ToGuid(dr["Template_Group_Guid"]);
            answerFileInfo.FirstLaunchTimeUtc = DbUtils.ToUtcDate(dr["FirstLaunchTimeUtc"]);
            answerFileInfo.RunID = DbUtils.ToGuid(dr["RunID"]);

        }

        /// <summary>
        /// Retrieves the user and business unit of an answer file
        /// </summary>
        /// <param name="id">The unique key of the answer file to find the user of.</param>
        /// <returns>
        /// The user GUID and business unit GUID, or empty GUIDs if the answer file isn't found
        /// </returns>
        public static (Guid userGuid, Guid businessUnitGuid) GetUserFromAnswer(int id)
        {
            // Both values stay Guid.Empty when no row matches, so callers test for Guid.Empty
            // rather than null.
            Guid userGuid = Guid.Empty;
            Guid businessUnitGuid = Guid.Empty;

            // Uses the NoXml query, so no answer content is read or decrypted just to find the
            // owner. This query also returns Business_Unit_GUID, which FillAnswerFile does not
            // read.
            using (DbDataReader dr = DataService.Instance().GetAnswerFileNoXml(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    userGuid = DbUtils.ToGuid(dr["User_Guid"]);
                    businessUnitGuid = DbUtils.ToGuid(dr["Business_Unit_GUID"]);
                }

                // Returning inside the using builds the tuple before the reader is disposed.
                return (userGuid, businessUnitGuid);
            }
        }

        /// <summary>
        /// Full load including the answer XML; returns null when no row matches the id. tenantKey
        /// is only used if the row has no plain AnswerString.
        /// </summary>
        public static AnswerFile GetAnswerFile(int id, byte[] tenantKey)
        {
            AnswerFile answerFileInfo = null;

            using (DbDataReader dr = DataService.Instance().GetAnswerFile(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    answerFileInfo = new AnswerFile();
                    FillAnswerFile(answerFileInfo, dr, tenantKey);
                }
            }

            return answerFileInfo;
        }

        /// <summary>
        /// Same lookup without the answer XML, so AnswerString stays unset and no key is needed.
        /// </summary>
        public static AnswerFile GetAnswerFileNoXml(int id)
        {
            AnswerFile answerFileInfo = null;

            using (DbDataReader dr = DataService.Instance().GetAnswerFileNoXml(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    answerFileInfo = new AnswerFile();
                    FillAnswerFile(answerFileInfo, dr, null, fillXml: false);
                }
            }

            return answerFileInfo;
        }

        /// <summary>
        /// Guid-keyed counterpart of the int overload, with the same null result when nothing
        /// matches.
        /// </summary>
        public static AnswerFile GetAnswerFile(Guid id, byte[] tenantKey)
        {
            AnswerFile answerFileInfo = null;

            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetAnswerFile(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    answerFileInfo = new AnswerFile();
                    FillAnswerFile(answerFileInfo, dr, tenantKey);
                }
            }

            return answerFileInfo;
        }

        /// <summary>
        /// Guid-keyed counterpart of the NoXml lookup; it also returns null on a miss.
        /// </summary>
        public static AnswerFile GetAnswerFileNoXml(Guid id)
        {
            AnswerFile answerFileInfo = null;

            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetAnswerFileNoXml(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    answerFileInfo = new AnswerFile();
                    FillAnswerFile(answerFileInfo, dr, null, fillXml: false);
                }
            }

            return answerFileInfo;
        }

        /// <summary>
        /// Retrieves InProgress AnswerFiles for a user
        /// </summary>
        /// <param name="userGuid">The unique key of the user to retrieve the answer files for.</param>
        /// <returns>A populated AnswerFileCollection</returns>
        public static AnswerFileCollection GetInProgressAnswerFiles(Guid userGuid)
        {
            // Passes includeInProgress as true with Guid.Empty as the template group, whereas the
            // public GetAnswerFiles overloads pass false.
            return GetAnswerFiles(userGuid, Guid.Empty, true);
        }

        /// <summary>
        /// Retrieves the AnswerFiles for a user
        /// </summary>
        /// <param name="userGuid">The unique key of the user to retrieve the answer files for.</param>
        /// <returns>A populated AnswerFileCollection</returns>
        public static AnswerFileCollection GetAnswerFiles(Guid userGuid)
        {
            return GetAnswerFiles(userGuid, Guid.Empty, false);
        }

        public static AnswerFileCollection GetAnswerFiles(Guid userGuid, Guid templateGroupGuid)
        {
            return GetAnswerFiles(userGuid, templateGroupGuid, false);
        }

        /// <summary>
        /// Listing rows are mapped inline instead of through FillAnswerFile. No answer XML is read,
        /// and the list-only columns Template_Name and MatchProjectVersion are filled, so list
        /// items carry ProjectGroupName and MatchProjectVersion that single-file loads leave unset.
        /// </summary>
        private static AnswerFileCollection GetAnswerFiles(Guid userGuid, Guid templateGroupGuid, bool includeInProgress)
        {
            AnswerFileCollection answerFileItems = new AnswerFileCollection();

            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetAnswerFiles(DbUtils.Conn(), userGuid, templateGroupGuid, includeInProgress))
            {
                while (dr.Read())
                {
                    AnswerFile answerFileInfo = new AnswerFile();
                    answerFileInfo.AnswerFileId = Convert.ToInt32(dr["AnswerFile_ID"]);
                    answerFileInfo.AnswerFileGuid = (Guid)dr["AnswerFile_Guid"];
                    answerFileInfo.Description = dr["Description"].ToString();
                    answerFileInfo.InProgress = DbUtils.ToBool(dr["InProgress"]);
                    answerFileInfo.RunDateUtc = DbUtils.ToUtcDate(dr["RunDate"]);
                    answerFileInfo.UserGuid = DbUtils.ToGuid(dr["User_Guid"]);
                    answerFileInfo.ProjectGroupName = dr["Template_Name"].ToString();
                    answerFileInfo.ProjectGroupGuid = DbUtils.ToGuid(dr["Template_Group_Guid"]);
                    answerFileInfo.FirstLaunchTimeUtc = DbUtils.ToUtcDate(dr["FirstLaunchTimeUtc"]);
                    answerFileInfo.MatchProjectVersion = DbUtils.ToBool(dr["MatchProjectVersion"]);
                    answerFileInfo.RunID = DbUtils.ToGuid(dr["RunID"]);

                    answerFileItems.Add(answerFileInfo);
                }
            }

            return answerFileItems;
        }

        /// <summary>
        /// Gets the blank answer file xml
        /// </summary>
        /// <param name="userGuid">The unique key of the user that will be executing this form</param>
        /// <param name="projectGroupGuid">The unique key of the template group to generate a blank answer for</param>
        /// <remarks>
        /// Creates an answer file configured with the minimum data the server application will require to run the form.
        /// </remarks>
        /// <returns>Answer XML</returns>
        public static string GetBlankAnswerFile(Guid userGuid, Guid projectGroupGuid)
        {
            // Guid.ToString() yields only hex digits and hyphens, so the values can be
            // concatenated into attributes without escaping. The result holds only UserInfo and
            // TemplateInfo under HeaderInfo. For it, GetIdFromAnswerFile returns projectGroupGuid
            // and GetFirstLaunchTimeFromAnswerFile returns the current time.
            return "<AnswerFile><HeaderInfo><UserInfo UserId=\"" + userGuid.ToString()
                + "\" /><TemplateInfo TemplateGroupGuid=\"" + projectGroupGuid.ToString()
                + "\" /></HeaderInfo></AnswerFile>";
        }

        /// <summary>
        /// Gets the Template_Group ID from an answer file
        /// </summary>
        /// <param name="answerXml">The answer file to retrieve the Template_Group Id from.</param>
        /// <remarks>
        /// Extracts the Template_Group that an answer file is associated with.
        /// </remarks>
        /// <returns>The Template_Group ID from the supplied answer file.</returns>
        public static Guid GetIdFromAnswerFile(string answerXml)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                // Any failure from here on lands in the empty catch and yields Guid.Empty. That
                // covers a null answerXml (thrown by StringReader), malformed XML, a missing
                // TemplateInfo element or a bad Guid string.
                using (XmlReader reader = XmlReader.Create(new StringReader(answerXml), XmlSettingsHelper.CreateSecureXmlReaderSettings()))
                {
                    doc.Load(reader);
                }

                XmlNode node = doc.SelectSingleNode("/AnswerFile/HeaderInfo/TemplateInfo");
                // When TemplateGroupGuid is absent, the integer TemplateGroupId attribute is
                // mapped through ProjectGroupController.IdToGuid. If neither attribute exists, the
                // null attribute access throws and the method returns Guid.Empty.
                if (node.Attributes["TemplateGroupGuid"] != null)
                {
                    return new Guid(node.Attributes["TemplateGroupGuid"].Value);
                }
                else // XML from older version
                {
                    return ProjectGroupController.IdToGuid(Convert.ToInt32(node.Attributes["TemplateGroupId"].Value));
                }
            }
            catch
            {
            }

            return Guid.Empty;
        }

        public static DateTime GetFirstLaunchTimeFromAnswerFile(string answerXml)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                using (XmlReader reader = XmlReader.Create(new StringReader(answerXml), XmlSettingsHelper.CreateSecureXmlReaderSettings()))
                {
                    doc.Load(reader);
                }

                // Only the FirstLaunchTimeUtc attribute of TemplateInfo is read.
                // Convert.ToDateTime parses it with the current culture, and ToUniversalTime
                // treats a value of unspecified kind as local time before converting it.
                XmlNode node = doc.SelectSingleNode("/AnswerFile/HeaderInfo/TemplateInfo");
                if (node.Attributes["FirstLaunchTimeUtc"] != null)
                {
                    DateTime firstLaunchTimeUtc = Convert.ToDateTime(node.Attributes["FirstLaunchTimeUtc"].Value);
                    return firstLaunchTimeUtc.ToUniversalTime();
                }
            }
            catch
            {
            }

            // A missing attribute or any failure falls back to the current UTC time, so callers
            // get a usable timestamp instead of an exception.
            return DateTime.UtcNow;
        }

        public static Guid GetTaskListStateGuidFromAnswerFile(string answerXml)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                using (XmlReader reader = XmlReader.Create(new StringReader(answerXml), XmlSettingsHelper.CreateSecureXmlReaderSettings()))
                {
                    doc.Load(reader);
                }

                // The Workflow element is optional: a missing element or attribute returns
                // Guid.Empty directly, while an unparsable Guid value is caught and also gives
                // Guid.Empty.
                XmlNode node = doc.SelectSingleNode("/AnswerFile/Workflow");
                if (node != null && node.Attributes["TaskListStateGuid"] != null)
                {
                    return new Guid(node.Attributes["TaskListStateGuid"].Value);
                }
                else
                {
                    return Guid.Empty;
                }
            }
            catch
            {
            }

            return Guid.Empty;
        }

        public static Guid GetWorkflowStateGuidFromAnswerFile(string answerXml)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                using (XmlReader reader = XmlReader.Create(new StringReader(answerXml), XmlSettingsHelper.CreateSecureXmlReaderSettings()))
                {
                    doc.Load(reader);
                }

                // Same pattern as the task list lookup, but it reads the CurrentState attribute of
                // Workflow.
                XmlNode node = doc.SelectSingleNode("/AnswerFile/Workflow");
                if (node != null && node.Attributes["CurrentState"] != null)
                {
                    return new Guid(node.Attributes["CurrentState"].Value);
                }
                else
                {
                    return Guid.Empty;
                }
            }
            catch
            {
            }

            return Guid.Empty;
        }

        public static string GetProvidedDataAnswerFile(Guid userGuid, Guid projectGroupGuid, Dictionary<Guid, string> providedData)
        {
            System.Xml.XmlDocument doc = new XmlDocument();
            // Starts from the blank header document, so the provided data sits beside the same
            // HeaderInfo that GetIdFromAnswerFile reads.
            using (XmlReader reader = XmlReader.Create(new StringReader(
                GetBlankAnswerFile(userGuid, projectGroupGuid)), XmlSettingsHelper.CreateSecureXmlReaderSettings()))
            {
                doc.Load(reader);
            }

            // One ProvidedData element is appended under the root even when the dictionary is
            // empty. A null dictionary throws at the foreach below.
            XmlElement enterpriseDataNode = doc.CreateElement("ProvidedData");
            doc.DocumentElement.AppendChild(enterpriseDataNode);
            // Each entry becomes a Data element with the key as its Id attribute and the value in
            // a CDATA section, written in the dictionary's enumeration order.
            foreach (Guid id in providedData.Keys)
            {
                XmlElement node = doc.CreateElement("Data");

                XmlAttribute idAttribute = doc.CreateAttribute("Id");
                XmlCDataSection dataSection = doc.CreateCDataSection(providedData[id]);

                idAttribute.Value = id.ToString();
                node.Attributes.Append(idAttribute);

                node.AppendChild(dataSection);
                enterpriseDataNode.AppendChild(node);
            }

            return doc.OuterXml;
        }

        /// <summary>
        /// Updates an existing answer file or inserts a new one.
        /// </summary>
        /// <param name="answerFileInfo">A popualded AnswerFile</param>
        /// <param name="tenantKey">A byte array containing the tenant encryption key</param>
        public static void Update(AnswerFile answerFileInfo, byte[] tenantKey)
        {
            // Public saves always use the aes256 key path; only the bulk decryption passes a
            // different flag.
            Update(answerFileInfo, tenantKey, true);
        }

        private static void Update(AnswerFile answerFileInfo, byte[] tenantKey, bool aes256)
        {
            // Exactly one of these two stays null. The row stores plain or encrypted content
            // according to the option at save time, not according to how the file was loaded.
            string xml = null;
            byte[] encryptedXml = null;

            if (GlobalOptionsController.GetEncryptData(false))
            {

                // As on the read side, the tenant key is passed through Security.AppDecrypt first
                // and its result is used as the encryption key.
                encryptedXml = Security.Encrypt(answerFileInfo.AnswerString, Security.AppDecrypt(tenantKey, aes256));
            }
            else
            {
                xml = answerFileInfo.AnswerString;
            }

            // The data layer writes the stored record's id back through ref, and it is copied onto
            // answerFileInfo, so a caller holding the object sees the id after an insert.
            int recordId = answerFileInfo.AnswerFileId;

            // LoginTimeUtc, Latitude and Longitude are saved here, but neither FillAnswerFile nor
            // the listing reads them back.
            Dal.DataService.Instance().UpdateAnswerFile(DbUtils.Conn(), ref recordId, answerFileInfo.AnswerFileGuid, xml, answerFileInfo.Description,
                answerFileInfo.InProgress, answerFileInfo.RunDateUtc, answerFileInfo.ProjectGroupGuid, answerFileInfo.UserGuid,
                encryptedXml, answerFileInfo.FirstLaunchTimeUtc, answerFileInfo.RunID, answerFileInfo.LoginTimeUtc, answerFileInfo.Latitude, answerFileInfo.Longitude);

            answerFileInfo.AnswerFileId = recordId;
        }

        /// <summary>
        /// Delete an AnwerFile
        /// </summary>
        /// <param name="id">The unique key of the AnswerFile to delete</param>
        public static void Delete(Guid id)
        {
            Dal.DataService.Instance().DeleteAnswerFile(DbUtils.Conn(), id);
        }

        /// <summary>
        /// Re-saves the unencrypted answer files of every business unit so they are stored encrypted
        /// </summary>
        public static void EncryptAnswerFiles()
        {
            // Errors are swallowed per file, so one unreadable file does not stop the rest. A
            // failure of the whole run is passed on to the caller.
            try
            {
                // Files are listed per BusinessUnitGuid, so each one is processed with its own
                // business unit's TenantKey.
                foreach (BusinessUnitListItem businessUnit in BusinessUnitController.GetBusinessUnitsList())
                {
                    using (DbDataReader dr = Dal.DataService.Instance().GetAllAnswerFiles(DbUtils.Conn(), businessUnit.BusinessUnitGuid))
                    {
                        while (dr.Read())
                        {
                            try
                            {
                                // The listing only supplies AnswerFile_Guid, so each file is
                                // reloaded in full before its AnswerString column can be checked.
                                using (DbDataReader answerFileData = Dal.DataService.Instance().GetAnswerFile(DbUtils.Conn(), (Guid)dr["AnswerFile_Guid"]))
                                {
                                    // Only files whose plain column is set are rewritten, and rows
                                    // already holding encrypted content are left alone. Update
                                    // encrypts only when the encrypt-data option is on; otherwise
                                    // it writes the same plain text back.
                                    if (answerFileData.Read() && answerFileData["AnswerString"] != DBNull.Value)
                                    {
                                        AnswerFile answerFileInfo = new AnswerFile();
                                        FillAnswerFile(answerFileInfo, answerFileData, businessUnit.TenantKey);
                                        Update(answerFileInfo, businessUnit.TenantKey);
                                    }
                                }
                            }
                            catch
                            {
                            }
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Unlike EncryptAnswerFiles there is no try/catch here, so the first failing file ends the
        /// whole run and later files stay as they were.
        /// </summary>
        public static void DecryptAnswerFiles(bool aes256 = true)
        {
            foreach (BusinessUnitListItem businessUnit in BusinessUnitController.GetBusinessUnitsList())
            {
                using (DbDataReader dr = Dal.DataService.Instance().GetAllAnswerFiles(DbUtils.Conn(), businessUnit.BusinessUnitGuid))
                {
                    while (dr.Read())
                    {
                        using (DbDataReader answerFileData = Dal.DataService.Instance().GetAnswerFile(DbUtils.Conn(), (Guid)dr["AnswerFile_Guid"]))
                        {
                            // Only rows with encrypted content are touched. The aes256 flag is
                            // used both to decrypt them and to derive the key in Update, and
                            // Update stores plain XML only if the encrypt-data option is off at
                            // that moment.
                            if (answerFileData.Read() && answerFileData["EncryptedAnswerString"] != DBNull.Value)
                            {
                                AnswerFile answerFileInfo = new AnswerFile();
                                FillAnswerFile(answerFileInfo, answerFileData, businessUnit.TenantKey, aes256);
                                Update(answerFileInfo, businessUnit.TenantKey, aes256);
                            }
                        }
                    }
                }
            }
        }

        public static void PurgeNonArchivedCommentsInActionList(List<TaskListState> answerFiles, List<XAttribute> validComments = null)
        {
            foreach (var answerFile in answerFiles)
            {
                // Each TaskListState's AnswerFileXml is replaced in place. XDocument.Parse throws
                // on invalid XML, which stops the loop and leaves earlier items already rewritten.
                XDocument doc = XDocument.Parse(answerFile.AnswerFileXml);

                if (validComments == null)
                {
                    // Both branches pass false. The cast gives the null the same List<XAttribute>
                    // type that validComments has in the other branch.
                    XmlHelper.PurgeNonArchivedComments(doc, false, (List<XAttribute>)null);
                }
                else
                {
                    XmlHelper.PurgeNonArchivedComments(doc, false, validComments);
                }

                // DisableFormatting serialises the purged document without added indentation.
                answerFile.AnswerFileXml = doc.ToString(SaveOptions.DisableFormatting);
            }
        }

        /// <summary>
        /// Fills an AnswerFile instance using teh provided DbDataReader
        /// </summary>
        /// <param name="answerFileInfo">An AnswerFile instance to fill</param>
        /// <param name="dr">A DbDataReader positioned on the required record</param>
        private static void FillAnswerFile08050012(AnswerFile answerFileInfo, DbDataReader dr, byte[] tenantKey, bool aes256 = true)
        {
            // Decodes the answer XML exactly like FillAnswerFile, always and without a fillXml
            // switch. It leaves FirstLaunchTimeUtc and RunID unread.
            answerFileInfo.AnswerFileId = Convert.ToInt32(dr["AnswerFile_ID"]);
            answerFileInfo.AnswerFileGuid = (Guid)dr["AnswerFile_Guid"];

            if (dr["AnswerString"] == DBNull.Value)
            {
                if (dr["EncryptedAnswerString"] == DBNull.Value)
                {
                    answerFileInfo.AnswerString = "";
                }
                else
                {
                    answerFileInfo.AnswerString = Security.Decrypt((byte[])dr["EncryptedAnswerString"], Security.AppDecrypt(tenantKey, aes256), aes256);
                }
            }
            else
            {
                answerFileInfo.AnswerString = dr["AnswerString"].ToString();
            }

            answerFileInfo.Description = dr["Description"].ToString();
            answerFileInfo.InProgress = DbUtils.ToBool(dr["InProgress"]);
            answerFileInfo.RunDateUtc = DbUtils.ToUtcDate(dr["RunDate"]);
            answerFileInfo.UserGuid = DbUtils.ToGuid(dr["User_Guid"]);
            answerFileInfo.ProjectGroupGuid = DbUtils.ToGuid(dr["Template_Group_Guid"]);
        }

        /// <summary>
        /// Same per-business-unit rewrite as EncryptAnswerFiles, but it goes through
        /// FillAnswerFile08050012 and Update08050012, so only the narrower column set is read and
        /// saved.
        /// </summary>
        public static void EncryptAnswerFiles08050012()
        {
            try
            {
                foreach (BusinessUnitListItem businessUnit in Cybevex.Controller.BusinessUnitController.GetBusinessUnitsList())
                {
                    using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetAllAnswerFiles(DbUtils.Conn(), businessUnit.BusinessUnitGuid))
                    {
                        while (dr.Read())
                        {
                            try
                            {
                                using (DbDataReader answerFileData = Cybevex.Dal.DataService.Instance().GetAnswerFile(DbUtils.Conn(), (Guid)dr["AnswerFile_Guid"]))
                                {
                                    if (answerFileData.Read() && answerFileData["AnswerString"] != DBNull.Value)
                                    {
                                        AnswerFile answerFileInfo = new AnswerFile();
                                        FillAnswerFile08050012(answerFileInfo, answerFileData, businessUnit.TenantKey);
                                        Update08050012(answerFileInfo, businessUnit.TenantKey);
                                    }
                                }
                            }
                            catch
                            {
                            }
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// Decrypting counterpart with the narrower columns; like DecryptAnswerFiles, it has no
        /// per-file catch.
        /// </summary>
        public static void DecryptAnswerFiles08050012(bool aes256 = true)
        {
            foreach (BusinessUnitListItem businessUnit in BusinessUnitController.GetBusinessUnitsList())
            {
                using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetAllAnswerFiles(DbUtils.Conn(), businessUnit.BusinessUnitGuid))
                {
                    while (dr.Read())
                    {
                        using (DbDataReader answerFileData = Cybevex.Dal.DataService.Instance().GetAnswerFile(DbUtils.Conn(), (Guid)dr["AnswerFile_Guid"]))
                        {
                            if (answerFileData.Read() && answerFileData["EncryptedAnswerString"] != DBNull.Value)
                            {
                                AnswerFile answerFileInfo = new AnswerFile();
                                FillAnswerFile08050012(answerFileInfo, answerFileData, businessUnit.TenantKey, aes256);
                                Update08050012(answerFileInfo, businessUnit.TenantKey, aes256);
                            }
                        }
                    }
                }
            }
        }

        public static void Update08050012(AnswerFile answerFileInfo, byte[] tenantKey)
        {
            Update08050012(answerFileInfo, tenantKey, true);
        }

        private static void Update08050012(AnswerFile answerFileInfo, byte[] tenantKey, bool aes256)
        {
            string xml = null;
            byte[] encryptedXml = null;

            // Same plain-or-encrypted choice as Update, driven by the encrypt-data option read at
            // save time.
            if (GlobalOptionsController.GetEncryptData(false))
            {

                encryptedXml = Security.Encrypt(answerFileInfo.AnswerString, Security.AppDecrypt(tenantKey, aes256));
            }
            else
            {
                xml = answerFileInfo.AnswerString;
            }

            int recordId = answerFileInfo.AnswerFileId;

            // UpdateAnswerFile08050012 receives no first launch time, run id, login time or
            // location values, only the core fields and the answer content.
            Dal.DataService.Instance().UpdateAnswerFile08050012(DbUtils.Conn(), ref recordId, answerFileInfo.AnswerFileGuid, xml, answerFileInfo.Description,
                answerFileInfo.InProgress, answerFileInfo.RunDateUtc, answerFileInfo.ProjectGroupGuid, answerFileInfo.UserGuid,
                encryptedXml);

            // Copies back the id written through ref, as Update does.
            answerFileInfo.AnswerFileId = recordId;
        }
    }
}

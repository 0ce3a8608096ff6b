/*
 * Acts as a static gateway between callers and DataService for project records. It turns reader
 * rows into Project, ProjectVersion, binary and style objects, and reads and writes project
 * definition XML, encrypting it with the business unit's tenant key when the global option is on.
 * Export walks a project and its fragment dependencies into one zip: a definition and binaries per
 * project, plus index XML files for projects, data sources, response metadata fields and content
 * items. Import reverses this from a zip or a single XML document. It handles metadata fields,
 * data sources and content items first, collecting (old, new) guid pairs in one shared remap list.
 * It then rewrites each project definition with those pairs before storing it. While zip work
 * runs, the thread culture is switched to en-US and restored in a finally block.
 */
using System;
using System.Collections.Generic;
using Cybevex.Common.Extensions;
using Cybevex.Dal;
using System.Xml;
using System.Xml.Linq;
using Cybevex.Model;
using LibraryService = Cybevex.Library.LibraryService;
using DataService = Cybevex.Dal.DataService;
using ContentItem = Cybevex.Model.ContentItem;
using ResponseMetadataField = Cybevex.Model.ResponseMetadataField;
using static Cybevex.Model.ImportSettings;
using Cybevex.Common;
using Talrarix.Encryption;
using Talrarix.Model.Apis;
using System.Xml.XPath;
using Cybevex.Upgrade.Packaging;
using ICSharpCode.SharpZipLib.Zip;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Globalization;
using System.Text;
using ICSharpCode.SharpZipLib.Core;
using Cybevex.DocumentInfo;
using Microsoft.Practices.ServiceLocation;
using System.Data;
using System.Data.Common;
using System.Transactions;

namespace Cybevex.Controller
{
    /// <summary>
    /// Holds no fields and only static members, so the only state shared between calls is what
    /// callers pass in, such as the remap list and processed lists used by import and export.
    /// </summary>
    public class ProjectController
    {
        #region Project definitions

        #region Fill

        /// <summary>
        /// Maps the columns shared by several project queries; the reader must already be
        /// positioned on a row by Read. Callers add the columns only their own query returns, such
        /// as LockedBy, Version or IsMajorVersion. Template_Id, Template_Guid and Template_Type_Id
        /// fill ProjectId, ProjectGuid and ProjectTypeId.
        /// </summary>
        private static Project FillProject(DbDataReader dr)
        {
            return new Project() {
                BusinessUnitGuid = DbUtils.ToGuid(dr["Business_Unit_Guid"]),
                Name = dr["Project_Name"].ToString(),
                ProjectId = DbUtils.ToInt(dr["Template_Id"]),
                ProjectGuid = DbUtils.ToGuid(dr["Template_Guid"]),
                ProjectTypeId = DbUtils.ToInt(dr["Template_Type_Id"]),
                SupplierGuid = DbUtils.ToGuid(dr["Supplier_Guid"]),
                ModifiedDateUtc = DbUtils.ToUtcDate(dr["Modified_Date"]),
                ModifiedBy = dr["Username"].ToString(),
                ModifiedByGuid= DbUtils.ToGuid(dr["Modified_By"]),
                FeatureFlagsValue = DbUtils.ToInt(dr["FeatureFlags"]),
                FolderGuid = DbUtils.ToNullableGuid(dr["FolderGuid"]),
                ImportModifiedDateUtc = DbUtils.ToNullableUtcDate(dr["Import_Date"])
            };
        }

        #endregion

        #region Get

        /// <summary>
        /// Get project information
        /// </summary>
        /// <param name="projectGuid">Unique identifier</param>
        /// <returns>Project information</returns>
        public static Project GetProject(Guid projectGuid)
        {
            // Stays null when the query returns no row. CalculateDestinationProjectGuids and
            // ImportProject use that null to tell a new project from an existing one.
            Project projectInfo = null;

            using (DbDataReader dr = DataService.Instance().GetProject(DbUtils.Conn(), projectGuid)) {
                if (dr.Read()) {
                    projectInfo = FillProject(dr);
                    // LockedBy, Comment, Template_Version and IsMajorVersion are read here rather
                    // than in FillProject, because only this query's result set is relied on to
                    // carry all four.
                    projectInfo.LockedBy = dr["LockedBy"].ToString();
                    projectInfo.CurrentVersionComment = dr["Comment"].ToString();
                    projectInfo.Version = dr["Template_Version"].ToString();
                    projectInfo.IsMajorVersion = DbUtils.ToBool(dr["IsMajorVersion"]);
                }
            }

            return projectInfo;
        }

        /// <summary>
        /// Updates the project folder.
        /// </summary>
        /// <param name="projectGuid">The project GUID.</param>
        /// <param name="folderGuid">The folder GUID.</param>
        public static bool UpdateProjectFolder(Guid projectGuid, Guid? folderGuid)
        {
            var oldProject = ProjectController.GetProject(projectGuid);
            // Compares nullable guids, so moving a project from no folder (null) into a folder, or
            // back out, counts as a change. When the folder is unchanged, nothing is written and
            // false is returned.
            if (oldProject.FolderGuid != folderGuid) {
                oldProject.FolderGuid = folderGuid;
                // Uses the basic Update overload, which writes name, type, folder and supplier but
                // no version, user or comment, so the project version is not bumped by a folder
                // move.
                Update(oldProject);
                return true;
            }
            return false;
        }
        /// <summary>
        /// Builds one row of the version history. Unlike FillProject, Modified_By is read as a
        /// nullable guid, and no user name column is read.
        /// </summary>
        private static ProjectVersion FillProjectVersion(DbDataReader dr)
        {
            return new ProjectVersion() {
                Version = dr["Template_Version"].ToString(),
                ProjectGuid = DbUtils.ToGuid(dr["Template_Guid"]),
                ModifiedDateUtc = DbUtils.ToUtcDate(dr["Modified_Date"]),
                ModifiedBy = DbUtils.ToNullableGuid(dr["Modified_By"]),
                Comment = dr["Comment"].ToString(),
                IsMajorVersion = DbUtils.ToBool(dr["IsMajorVersion"]),
                FeatureFlagsValue = DbUtils.ToInt(dr["FeatureFlags"]),
                ImportModifiedDateUtc = DbUtils.ToNullableUtcDate(dr["Import_Date"])
            };
        }

        public static ProjectCollection GetProjects(Guid userGuid, string purpose)
        {
            // Passes the caller's purpose through with every other filter left open: no type, no
            // search text, no purchase filter and no full-text string.
            return GetProjects(userGuid, ProjectType.None, "", false, "", purpose);
        }

        /// <summary>
        /// Projects list for user.
        /// </summary>
        /// <param name="userGuid">User reference</param>
        /// <returns>List of templates</returns>
        public static ProjectCollection GetProjects(Guid userGuid)
        {
            // Delegates through the five-argument overload, which supplies the purpose "Design".
            return GetProjects(userGuid, ProjectType.None, "", false, "");
        }

        /// <summary>
        /// Projects list for user.
        /// </summary>
        /// <param name="userGuid">User reference</param>
        /// <param name="templateTypeId">Document type</param>
        /// <param name="searchString">Filter</param>
        /// <param name="nonPurchasedOnly">Filter to only projects that user has not purchased</param>
        /// <returns>List of templates</returns>
        public static ProjectCollection GetProjects(Guid userGuid, ProjectType projectTypeId, string searchString, bool nonPurchasedOnly, string fullText)
        {
            // Fixes the purpose to "Design". GetProjects(userGuid, purpose) is the only path that
            // lets a caller choose another purpose.
            return GetProjects(userGuid, projectTypeId, searchString, nonPurchasedOnly, fullText, "Design");
        }

        /// <summary>
        /// Projects list for user.
        /// </summary>
        /// <param name="userGuid">User reference</param>
        /// <param name="templateTypeId">Document type</param>
        /// <param name="searchString">Filter</param>
        /// <param name="nonPurchasedOnly">Filter to only projects that user has not purchased</param>
        /// <returns>List of templates</returns>
        public static ProjectCollection GetProjects(Guid userGuid, ProjectType projectTypeId, string searchString, bool nonPurchasedOnly, string fullText, string purpose)
        {
            ProjectCollection projectList = new ProjectCollection();
            // Full-text input goes through DbUtils.PrepareFullTextString before reaching the
            // query, while searchString is passed unchanged.
            using (DbDataReader dr = DataService.Instance().GetProjects(DbUtils.Conn(),
                                                              userGuid,
                                                              (int)projectTypeId,
                                                              searchString,
                                                              DbUtils.PrepareFullTextString(fullText),
                                                              purpose)) {
                while (dr.Read()) {
                    var project = FillProject(dr);
                    project.LockedBy = dr["LockedBy"].ToString();
                    project.Version = dr["Template_Version"].ToString();

                    // The purchase filter runs in memory after the query, not in the database. A
                    // project is kept when it has no supplier (Guid.Empty) or its supplier is its
                    // own business unit. With supplier X and business unit Y, the project is
                    // dropped.
                    if (nonPurchasedOnly) {
                        if (project.SupplierGuid == Guid.Empty ||
                            project.SupplierGuid == project.BusinessUnitGuid)
                        {
                            projectList.Add(project);
                        }
                    }
                    else {
                        projectList.Add(project);
                    }
                }
            }

            return projectList;
        }

        /// <summary>
        /// Same row mapping and in-memory purchase filter as GetProjects, but restricted to one
        /// folder, with the purpose fixed to "Design".
        /// </summary>
        public static ProjectCollection GetProjectsByFolder(Guid userGuid, ProjectType projectTypeId, string searchString, bool nonPurchasedOnly, string fullText, Guid folderGuid)
        {
            ProjectCollection projectList = new ProjectCollection();
            using (DbDataReader dr = DataService.Instance().GetProjectsByFolder(DbUtils.Conn(),
                                                              userGuid,
                                                              (int)projectTypeId,
                                                              searchString,
                                                              DbUtils.PrepareFullTextString(fullText),
                                                              "Design",
                                                              folderGuid)) {
                while (dr.Read()) {
                    var project = FillProject(dr);
                    project.LockedBy = dr["LockedBy"].ToString();
                    project.Version = dr["Template_Version"].ToString();

                    if (nonPurchasedOnly) {
                        if (project.SupplierGuid == Guid.Empty ||
                            project.SupplierGuid == project.BusinessUnitGuid) {
                            projectList.Add(project);
                        }
                    } else {
                        projectList.Add(project);
                    }
                }
            }

            return projectList;
        }

        /// <summary>
        /// Project xml for project design
        /// </summary>
        /// <param name="projectGuid">Document unique reference</param>
        /// <returns>Document settings</returns>
        public static string GetProjectDefinition(Guid projectGuid, byte[] tenantKey)
        {
            // Version "0" is the value this class uses for the current definition, not a saved
            // version number; ExportProject maps "0" or empty to the project's current version
            // number.
            return GetProjectVersionDefinition(projectGuid, "0", tenantKey);
        }

        /// <summary>
        /// Project xml for project design
        /// </summary>
        /// <param name="projectGuid">Document unique reference</param>
        /// <returns>Document settings</returns>
        public static string GetProjectVersionDefinition(Guid projectGuid, string version, byte[] tenantKey)
        {
            // Public callers always get the AES-256 decryption path; only
            // DecryptProjectDefinitions reaches the private overload with aes256 set to false.
            return GetProjectVersionDefinition(projectGuid, version, tenantKey, true);
        }

        /// <summary>
        /// Project xml for project design
        /// </summary>
        /// <param name="projectGuid">Document unique reference</param>
        /// <returns>Document settings</returns>
        private static string GetProjectVersionDefinition(Guid projectGuid, string version, byte[] tenantKey, bool aes256)
        {
            // Returns an empty string when there is no row or both definition columns are null.
            // XDocument.Parse in ExportProject throws on that empty result.
            string definition = "";
            using (DbDataReader dr = DataService.Instance().GetProjectDefinition(
                    DbUtils.Conn(), projectGuid, version)) {
                if (dr.Read()) {
                    // The plain Project_Definition column is preferred; the encrypted column is
                    // read only when the plain one is DBNull.
                    if (dr["Project_Definition"] != DBNull.Value) {
                        definition = dr["Project_Definition"].ToString();
                    } else if (dr["EncryptedProjectDefinition"] != DBNull.Value) {
                        // The stored tenant key is first unwrapped with AppDecrypt, then used as
                        // the key for Decrypt. The same aes256 flag is passed to both calls.
                        definition = Talrarix.Encryption.Security.Decrypt(DbUtils.ToBytes(dr["EncryptedProjectDefinition"]), Talrarix.Encryption.Security.AppDecrypt(tenantKey, aes256), aes256);
                    }
                }
            }
            return definition;
        }

        /// <summary>
        /// Returns the SkinXml of the group's first row, or an empty string when the group has no
        /// row.
        /// </summary>
        public static string GetProjectGroupSkin(Guid projectGroupGuid)
        {
            string skin = "";
            using (DbDataReader dr = DataService.Instance().GetProjectGroupSkin(
                    DbUtils.Conn(), projectGroupGuid)) {
                if (dr.Read()) {
                    skin = dr["SkinXml"].ToString();
                }
            }
            return skin;
        }

        /// <summary>
        /// Project xml collection for grouped available project definitions
        /// </summary>
        /// <param name="projectGroupGuid">Document group unique reference</param>
        /// <param name="tenantKey">Tenant decryption key</param>
        /// <param name="publishedBy">Published filter date</param>
        /// <returns>Project Xml and version collection</returns>
        public static List<XDocumentVersion> GetProjectDefinitionsByGroup(Guid projectGroupGuid, byte[] tenantKey, DateTime publishedBy)
        {
            // Columns are read by position: 2 holds the version string, 3 a flag where 1 means
            // encrypted, 4 the encrypted stream and 5 the plain XML. Each row becomes one
            // XDocumentVersion, in the order the query returns them.
            List<XDocumentVersion> projects = new List<XDocumentVersion>();
            using (DbDataReader dr = DataService.Instance().GetProjectDefinitionsByGroup(
                    DbUtils.Conn(), projectGroupGuid, publishedBy)) {
                while (dr.Read()) {
                    var version = dr.GetString(2);
                    XmlReader projectDefinitionReader;
                    if (DbUtils.ToInt(dr[3]) == 1) {
                        // This path calls the AppDecrypt and Decrypt overloads that take no aes256
                        // flag, unlike GetProjectVersionDefinition.
                        projectDefinitionReader = XmlReader.Create(Talrarix.Encryption.Security.Decrypt(DbUtils.ReadStream(dr, 4), Talrarix.Encryption.Security.AppDecrypt(tenantKey)));
                    } else {
                        projectDefinitionReader = DataService.Instance().GetXmlReader(dr, 5);
                    }
                    projects.Add(new XDocumentVersion() {
                        Document = XDocument.Load(projectDefinitionReader),
                        Version = version
                    });
                    // The reader is closed only after XDocument.Load has read it completely into
                    // memory, so the returned documents do not depend on it.
                    projectDefinitionReader.Close();
                }
            }
            return projects;
        }

        /// <summary>
        /// Uses the same encrypted/plain layout as GetProjectDefinitionsByGroup, but shifted to
        /// positions 0 to 3. Every row is loaded and each one overwrites the last, so the final row
        /// wins. The result is null when there are no rows.
        /// </summary>
        public static XDocumentVersion GetProjectDefinitionByDate(Guid projectGroupGuid, Guid projectGuid, byte[] tenantKey, DateTime publishedBy)
        {
            XDocumentVersion document = null;
            using (DbDataReader dr = DataService.Instance().GetProjectDefinitionByDate(
                    DbUtils.Conn(), projectGroupGuid, projectGuid, publishedBy)) {
                while (dr.Read()) {
                    var version = dr.GetString(0);
                    XmlReader projectDefinitionReader;

                    if (DbUtils.ToInt(dr[1]) == 1) {
                        projectDefinitionReader = XmlReader.Create(Talrarix.Encryption.Security.Decrypt(DbUtils.ReadStream(dr, 2), Talrarix.Encryption.Security.AppDecrypt(tenantKey)));
                    } else {
                        projectDefinitionReader = DataService.Instance().GetXmlReader(dr, 3);
                    }

                    document = new XDocumentVersion {
                        Document = XDocument.Load(projectDefinitionReader),
                        Version = version
                    };
                    projectDefinitionReader.Close();
                }
            }
            return document;
        }

        #region Binaries

        public async static Task<DocumentBinaryStream> GetBinaryStreamAsync(Guid projectGuid, Guid fileguid, string version)
        {
            // Reads with the sequential reader variant. The stream is built from column 2 by
            // DbUtils.ReadStream while the reader is still open, before the using block disposes
            // it.
            using (DbDataReader dr = await DataService.Instance().GetBinarySequentialAsync(DbUtils.Conn(), projectGuid, fileguid, version)) {
                if (await dr.ReadAsync()) {
                    return new DocumentBinaryStream {
                        DocumentGuid = dr.GetGuid(0),
                        FormatType = FormatType.GetID(dr.GetString(1)),
                        DocumentStream = DbUtils.ReadStream(dr, 2)
                    };
                }
            }
            // Produces a null DocumentBinaryStream when no row matches, the same result as
            // returning null directly.
            return await Task.FromResult<DocumentBinaryStream>(default(DocumentBinaryStream));
        }

        public async static Task<byte[]> GetBinaryAsync(Guid projectGuid, Guid fileguid, string version)
        {
            using (DbDataReader dr = await DataService.Instance().GetBinarySequentialAsync(DbUtils.Conn(), projectGuid, fileguid, version)) {
                if (await dr.ReadAsync()) {
                    // Column 2 is cast straight to a byte array, so the whole binary is read into
                    // memory. Null is returned when no row matches.
                    return (byte[])dr[2];
                }
            }
            return null;
        }

        /// <summary>
        /// Gets list of document binaries project.
        /// </summary>
        /// <param name="projectGuid"></param>
        /// <returns></returns>
        public static List<DocumentBinary> GetBinaries(Guid projectGuid)
        {
            // "0" selects the current working binaries, following the version convention used for
            // definitions.
            return GetBinaries(projectGuid, "0");
        }

        /// <summary>
        /// Gets list of document binaries project.
        /// </summary>
        /// <param name="projectGuid"></param>
        /// <param name="version"></param>
        /// <returns></returns>
        public static List<DocumentBinary> GetBinaries(Guid projectGuid, string version)
        {

            List<DocumentBinary> binaries = new List<DocumentBinary>();
            using (DbDataReader dr = DataService.Instance().GetBinaries(DbUtils.Conn(), projectGuid, version)) {
                while (dr.Read()) {
                    DocumentBinary newBinary = new DocumentBinary();
                    // File_Guid is parsed from its string form, so the column may hold either a
                    // guid or its text.
                    newBinary.DocumentGuid = new Guid(dr["File_Guid"].ToString());
                    newBinary.FormatType = FormatType.GetID(dr["FormatTypeId"].ToString());
                    newBinary.Document = (byte[])dr["Binary"];
                    // Length is taken from the loaded array, not from a database column.
                    newBinary.Length = newBinary.Document.Length;
                    binaries.Add(newBinary);
                }
            }

            return binaries;
        }

        /// <summary>
        /// Remove all project binaries for a project
        /// </summary>
        /// <param name="templateGuid">Project unique reference</param>
        public static void RemoveBinaries(Guid templateGuid)
        {
            // ImportProject calls this before re-adding every binary from the import, so a
            // re-import replaces the full set rather than merging into it.
            DataService.Instance().RemoveBinaries(
                DbUtils.Conn(), templateGuid);
        }

        /// <summary>
        /// Remove orphaned binaries
        /// </summary>
        /// <param name="projectGuid"></param>
        /// <param name="knownDocuments"></param>
        public async static Task RemoveOrphanedBinaries(Guid projectGuid, DocumentBinary[] knownTemplates)
        {
            // Only the DocumentGuid of each known binary is sent to the data layer. knownTemplates
            // must not be null, because Select is called on it directly.
            await DataService.Instance().RemoveOrphanedBinaries(
                DbUtils.Conn(), projectGuid, knownTemplates.Select(t => t.DocumentGuid).ToArray());
        }

        #endregion

        #endregion

        #region Insert/Update

        #region Insert

        /// <summary>
        /// Updates project basic settings
        /// </summary>
        /// <param name="projectInfo">Project details</param>
        public static void Update(Project projectInfo)
        {
            // Writes only the basic settings. The versioned overload is used when a version
            // number, user and comment must be recorded.
            DataService.Instance().UpdateProject(
                DbUtils.Conn(),
                projectInfo.BusinessUnitGuid,
                projectInfo.Name,
                projectInfo.ProjectGuid,
                projectInfo.ProjectTypeId,
                projectInfo.FolderGuid,
                projectInfo.SupplierGuid);
        }

        /// <summary>
        /// Update project details
        /// </summary>
        /// <param name="existingProjectInfo">Original project detail</param>
        /// <param name="newProjectInfo">New project details</param>
        public static void Update(Project existingProjectInfo, Project newProjectInfo, Guid userGuid, bool isNewVersion, string comment)
        {
            // Defaults useSuppliedVersion to false, so the version is always derived from
            // existingProjectInfo.
            Update(existingProjectInfo, newProjectInfo, userGuid, isNewVersion, comment, false);
        }

        public static void Update(Project existingProjectInfo, Project newProjectInfo, Guid userGuid, bool isNewVersion, string comment, bool useSuppliedVersion)
        {
            string projectVersion = null;

            // Three ways to pick the version. A supplied version is used as given; a missing
            // existing project starts at "1.0"; otherwise the existing version is bumped, which
            // requires the "major.minor" integer form.
            if (useSuppliedVersion)
            {
                projectVersion = newProjectInfo.Version;
            }
            else if (existingProjectInfo == null)
            {
                projectVersion = "1.0";
            }
            else
            {
                projectVersion = existingProjectInfo.Version;
                var versionParts = projectVersion.Split('.');
                if (isNewVersion)
                {
                    // New version bumps the major part and resets the minor part: "3.4" becomes
                    // "4.0".
                    projectVersion = (Convert.ToInt32(versionParts[0]) + 1) + ".0";
                }
                else
                {
                    // Otherwise only the minor part is bumped: "3.4" becomes "3.5" and "3.9"
                    // becomes "3.10". A version with no dot throws here, because versionParts[1]
                    // does not exist.
                    projectVersion = versionParts[0] + "." + Convert.ToString(Convert.ToInt32(versionParts[1]) + 1);
                }
            }

            // Every stored field comes from newProjectInfo. existingProjectInfo only supplies the
            // previous version number.
            DataService.Instance().UpdateProject(DbUtils.Conn(),
                                            newProjectInfo.BusinessUnitGuid,
                                            newProjectInfo.Name,
                                            newProjectInfo.ProjectGuid,
                                            newProjectInfo.ProjectTypeId,
                                            newProjectInfo.FolderGuid,
                                            newProjectInfo.SupplierGuid,
                                            projectVersion,
                                            userGuid,
                                            comment,
                                            newProjectInfo.ImportModifiedDateUtc);
        }

        public static void UpdateProjectTranslation(Guid projectGuid, string projectDefinition)
        {
            var projectXml = new XmlDocument();
            // The string is parsed with the shared secure reader settings before the XmlDocument
            // overload does the work.
            using (var reader = XmlReader.Create(new StringReader(projectDefinition), XmlSettingsHelper.CreateSecureXmlReaderSettings()))
            {
                projectXml.Load(reader);
            }
            UpdateProjectTranslation(projectGuid, projectXml);
        }
        
        public static void UpdateProjectTranslation(Guid projectGuid, XDocument projectDefinition)
        {
            var projectXml = new XmlDocument();
            // The XDocument is copied into an XmlDocument through its reader, so both overloads
            // end up in the same XPath-based method.
            using (var reader = projectDefinition.CreateReader())
            {
                projectXml.Load(reader);
            }
            UpdateProjectTranslation(projectGuid, projectXml);
        }

        public static void UpdateProjectTranslation(Guid projectGuid, XmlDocument projectDefinition)
        {
            // Selects Trans elements under HeaderInfo that carry a Name. Each one must also carry
            // a Lang attribute, or the Attributes lookup below throws.
            var translatedNames = projectDefinition.DocumentElement.SelectNodes("HeaderInfo/Trans[@Name]");
            if (translatedNames.Count > 0)
            {
                // The project is loaded once, only for its current version, and every translation
                // is stored against that version.
                var project = GetProject(projectGuid);
                foreach (XmlNode translatedName in translatedNames)
                {
                    DataService.Instance().UpdateProjectTranslation(
                        DbUtils.Conn(),
                        projectGuid,
                        project.Version,
                        translatedName.Attributes["Lang"].Value,
                        translatedName.Attributes["Name"].Value);
                }
            }
        }

        /// <summary>
        /// Locks the specified project for editing
        /// </summary>
        /// <param name="projectGuid">Project Guid</param>
        /// <param name="lockedBy">User Guid</param>
        /// <returns>Name of user if already locked else empty</returns>
        public static string TryLockProject(Guid projectGuid, Guid userGuid)
        {
            return DataService.Instance().TryLockProject(
                DbUtils.Conn(), projectGuid, userGuid);
        }

        /// <summary>
        /// Unlocks the Project making it available for editing by other users
        /// </summary>
        /// <param name="projectGuid">Project Guid</param>
        /// <param name="projectVersionComment">Project Version Comment</param>
        /// <param name="userGuid"></param>
        public static void UnlockProject(Guid projectGuid, string projectVersionComment, Guid userGuid, bool forceUnlock)
        {
            // forceUnlock is passed through unchanged; how it interacts with userGuid is decided
            // by the data layer.
            DataService.Instance().UnlockProject(
                DbUtils.Conn(), projectGuid, projectVersionComment, userGuid, forceUnlock);
        }
        #endregion

        #region Delete

        /// <summary>
        /// Delete Project
        /// </summary>
        /// <param name="id">Reference</param>
        /// <param name="onlyChildInfo">True: delete data only (leave record)</param>
        public static void Delete(Guid id, bool onlyChildInfo)
        {
            // onlyChildInfo is passed straight through; the data layer decides what is removed for
            // each value.
            DataService.Instance().DeleteProject(DbUtils.Conn(), id, onlyChildInfo);
        }

        #endregion

        #region Definition

        /// <summary>
        /// Update project xml
        /// </summary>
        /// <param name="templateGuid">Project reference</param>
        /// <param name="xtf">Xml</param>
        public static void UpdateProjectDefinition(Guid templateGuid, string xtf, byte[] tenantKey)
        {
            // Public callers always store with the AES-256 setting; DecryptProjectDefinitions is
            // the caller that may pass false.
            UpdateProjectDefinition(templateGuid, xtf, tenantKey, true);
        }

        private static void UpdateProjectDefinition(Guid templateGuid, string xtf, byte[] tenantKey, bool aes256)
        {
            byte[] encryptedXtf = null;
            // An encrypted copy is made only when the global encrypt option is on; otherwise
            // encryptedXtf stays null.
            if (GlobalOptionsController.GetEncryptData(false)) {
                encryptedXtf = Talrarix.Encryption.Security.Encrypt(xtf, 
                    Talrarix.Encryption.Security.AppDecrypt(tenantKey, aes256));
            }

            // Unlike UpdateProjectVersionDefinition, the plain xtf is passed along even when an
            // encrypted copy is made. What is kept from each value is decided by the data layer.
            DataService.Instance().UpdateProjectDefinition(
                    DbUtils.Conn(), templateGuid, xtf, encryptedXtf);
        }

        /// <summary>
        /// Update project version xml
        /// </summary>
        /// <param name="templateGuid">Project reference</param>
        /// <param name="xtf">Xml</param>
        public static void UpdateProjectVersionDefinition(Guid templateGuid, string xtf, string version, byte[] tenantKey, bool aes256)
        {
            byte[] encryptedXtf = null;
            var projectXtf = xtf;
            if (GlobalOptionsController.GetEncryptData(false)) {
                encryptedXtf = Talrarix.Encryption.Security.Encrypt(projectXtf, 
                    Talrarix.Encryption.Security.AppDecrypt(tenantKey, aes256));
                // With encryption on, the plain text is set to null here, so only the encrypted
                // form reaches the version record.
                projectXtf = null;
            }

            DataService.Instance().UpdateProjectVersionDefinition(
                    DbUtils.Conn(),
                    templateGuid,
                    version,
                    projectXtf,
                    encryptedXtf);
        }

        #endregion

        #region Binaries

        /// <summary>
        /// Update project definition file binary
        /// </summary>
        /// <param name="templateGuid">Project unique reference</param>
        /// <param name="fileGuid">File unique reference</param>
        /// <param name="bytes">Binary data</param>
        public static void UpdateBinary(Guid templateGuid, Guid fileGuid, byte[] bytes, int formatType)
        {
            // formatType arrives as an int and is cast to TemplateFormatType. Only its file
            // extension, such as the one GetExtension returns, is sent with the bytes.
            DataService.Instance().UpdateBinary(
                    DbUtils.Conn(), bytes, templateGuid, fileGuid, FormatType.GetExtension((
                    TemplateFormatType)formatType));
        }

        public static void UpdateBinaryFromEdit(Guid templateGuid, Guid fileGuid, Guid templateEditGuid, int formatType)
        {
            // Copies the binary from the edit record named by templateEditGuid instead of taking
            // bytes from the caller.
            DataService.Instance().UpdateBinaryFromEdit(
                    DbUtils.Conn(), templateEditGuid, templateGuid, fileGuid, FormatType.GetExtension((TemplateFormatType)formatType));

        }

        #endregion

        #region Import/Export

        public static void ExportProjectToStream(Guid businessUnitGuid, Guid projectGuid, byte[] tenantKey, Stream outputStream)
        {
            // Exports the current definition; "0" is resolved to the real version number inside
            // ExportProject.
            ExportProjectToStream(businessUnitGuid, projectGuid, "0", tenantKey, outputStream);
        }

        public static void ExportProjectToStream(Guid businessUnitGuid, Guid projectGuid, string version, byte[] tenantKey, Stream outputStream)
        {
            // These lists and nodes are shared across every ExportProject call in this export. A
            // data source, content item or metadata field used by several projects is written
            // once, and each project at most once.
            List<Guid> processedProjects = new List<Guid>();
            List<string> processedDatasources = new List<string>();
            List<Guid> processedResponseMetadataField = new List<Guid>();
            List<string> processedContentItems = new List<string>();
            XElement projectsNode = new XElement("Projects");
            XElement datasourcesNode = new XElement("DataSources");
            XElement contentItemsNode = new XElement("ContentItems");
            XElement responseMetadataFieldsNode = new XElement("ResponseMetadataFields");
            List<ProjectReference> dependencies = new List<ProjectReference>();

            // The caller's culture is saved, forced to en-US while the archive is built, and
            // restored in finally even when export throws.
            var currentCulture = Thread.CurrentThread.CurrentCulture;
            try {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");

                //Start archive
                using (var archive = new ZipOutputStream(outputStream)) {
                // The requested project is exported first, at the requested version, so its node
                // comes first in projects.xml.
                ExportProject(businessUnitGuid, projectGuid, version, tenantKey, archive, projectsNode, processedProjects, datasourcesNode, processedDatasources, responseMetadataFieldsNode, processedResponseMetadataField, contentItemsNode, processedContentItems);
                // Collects fragment dependencies recursively; see GetAllDependencies for the order
                // and how duplicates are removed.
                GetAllDependencies(projectGuid, version, ref dependencies);

                foreach (var dependency in dependencies) {
                    // Each dependency is exported at "0", its current definition, whatever version
                    // was requested for the main project.
                    ExportProject(businessUnitGuid, dependency.ProjectGuid, "0", tenantKey, archive, projectsNode, processedProjects, datasourcesNode, processedDatasources, responseMetadataFieldsNode, processedResponseMetadataField, contentItemsNode, processedContentItems);
                }

                var xmlSettings = new XmlWriterSettings() { Indent = true, Encoding = Encoding.UTF8, OmitXmlDeclaration = true };

                //Export Project
                XDocument projectsDocument = new XDocument();
                projectsDocument.Add(projectsNode);

                // projects.xml is written only after every ExportProject call has added its node,
                // because it lists all exported projects.
                var entry = new ZipEntry("projects.xml");
                archive.PutNextEntry(entry);
                using (var xmlWriter = XmlWriter.Create(archive, xmlSettings)) {
                    projectsDocument.WriteTo(xmlWriter);
                }

                //Export datasources
                if (datasourcesNode.HasElements) {
                    XDocument datasourcesDocument = new XDocument();
                    datasourcesDocument.Add(datasourcesNode);

                    var datasourcesEntry = new ZipEntry("datasources.xml");
                    archive.PutNextEntry(datasourcesEntry);
                    using (var xmlWriter = XmlWriter.Create(archive, xmlSettings)) {
                        datasourcesDocument.WriteTo(xmlWriter);
                    }
                }
                
                // Export response metadata mappings
                if (responseMetadataFieldsNode.HasElements) {
                    XDocument responseMetadataFieldsDocument = new XDocument();
                    responseMetadataFieldsDocument.Add(responseMetadataFieldsNode);
                    var metadataEntry = new ZipEntry("responseMetadataFields.xml");
                    archive.PutNextEntry(metadataEntry);
                    using (XmlWriter xmlWriter = XmlWriter.Create(archive, xmlSettings)) {
                        responseMetadataFieldsDocument.WriteTo(xmlWriter);
                    }
                }

                //Export content items
                if (contentItemsNode.HasElements) {
                    XDocument contentItemsDocument = new XDocument();
                    contentItemsDocument.Add(contentItemsNode);

                    var contentItemsEntry = new ZipEntry("contentItems.xml");
                    archive.PutNextEntry(contentItemsEntry);
                    using (var xmlWriter = XmlWriter.Create(archive, xmlSettings)) {
                        contentItemsDocument.WriteTo(xmlWriter);
                    }
                }

                    // With IsStreamOwner false, disposing the archive leaves the caller's
                    // outputStream open. Finish writes the zip's closing directory so the stream
                    // is a complete archive.
                    archive.IsStreamOwner = false;
                    archive.Finish();
                }
            } finally {
                Thread.CurrentThread.CurrentCulture = currentCulture;
            }
        }

        private static void ExportProject(Guid businessUnitGuid, Guid projectGuid, string version, byte[] tenantKey, ZipOutputStream archive, XElement projectsNode, List<Guid> processedProjects, XElement datasourcesNode, List<string> processedDatasources, XElement responseMetadataFieldsNode, List<Guid> processedResponseMetadataField, XElement contentItemsNode, List<string> processedContentItems)
        {
            // Stops here when the project was already written, for example when a fragment is
            // reached through two dependency paths.
            if (processedProjects.Contains(projectGuid)) {
                return;
            }
            
            processedProjects.Add(projectGuid);

            //Get Project information
            XDocument xtf = XDocument.Parse(GetProjectVersionDefinition(projectGuid, version, tenantKey));
            UpgradePackage.UpgradeXtf(ref xtf, false);

            var project = GetProject(projectGuid);
            DateTime? versionModifiedDateUtc;
            // Resolves "0" or an empty version to the project's current number and modified date.
            // The Version and LastModified attributes of the project node always carry a real
            // version.
            if (string.IsNullOrEmpty(version) || version == "0") {
                version = project.Version;
                versionModifiedDateUtc = project.ModifiedDateUtc;
            } else {
                // For a named version, the modified date comes from the version history. First
                // throws when the version is not in that list.
                versionModifiedDateUtc = GetProjectVersionObjects(projectGuid).First(pv => pv.Version == version).ModifiedDateUtc;
            }

            var xmlSettings = new XmlWriterSettings() { Indent = true, Encoding = Encoding.UTF8, OmitXmlDeclaration = true };
            // One buffer is reused by StreamUtils.Copy for every content item and binary entry
            // this project writes.
            var buffer = new byte[1025];

            foreach (var q in xtf.XPathSelectElements("//ResponseMetadataField").Select(q => q)) {
                // Every ResponseMetadataField element must carry a Guid attribute; a missing one
                // throws here.
                var responseMetadataFieldGuid = new Guid(q.Attribute("Guid").Value);
                if (!processedResponseMetadataField.Contains(responseMetadataFieldGuid)) {
                    processedResponseMetadataField.Add(responseMetadataFieldGuid);

                    XElement responseMetadataFieldNode = new XElement("ResponseMetadataField");
                    responseMetadataFieldNode.Add(new XAttribute("Guid", responseMetadataFieldGuid.ToString()));
                    var responseMetadataField = ResponseMetadataController.GetResponseMetadataField(responseMetadataFieldGuid);
                    // When the field no longer exists, its guid string is written as the name.
                    // ImportResponseMetadata then matches or creates a field by that text.
                    responseMetadataFieldNode.Add(new XAttribute("Name", (responseMetadataField == null) ? responseMetadataFieldGuid.ToString() : responseMetadataField.Name));
                    responseMetadataFieldsNode.Add(responseMetadataFieldNode);
                }
            }

            //Export data sources
            foreach (var q in xtf.XPathSelectElements("//Question").Where(q => q.Attribute("DataServiceGuid") != null && q.Attribute("DataServiceGuid").Value != "6a4af944-0563-4c95-aba1-ddf2da4337b1").Select(q => q.Attribute("DataServiceGuid"))) {
                if (!processedDatasources.Contains(q.Value)) {
                    // The guid is marked processed before the lookup, so a data source that cannot
                    // be found is not looked up again for later projects.
                    processedDatasources.Add(q.Value);
                    var datasource = DataServiceController.GetDataService(new Guid(q.Value), tenantKey);
                    if (datasource != null) {
                        XElement datasourceNode = new XElement("DataSource");
                        datasourceNode.Add(new XAttribute("Guid", datasource.DataServiceGuid.ToString()));
                        datasourceNode.Add(new XAttribute("Name", datasource.Name));
                        datasourceNode.Add(new XAttribute("ProviderName", datasource.ProviderName));
                        // The connection string is exported, encrypted with AppEncrypt and
                        // base64-encoded, only when AllowConnectionExport is set. Otherwise an
                        // empty ConnectionString attribute is written; on import, base64-decoding
                        // an empty string gives an empty connection string.
                        if (datasource.AllowConnectionExport) {
                            datasourceNode.Add(new XAttribute("EncryptedConnectionString", Convert.ToBase64String(Talrarix.Encryption.Security.AppEncrypt(datasource.ConnectionString))));
                        } else {
                            datasourceNode.Add(new XAttribute("ConnectionString", ""));
                        }
                        datasourceNode.Add(new XAttribute("AllowConnectionExport", datasource.AllowConnectionExport));
                        if (datasource.HasSchema) {
                            // Schema is exported only for data sources that have one;
                            // ImportDatasources applies it only when the attribute is present.
                            datasourceNode.Add(new XAttribute("Schema", DataServiceController.GetDataServiceSchema(datasource, true)));
                        }
                        // Default data needs both HasDefaultData and ExportDefaultData. It is
                        // app-encrypted and base64-encoded like the connection string.
                        if (datasource.HasDefaultData && datasource.ExportDefaultData) {
                            datasourceNode.Add(new XAttribute("DefaultData", Convert.ToBase64String(Talrarix.Encryption.Security.AppEncrypt(DataServiceController.GetDataServiceDefaultData(datasource, tenantKey, true)))));
                        }
                        datasourceNode.Add(new XAttribute("ExportDefaultData", datasource.ExportDefaultData));

                        foreach (var dataObject in DataObjectController.GetDataObjects(datasource.DataServiceGuid)) {
                            XElement dataObjectNode = new XElement("DataObject");
                            dataObjectNode.Add(new XAttribute("Guid", dataObject.DataObjectGuid.ToString()));
                            dataObjectNode.Add(new XAttribute("Name", dataObject.Name));
                            dataObjectNode.Add(new XAttribute("DisplayName", dataObject.DisplayName));
                            dataObjectNode.Add(new XAttribute("MergeSource", dataObject.MergeSource));
                            dataObjectNode.Add(new XAttribute("ObjectType", dataObject.ObjectType.ToString()));

                            // Cache settings are written only when AllowCache is true. On import,
                            // RefreshRate and the other cache values are read only under an
                            // AllowCache attribute, so the two sides stay in step.
                            if (dataObject.AllowCache) {
                                dataObjectNode.Add(new XAttribute("AllowCache", dataObject.AllowCache));
                                dataObjectNode.Add(new XAttribute("RefreshRate", dataObject.RefreshRate));
                                dataObjectNode.Add(new XAttribute("CacheWarning", dataObject.CacheWarning));
                                dataObjectNode.Add(new XAttribute("CacheWarningMessage", dataObject.CacheWarningMessage));
                                dataObjectNode.Add(new XAttribute("CacheExpiry", dataObject.CacheExpiry));
                            }

                            if (dataObject.UseAnswerFileData) {
                                dataObjectNode.Add(new XAttribute("UseAnswerFileData", dataObject.UseAnswerFileData));
                            }

                            // Key, schema and display fields are nested under their data object.
                            // ImportDatasources recreates them under the data object's final guid,
                            // which may be a new one.
                            foreach (var dataKey in KeyFieldController.GetKeyFields(dataObject.DataObjectGuid)) {
                                XElement dataKeyNode = new XElement("DataKey");
                                dataKeyNode.Add(new XAttribute("FieldName", dataKey.Name));
                                dataKeyNode.Add(new XAttribute("DisplayName", dataKey.DisplayName));
                                dataKeyNode.Add(new XAttribute("Display", dataKey.IsDisplay));
                                dataKeyNode.Add(new XAttribute("Required", dataKey.IsRequiredInFilter));
                                dataObjectNode.Add(dataKeyNode);
                            }

                            foreach (var schemaField in SchemaFieldController.GetSchemaFields(dataObject.DataObjectGuid)) {
                                XElement schemaFieldNode = new XElement("SchemaField");
                                schemaFieldNode.Add(new XAttribute("FieldName", schemaField.Name));
                                dataObjectNode.Add(schemaFieldNode);
                            }
                            foreach (var displayField in DisplayFieldController.GetDisplayFields(dataObject.DataObjectGuid)) {
                                XElement displayFieldNode = new XElement("DisplayField");
                                displayFieldNode.Add(new XAttribute("FieldName", displayField.Name));
                                displayFieldNode.Add(new XAttribute("DisplayName", displayField.DisplayName));
                                dataObjectNode.Add(displayFieldNode);
                            }

                            datasourceNode.Add(dataObjectNode);
                        }
                        // Only data sources that were found reach datasources.xml.
                        datasourcesNode.Add(datasourceNode);
                    }
                }
            }

            //Export content items
            List<XAttribute> xciList = new List<XAttribute>();
            // Content items come from two places: ContentItem elements with an Id, and questions
            // of one specific TypeId, DisplayType and Visibility that carry a ContentItemGuid.
            // Both are handled as attribute values holding guid text.
            xciList = xtf.XPathSelectElements("//ContentItem").Where(xci => xci.Attribute("Id") != null).Select(xci => xci.Attribute("Id")).ToList();
            xciList.AddRange(xtf.XPathSelectElements("//Question[@TypeId='11' and @DisplayType='8' and @Visibility='True']").Where(xci => xci.Attribute("ContentItemGuid") != null).Select(xci => xci.Attribute("ContentItemGuid")).ToList());

            foreach (XAttribute xci in xciList) {
                // Items are deduplicated by the attribute text. The same guid written with
                // different letter case would be treated as two items.
                if (!processedContentItems.Contains(xci.Value)) {
                    processedContentItems.Add(xci.Value);
                    var contentItem = ContentItemController.GetContentItem(new Guid(xci.Value),false);
                    if (contentItem != null) {
                        XElement contentItemNode = new XElement("ContentItem");
                        contentItemNode.Add(new XAttribute("Guid", contentItem.ContentItemGuid.ToString()));
                        contentItemNode.Add(new XAttribute("Name", contentItem.Name));
                        contentItemNode.Add(new XAttribute("ContentDataGuid", contentItem.ContentDataGuid.ToString()));
                        contentItemNode.Add(new XAttribute("ContentTypeId", Convert.ToInt32(contentItem.ContentTypeId)));
                        contentItemNode.Add(new XAttribute("Description", contentItem.Description));
                        contentItemNode.Add(new XAttribute("ProviderName", contentItem.ProviderName));
                        contentItemNode.Add(new XAttribute("ReferenceId", contentItem.ReferenceId));
                        contentItemNode.Add(new XAttribute("SizeScale", contentItem.SizeScale));
                        contentItemNode.Add(new XAttribute("Extension", contentItem.Extension));

                        string entryName = null;

                        // Export metadata
                        if (contentItem.CategoryId > 0) {
                            Category category = CategoryController.GetCategory(contentItem.CategoryId, businessUnitGuid);
                            if (category != null) {
                                contentItemNode.Add(new XAttribute("Category", category.Name));
                            }
                        }
                        if (! string.IsNullOrEmpty(contentItem.FolderName)) {
                            contentItemNode.Add(new XAttribute("Folder", contentItem.FolderName));
                        }

                        // Version and last-modified data are exported only for the Cybevex
                        // provider, matching ImportContentItems, which reads them only for that
                        // provider.
                        if (contentItem.ProviderName == "Cybevex") {
                            int? contentVersion;
                            DateTime? lastModified;
                            ContentItemController.GetVersionInfo(contentItem.ContentItemGuid, out contentVersion, out lastModified);
                            if (contentVersion.HasValue) {
                                contentItemNode.Add(new XAttribute("Version", contentVersion));
                            }
                            if (lastModified.HasValue) {
                                contentItemNode.Add(new XAttribute("LastModified", lastModified));
                            }
                        }

                        // Only image, document fragment, attachment and unformatted text items get
                        // a file in the archive. Other content types are described by attributes
                        // alone.
                        switch (contentItem.ContentTypeId) {
                            case ContentType.Image:
                            case ContentType.DocumentFragment:
                            case ContentType.Attachment:
                                // DateTime.MaxValue is passed as the date, so the lookup is not
                                // limited by date.
                                var data = LibraryService.GetData(contentItem.ProviderName, contentItem.ContentItemGuid.ToString(), contentItem.ReferenceId,DateTime.MaxValue);
                                // Binary items are stored as ContentLibrary/{guid}{Extension}. The
                                // File attribute is added only when data exists, and import reads
                                // the entry from that attribute.
                                entryName = "ContentLibrary/" + contentItem.ContentItemGuid.ToString() + contentItem.Extension;
                                if (data != null) {
                                    var entry = new ZipEntry(entryName);
                                    archive.PutNextEntry(entry);
                                    StreamUtils.Copy(new MemoryStream(data), archive, buffer);
                                    contentItemNode.Add(new XAttribute("File", entryName));
                                }
                                break;
                            case ContentType.UnformattedText:
                                var text = LibraryService.GetText(contentItem.ProviderName, contentItem.ContentItemGuid.ToString(), DateTime.MaxValue);
                                entryName = "ContentLibrary/" + contentItem.ContentItemGuid.ToString() + ".txt";
                                if (text != null) {
                                    // The text is written both as the node's value and as a .txt
                                    // entry. The plain XML import path reads itemNode.Value, and
                                    // the zip path reads the entry named by File.
                                    contentItemNode.Value = text;
                                    var entry = new ZipEntry(entryName);
                                    archive.PutNextEntry(entry);
                                    // leaveOpen is true so disposing the writer flushes the text
                                    // into the current entry without closing the archive.
                                    using (StreamWriter sw = new StreamWriter(archive, Encoding.UTF8, 1024, true)) {
                                        sw.Write(text);
                                    }
                                    contentItemNode.Add(new XAttribute("File", entryName));
                                }
                                break;
                        }

                        
                        contentItemsNode.Add(contentItemNode);
                    }
                }
            }

            //Export binaries
            foreach (var binary in GetBinaries(projectGuid, version)) {
                // Binaries go under Templates/{projectGuid}/{DocumentGuid}{extension}.
                // ImportProject rebuilds this name from the source project guid and the original
                // DocumentGuid.
                var entry = new ZipEntry("Templates/" + projectGuid.ToString() + "/" + binary.DocumentGuid.ToString() + FormatType.GetExtension(binary.FormatType));
                archive.PutNextEntry(entry);
                StreamUtils.Copy(new MemoryStream(binary.Document), archive, buffer);
            }

            //Export xtf
            var definitionEntry = new ZipEntry(projectGuid.ToString() + ".xml");
            archive.PutNextEntry(definitionEntry);
            using (XmlWriter xmlWriter = XmlWriter.Create(archive, xmlSettings)) {
                xtf.WriteTo(xmlWriter);
            }

            // This node becomes one line of projects.xml. GetProjectNames reads its Guid, Name,
            // LastModified and Version; LastModified is what lets a later import detect an
            // unchanged project.
            XElement projectNode = new XElement("Project");
            projectNode.Add(new XAttribute("Guid", projectGuid.ToString()));
            projectNode.Add(new XAttribute("Name", project.Name));
            projectNode.Add(new XAttribute("Type", project.ProjectTypeId));
            if (versionModifiedDateUtc.HasValue) {
                projectNode.Add(new XAttribute("LastModified", versionModifiedDateUtc.Value));
            }
            projectNode.Add(new XAttribute("Version", version));
            projectsNode.Add(projectNode);
        }

        /// <summary>
        /// Parses the xs:duration text that XAttribute writes for a TimeSpan, so a refresh rate of
        /// 1 hour 30 minutes round-trips as "PT1H30M". Null or empty text gives a zero TimeSpan.
        /// </summary>
        private static TimeSpan StringToTimeSpan(string value)
        {
            if (!string.IsNullOrEmpty(value))
            {
                return XmlConvert.ToTimeSpan(value);
            }
            return new TimeSpan();
        }

        private static XDocument LoadImportDocument(Stream input)
        {
            // DTDs are refused and no resolver is set, so import files cannot pull in external
            // entities. Whitespace-only text nodes are dropped on load.
            var settings = new XmlReaderSettings() { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null, IgnoreWhitespace = true };
            using (var reader = XmlReader.Create(input, settings)) {
                return XDocument.Load(reader);
            }
        }

        /// <summary>
        /// Import Project based on properties.
        /// </summary>
        /// <param name="projectNames"></param>
        /// <param name="importFile">Binary data of the import file (xml or zip)</param>
        /// <param name="overwriteContentLibrary">Determine whether the content library resources should be overwritten during the import</param>
        /// <param name="userGuid">Unique reference of the user performing the import</param>
        /// <param name="tenantKey">Decryption key for connection strings</param>
        /// <param name="importComment"></param>
        /// <param name="version">overwrite existing version</param>
        public static bool ImportProjectDefinitions(Guid businessUnitGuid, List<ProjectDetail> projectNames, byte[] importFile, bool overwriteContentLibrary, Guid userGuid, Action<AuditLog> auditCallback, byte[] tenantKey, string importComment, Guid? folderGuid, string importedVersionText)
        {
            // The remap list is shared by every step of this import. Each step that has to give an
            // item a new guid adds (old, new), and ImportProject later rewrites matching attribute
            // values in each definition.
            var guidRemaps = new List<Tuple<Guid,Guid>>();
            try {
                // Files that IsPackage accepts are read as zip archives; anything else is parsed
                // as one XML project document.
                if (IsPackage(importFile)) {
                    var currentCulture = Thread.CurrentThread.CurrentCulture;
                    try {
                        Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                        using (ZipFile archive = new ZipFile(new MemoryStream(importFile))) {
                            // Order matters: metadata fields, data sources and content items are
                            // imported first, so their remaps are in the list before any project
                            // definition is rewritten.
                            var responseMetadataFieldsEntry = archive.GetEntry("responseMetadataFields.xml");
                            if (responseMetadataFieldsEntry != null) {
                                using (Stream s = archive.GetInputStream(responseMetadataFieldsEntry)) {
                                    var responseMetadataFieldsDocument = LoadImportDocument(s);
                                    ImportResponseMetadata(businessUnitGuid, responseMetadataFieldsDocument.Root, guidRemaps);
                                }
                            }

                            var datasourcesEntry = archive.GetEntry("datasources.xml");
                            if (datasourcesEntry != null)
                            {
                                using (Stream s = archive.GetInputStream(datasourcesEntry))
                                {
                                    var datasourcesDocument = LoadImportDocument(s);
                                    ImportDatasources(businessUnitGuid, tenantKey, auditCallback, guidRemaps, datasourcesDocument.Root);
                                }
                            }

                            // Without the content library module, contentItems.xml is ignored and
                            // items are neither created nor remapped.
                            if (LicenseController.HasModule(businessUnitGuid, CybevexModule.ContentLibrary))
                            {
                                var contentItemsEntry = archive.GetEntry("contentItems.xml");
                                if (contentItemsEntry != null)
                                {
                                    using (Stream s = archive.GetInputStream(contentItemsEntry))
                                    {
                                        var contentItemsDocument = LoadImportDocument(s);
                                        ImportContentItems(businessUnitGuid, userGuid, overwriteContentLibrary, auditCallback, guidRemaps, archive, contentItemsDocument.Root, importComment, importedVersionText);
                                    }
                                }
                            }

                            //Resolve project names
                            if (projectNames == null || projectNames.Count == 0) {
                                // Must be set to import all button or cmd to scripted user
                                projectNames = GetProjectNames(importFile);
                            }
                            else if (projectNames.Count == 1 && projectNames[0].SourceProjectGuid == Guid.Empty) {
                                // Quick import (one dialog for one project) - sourceguid will be empty as it has not been unpacked
                                var temp = GetProjectNames(importFile);
                                // Quick import keeps the caller's name and destination but takes
                                // the source guid, version and date from the first projects.xml
                                // entry. Any further entries are imported under their own names.
                                temp[0].Name = projectNames[0].Name;
                                temp[0].DestinationProjectGuid = projectNames[0].DestinationProjectGuid;
                                projectNames = temp;
                            } else {
                                // Must be selected projects from projects.xml - results may need renaming
                                projectNames = (from n in projectNames where n.Import select n).ToList();
                            }

                            // Every destination guid is settled before any project is imported, so
                            // a project that references another project in the same package is
                            // rewritten with that project's final guid.
                            foreach (ProjectDetail projectName in projectNames) {
                                CalculateDestinationProjectGuids(projectName, guidRemaps);
                            }

                            //Projects
                            foreach (ProjectDetail projectName in projectNames) {
                                // Each selected project's definition is opened from
                                // {SourceProjectGuid}.xml and upgraded before import, as on
                                // export.
                                using (Stream s = archive.GetInputStream(archive.GetEntry(projectName.SourceProjectGuid.ToString() + ".xml"))) {
                                    var tmp = LoadImportDocument(s);
                                    UpgradePackage.UpgradeXtf(ref tmp, false);
                                    ImportProject(businessUnitGuid, userGuid, projectName, guidRemaps, auditCallback, archive, tmp, folderGuid, importedVersionText);
                                }
                            }
                        }
                    }
                    finally {
                        Thread.CurrentThread.CurrentCulture = currentCulture;
                    }
                }
                else {
                    // A plain XML import carries one project with optional embedded DataSources,
                    // ContentItems and ContentDefinitions sections.
                    var xDoc = LoadImportDocument(new MemoryStream(importFile));                    

                    if (xDoc.Root.Element("DataSources") != null) {
                        ImportDatasources(businessUnitGuid, tenantKey, auditCallback, guidRemaps, xDoc.Root.Element("DataSources"));
                        // Embedded sections are removed after use, so they are not stored inside
                        // the project definition.
                        xDoc.Root.Element("DataSources").Remove();
                    }

                    if (xDoc.Root.Element("ContentItems") != null)
                    {
                        if (LicenseController.HasModule(businessUnitGuid, CybevexModule.ContentLibrary))
                        {
                            ImportContentItems(businessUnitGuid, userGuid, overwriteContentLibrary, auditCallback, guidRemaps, null, xDoc.Root.Element("ContentItems"), importComment, importedVersionText);
                        }
                        // The ContentItems section is removed even when the license check skipped
                        // importing it.
                        xDoc.Root.Element("ContentItems").Remove();
                    }

                    if (xDoc.Root.Element("ContentDefinitions") != null)
                    {
                        // ContentDefinitions is dropped without being imported.
                        xDoc.Root.Element("ContentDefinitions").Remove();
                    }

                    foreach (ProjectDetail projectName in projectNames) {
                        CalculateDestinationProjectGuids(projectName, guidRemaps);
                    }

                    UpgradePackage.UpgradeXtf(ref xDoc, false);
                    // Only the first entry of projectNames is imported. This branch has no
                    // GetProjectNames fallback, so the caller must supply at least one entry.
                    ImportProject(businessUnitGuid, userGuid, projectNames[0], guidRemaps, auditCallback, null, xDoc, folderGuid, importedVersionText);
                }
            }
            catch(TooManyDSForBasicException)
            {
                throw;
            }
            catch {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Check projectName.DestinationProjectGuid.  
        /// If it's empty use the same project guid as sourceProjectGuid.  
        /// If that project already exists at destination then replace the destinationProjectGuid with a new one.  
        /// If the sourceProjectGuid != destProjectGuid then add it to guidRemaps.
        /// </summary>
        private static void CalculateDestinationProjectGuids(ProjectDetail projectName, List<Tuple<Guid,Guid>> guidRemaps)
        {
            // Example: source guid A with no destination given. A is tried first; if project A
            // already exists, a fresh guid B is used and the pair (A, B) is added to the remap
            // list.
            if (projectName.DestinationProjectGuid == Guid.Empty) {
                projectName.DestinationProjectGuid = projectName.SourceProjectGuid;
                var existingProject = GetProject(projectName.DestinationProjectGuid);
                if (existingProject != null && existingProject.ProjectGuid == projectName.DestinationProjectGuid) {
                    projectName.DestinationProjectGuid = Guid.NewGuid();
                }
            }

            // A destination the caller supplied that differs from the source is remapped the same
            // way.
            if (projectName.SourceProjectGuid != projectName.DestinationProjectGuid) {
                guidRemaps.Add(new Tuple<Guid, Guid>(projectName.SourceProjectGuid, projectName.DestinationProjectGuid));
            }
        }

        /// <summary>
        /// Imports a single project
        /// </summary>
        /// <param name="businessUnitGuid"></param>
        /// <param name="userGuid"></param>
        /// <param name="projectName"></param>
        /// <param name="guidRemaps"></param>
        /// <param name="auditCallback"></param>
        /// <param name="archive">Null if this is an XML import</param>
        /// <param name="importXml"></param>
        /// <param name="version">overwrite existing version</param>
        private static void ImportProject(Guid businessUnitGuid, Guid userGuid, ProjectDetail projectName, List<Tuple<Guid, Guid>> guidRemaps, Action<AuditLog> auditCallback, ZipFile archive, XDocument importXml, Guid? folderGuid, string importedVersionText)
        {
            Guid lookupGuid;
            string comment = null;
            bool overwrite = false;

            Project newProject = new Project();
            newProject.BusinessUnitGuid = businessUnitGuid;
            newProject.Name = projectName.Name;
            // HeaderInfo/TemplateTypeId must be present and numeric; the type decides below
            // whether the root binary is renamed.
            newProject.ProjectTypeId = Convert.ToInt32(importXml.Root.XPathSelectElement("HeaderInfo/TemplateTypeId").Value);
            newProject.SupplierGuid = Guid.Empty;
            newProject.ProjectGuid = projectName.DestinationProjectGuid;

            // The stored definition's header name and guid are overwritten with the destination
            // values, so they match the new project record.
            importXml.Root.XPathSelectElement("HeaderInfo/Name").Value = projectName.Name;
            importXml.Root.XPathSelectElement("HeaderInfo/TemplateGuid").Value = projectName.DestinationProjectGuid.ToString();

            XElement binaryInfo = importXml.Root.Element("BinaryInfo");
            // The original DocumentGuids are captured in child order before anything is renamed. A
            // child without the attribute gives null, keeping positions aligned with binaryIndex
            // in the restore loop below.
            var originalDocumentGuids = binaryInfo.Elements().Select(e => e.Attribute("DocumentGuid")?.Value).ToList();
            //We need to make sure the root binary has the correct project guid
            //so that it appears correctly in design view, versions, etc.
            foreach (var binaryElement in binaryInfo.Elements())
            {
                if ((binaryElement.Name == "TemplateBinary") && (newProject.ProjectTypeId == (int)ProjectType.Content))
                {
                    binaryElement.Attribute("DocumentGuid").Value = newProject.ProjectGuid.ToString(); 
                }
            }

            /* A copy of this node is kept to preserve the binaries, including those stored in elements,
             * as they are removed from the importXml in the loop afterwards */
            XElement binaryInfoClone = new XElement(binaryInfo);

            /* Remove all binaries stored in elements from the importXml */
            foreach (var binaryElement in binaryInfo.Elements())
            {
                if (binaryElement.Name == "TemplateBinary" && binaryElement.Element("Binary") != null)
                {
                    binaryElement.Element("Binary").Remove();
                }
            }

            var workflows = importXml.Root.XPathSelectElements("Workflow/State/Transition");
            if (workflows != null) {
                // Groups of the target business unit are loaded once and reused for every
                // transition.
                var groups = GroupController.GetGroups(businessUnitGuid);
                foreach (var transition in workflows) {
                    if (transition.Attribute("SendToUser") != null) {
                        // A user in another business unit is cleared to the empty guid. A user
                        // that is not found is searched by SendToName and used only when that user
                        // is in this business unit; otherwise the value is left as it was.
                        lookupGuid = new Guid(transition.Attribute("SendToUser").Value);
                        var user = UserController.GetUser(lookupGuid);
                        if (user != null) {
                            if (user.BusinessUnitGuid != businessUnitGuid) {
                                transition.Attribute("SendToUser").Value = Guid.Empty.ToString();
                            }
                        } else if (transition.Attribute("SendToName") != null) {
                            user = UserController.FindUserByUsername(transition.Attribute("SendToName").Value);
                            if (user != null && user.BusinessUnitGuid == businessUnitGuid) {
                                transition.Attribute("SendToUser").Value = user.UserGuid.ToString();
                            }
                        }
                    }

                    if (transition.Attribute("SendToGroup") != null) {
                        // Groups are matched by guid within this business unit, then by
                        // case-insensitive name. When neither matches but the guid exists
                        // elsewhere, the value is cleared; when the guid exists nowhere, it is
                        // left unchanged.
                        lookupGuid = new Guid(transition.Attribute("SendToGroup").Value);
                        var group = groups.FirstOrDefault(g => g.GroupGuid == lookupGuid);
                        if (group == null && transition.Attribute("SendToName") != null) {
                            string lookupName = transition.Attribute("SendToName").Value;
                            group = groups.FirstOrDefault(g => g.Name.EqualsIgnoreCase(lookupName));
                            if (group == null) {
                                group = GroupController.GetGroup(lookupGuid);
                                if (group != null)
                                    transition.Attribute("SendToGroup").Value = Guid.Empty.ToString();
                            } else {
                                transition.Attribute("SendToGroup").Value = group.GroupGuid.ToString();
                            }
                        }
                    }

                    if (transition.Attribute("SendToRestrictGroup") != null) {
                        // The restrict group gets only the guid and name lookups. An unmatched
                        // value is never cleared.
                        lookupGuid = new Guid(transition.Attribute("SendToRestrictGroup").Value);
                        var group = groups.FirstOrDefault(g => g.GroupGuid == lookupGuid);
                        if (group == null && transition.Attribute("SendToRestrictName") != null) {
                            string lookupName = transition.Attribute("SendToRestrictName").Value;
                            group = groups.FirstOrDefault(g => g.Name.EqualsIgnoreCase(lookupName));
                            if (group != null) {
                                transition.Attribute("SendToRestrictGroup").Value = group.GroupGuid.ToString();
                            }
                        }
                    }

                }
            }

            // Picks out questions of TypeId 11 that carry a folder guid together with its name.
            // The name is the fallback key when the guid is not among this user's folders.
            var fragments = importXml.Root.XPathSelectElements("WizardInfo/BookmarkGroup/Question[@TypeId=11 and ((@ContentFolder and @ContentFolderName) or (@RestrictionFolder and @RestrictionFolderName))]");
            if (fragments != null) {
                var folders = ContentFolderController.GetContentFolders(businessUnitGuid, userGuid);
                foreach (var fragment in fragments) {
                    if (fragment.Attribute("ContentFolder") != null) {
                        lookupGuid = new Guid(fragment.Attribute("ContentFolder").Value);
                        // A folder is matched by guid first and then by case-insensitive name.
                        // When neither matches, the guid from the import is left as it was.
                        var folder = folders.FirstOrDefault(f => f.FolderGuid == lookupGuid);
                        if (folder == null) {
                            string lookupName = fragment.Attribute("ContentFolderName").Value;
                            folder = folders.FirstOrDefault(f => f.Name.EqualsIgnoreCase(lookupName));
                            if (folder != null) {
                                fragment.Attribute("ContentFolder").Value = folder.FolderGuid.ToString();
                            }
                        }
                    }

                    if (fragment.Attribute("RestrictionFolder") != null) {
                        lookupGuid = new Guid(fragment.Attribute("RestrictionFolder").Value);
                        var folder = folders.FirstOrDefault(f => f.FolderGuid == lookupGuid);
                        if (folder == null) {
                            string lookupName = fragment.Attribute("RestrictionFolderName").Value;
                            folder = folders.FirstOrDefault(f => f.Name.EqualsIgnoreCase(lookupName));
                            if (folder != null) {
                                fragment.Attribute("RestrictionFolder").Value = folder.FolderGuid.ToString();
                            }
                        }
                    }
                }
            }

            foreach (var itemsToRemap in guidRemaps) {
                var originalValue = itemsToRemap.Item1.ToString();
                var remappedValue = itemsToRemap.Item2.ToString();
                // Only attributes whose whole value equals the old guid's lowercase text are
                // replaced. Element text, a guid inside a longer value, or the same guid in upper
                // case are not changed.
                foreach (var element in importXml.Root.XPathSelectElements("//*[@*='" + originalValue + "']")) {
                    foreach (XAttribute attribute in element.Attributes()) {
                        if (attribute.Value == originalValue) {
                            attribute.Value = remappedValue;
                        }
                    }
                }
            }

            // Looked up after remapping. When CalculateDestinationProjectGuids gave the project a
            // fresh guid, no project exists there and the import creates a new one.
            var existingProject = GetProject(newProject.ProjectGuid);

            decimal projectVersion;
            decimal importedVersion;

            if (!string.IsNullOrEmpty(projectName.Version)) {
                // Versions are compared as decimals, so the minor part acts as a fraction: "2.10"
                // parses as 2.1 and counts as lower than "2.9".
                projectVersion = existingProject == null ? 0 : decimal.Parse(existingProject.Version, CultureInfo.InvariantCulture);
                importedVersion = decimal.Parse(projectName.Version, CultureInfo.InvariantCulture);
                // A new project, or a supplied version above the existing one, is stored at
                // exactly the supplied version through overwrite.
                if (existingProject == null || projectVersion < importedVersion) {
                    // Supplied higher version than existing one, or by creating so doesn't exist
                    newProject.Version = projectName.Version;
                    overwrite = true;
                } else {
                    // When the import date equals the existing project's last import date or its
                    // modified date, the project has not changed since it was imported. Only the
                    // name and folder are applied, and the method returns before the definition or
                    // binaries are touched.
                    if (projectName.ImportModifiedDateUtc != null && (existingProject.ImportModifiedDateUtc == projectName.ImportModifiedDateUtc || existingProject.ModifiedDateUtc == projectName.ImportModifiedDateUtc)) {
                        // This version has previously been imported, and hasn't been modified since
                        Rename(existingProject, newProject.Name, BusinessUnitController.GetTenantKey(businessUnitGuid));
                        UpdateProjectFolder(newProject.ProjectGuid, folderGuid);
                        return;
                    }

                    // Import it as major, but keep note of the supplied version
                    comment = importedVersionText + ": " + projectName.Version;
                }
            }

            if (projectName.ImportModifiedDateUtc != null)
            {
                newProject.ImportModifiedDateUtc = projectName.ImportModifiedDateUtc.Value;
            }

            // New projects go to the requested folder; existing projects keep their current
            // folder.
            if (existingProject == null) {
                newProject.FolderGuid = folderGuid;
            } else {
                newProject.FolderGuid = existingProject.FolderGuid;
            }

            // isNewVersion is true, so unless overwrite applies, an existing project moves to its
            // next major version, for example "3.4" to "4.0".
            ProjectController.Update(existingProject, newProject, userGuid, true, comment, overwrite);
            ProjectController.UpdateProjectDefinition(newProject.ProjectGuid, importXml.ToString(), BusinessUnitController.GetTenantKey(businessUnitGuid));
            ProjectController.UpdateProjectTranslation(newProject.ProjectGuid, importXml);
            // All existing binaries are removed and the full set is rebuilt from the clone, so
            // binaries missing from the import do not survive.
            ProjectController.RemoveBinaries(newProject.ProjectGuid);
            var binaryIndex = -1;
            foreach (var binaryElement in binaryInfoClone.Elements()) {
                binaryIndex++;
                // Binaries in the Fragment format are skipped. FormatType is required on every
                // TemplateBinary child.
                if (binaryElement.Name == "TemplateBinary" && Convert.ToInt32(binaryElement.Attribute("FormatType").Value) != (int)TemplateFormatType.Fragment) {
                    if (archive != null) {
                        // The entry is looked up with forward slashes first, then with
                        // backslashes, so archives whose entry names use either separator can be
                        // read.
                        var entry = archive.GetEntry("Templates/" + projectName.SourceProjectGuid.ToString() + "/" + originalDocumentGuids[binaryIndex] + FormatType.GetExtension((TemplateFormatType)Convert.ToInt32(binaryElement.Attribute("FormatType").Value)));
                        if (entry == null) {
                            entry = archive.GetEntry("Templates\\" + projectName.SourceProjectGuid.ToString() + "\\" + originalDocumentGuids[binaryIndex] + FormatType.GetExtension((TemplateFormatType)Convert.ToInt32(binaryElement.Attribute("FormatType").Value)));
                        }
                        // The entry name comes from the source project GUID and the DocumentGuid
                        // as exported, before the change above. The two must match an archive
                        // entry, or ReadArchiveEntry receives a null entry.
                        byte[] binary = ReadArchiveEntry(archive, entry);
                        // The stored DocumentGuid comes from the clone. The clone holds the
                        // Content-type rename but not the guid remapping, which was applied to
                        // importXml only.
                        ProjectController.UpdateBinary(newProject.ProjectGuid, new Guid(binaryElement.Attribute("DocumentGuid").Value), binary, Convert.ToInt32(binaryElement.Attribute("FormatType").Value));

                    } else if (binaryElement.Element("Binary") != null) {
                        // In an XML import the bytes are base64 text, either in a Binary child or
                        // directly in the element's value.
                        ProjectController.UpdateBinary(newProject.ProjectGuid, new Guid(binaryElement.Attribute("DocumentGuid").Value), Convert.FromBase64String(binaryElement.Element("Binary").Value), Convert.ToInt32(binaryElement.Attribute("FormatType").Value));
                    } else {
                        ProjectController.UpdateBinary(newProject.ProjectGuid, new Guid(binaryElement.Attribute("DocumentGuid").Value), Convert.FromBase64String(binaryElement.Value), Convert.ToInt32(binaryElement.Attribute("FormatType").Value));
                    }
                }
            }

            // Update report styles
            UpdateDocumentStyles(newProject.ProjectGuid);

            CreateAuditLog("Import Project",
                "Project Guid: " + projectName.DestinationProjectGuid.ToString() +
                " | Project Name: " + projectName.Name,
                auditCallback);
        }

        private static void ImportDatasources(Guid businessUnitGuid, byte[] tenantKey, Action<AuditLog> auditCallback, List<Tuple<Guid, Guid>> guidRemaps, XElement datasourcesNode)
        {
            foreach (var datasourceNode in datasourcesNode.Elements("DataSource")) {
                bool useNewGuid = false;
                // DataSource nodes without a Guid attribute are skipped entirely, together with
                // their data objects.
                if (datasourceNode.Attribute("Guid") != null) {
                    var datasource = DataServiceController.GetDataServiceBasicInfo(new Guid(datasourceNode.Attribute("Guid").Value));
                    // Three cases. An unknown guid is created under that guid. A guid owned by
                    // another business unit gets a new guid and a remap. A guid in this business
                    // unit is loaded in full and updated in place.
                    if (datasource == null) {
                        datasource = new Cybevex.Model.DataService();
                        datasource.DataServiceGuid = new Guid(datasourceNode.Attribute("Guid").Value);
                    } else if (datasource.BusinessUnitGuid != businessUnitGuid) {
                        var newGuid = Guid.NewGuid();
                        guidRemaps.Add(new Tuple<Guid, Guid>(datasource.DataServiceGuid, newGuid));
                        datasource = new Cybevex.Model.DataService();
                        datasource.DataServiceGuid = newGuid;
                        useNewGuid = true;
                    } else {
                        datasource = DataServiceController.GetDataService(new Guid(datasourceNode.Attribute("Guid").Value), tenantKey);
                    }
                    // AllowConnectionExport must be present on every DataSource node; the
                    // attribute is read without a null check.
                    datasource.AllowConnectionExport = DbUtils.ToBool(datasourceNode.Attribute("AllowConnectionExport").Value);
                    
                    datasource.BusinessUnitGuid = businessUnitGuid;
                    // A connection string is taken from the import only when the data source has
                    // none. An existing data source in this business unit keeps its own connection
                    // string.
                    if (string.IsNullOrEmpty(datasource.ConnectionString)) {
                        if (datasourceNode.Attribute("EncryptedConnectionString") != null) {
                            datasource.ConnectionString = Talrarix.Encryption.Security.AppDecrypt(Convert.FromBase64String(datasourceNode.Attribute("EncryptedConnectionString").Value));
                        } else {
                            // The plain attribute is base64 of UTF-16 text. An empty value, as
                            // ExportProject writes, gives an empty connection string.
                            datasource.ConnectionString = Encoding.Unicode.GetString(Convert.FromBase64String(datasourceNode.Attribute("ConnectionString").Value));
                        }
                    }
                    datasource.Name = datasourceNode.Attribute("Name").Value;
                    if (datasourceNode.Attribute("ProviderName") == null) {
                        // Defaults to the OLEDB provider when the node has no ProviderName.
                        datasource.ProviderName = "OLEDB";
                    } else {
                        datasource.ProviderName = datasourceNode.Attribute("ProviderName").Value;
                    }
                    
                    if (datasourceNode.Attribute("ExportDefaultData") != null) {
                        datasource.ExportDefaultData = DbUtils.ToBool(datasourceNode.Attribute("ExportDefaultData").Value);
                    }
                    datasource.UpdatedUTC = DateTime.UtcNow;
                    DataServiceController.Update(datasource, tenantKey);

                    if (datasourceNode.Attribute("Schema") != null) {
                        DataServiceController.UpdateDataServiceSchema(datasource.DataServiceGuid, datasourceNode.Attribute("Schema").Value);
                    }

                    if (datasourceNode.Attribute("DefaultData") != null) {
                        // Default data is unwrapped with AppDecrypt, matching the AppEncrypt used
                        // on export, before being stored with the tenant key.
                        DataServiceController.UpdateDataServiceDefaultData(datasource.DataServiceGuid, tenantKey, Talrarix.Encryption.Security.AppDecrypt(Convert.FromBase64String(datasourceNode.Attribute("DefaultData").Value)));
                    }

                    CreateAuditLog("Create/Edit Data Source (Import Project)",
                        "Data Source Guid: " + datasource.DataServiceGuid.ToString() +
                        " | Data Source Name: " + datasource.Name,
                        auditCallback);


                    foreach (var dataObjectNode in datasourceNode.Elements("DataObject")) {
                        DataObject dataObject = new DataObject();
                        Cybevex.Model.DataObject existingDataObject = null;
                        // When the data source moved to a new guid, each data object also gets a
                        // new guid and a remap. Otherwise the guid is kept, and existing cache
                        // settings carry over unless the node supplies new ones.
                        if (useNewGuid) {
                            var newDoGuid = Guid.NewGuid();
                            guidRemaps.Add(new Tuple<Guid, Guid>(new Guid(dataObjectNode.Attribute("Guid").Value), newDoGuid));
                            dataObject.DataObjectGuid = newDoGuid;
                        } else {
                            dataObject.DataObjectGuid = new Guid(dataObjectNode.Attribute("Guid").Value);
                            existingDataObject = DataObjectController.GetDataObject(dataObject.DataObjectGuid);
                        }
                        if (existingDataObject != null)
                        {
                            dataObject.AllowCache = existingDataObject.AllowCache;
                            dataObject.RefreshRate = existingDataObject.RefreshRate;
                            dataObject.CacheWarning = existingDataObject.CacheWarning;
                            dataObject.CacheWarningMessage = existingDataObject.CacheWarningMessage;
                            dataObject.CacheExpiry = existingDataObject.CacheExpiry;
                            dataObject.UseAnswerFileData = existingDataObject.UseAnswerFileData;
                        }
                        dataObject.DataServiceGuid = datasource.DataServiceGuid;
                        dataObject.MergeSource = Convert.ToBoolean(dataObjectNode.Attribute("MergeSource").Value);
                        dataObject.Name = dataObjectNode.Attribute("Name").Value;
                        if (dataObjectNode.Attribute("DisplayName") != null)
                        {
                            dataObject.DisplayName = dataObjectNode.Attribute("DisplayName").Value;
                        }
                        // An absent or empty DisplayName falls back to Name.
                        if (string.IsNullOrEmpty(dataObject.DisplayName))
                        {
                            dataObject.DisplayName = dataObject.Name;
                        }
                        if (dataObjectNode.Attribute("ObjectType") != null)
                        {
                            dataObject.ObjectType = new Guid(dataObjectNode.Attribute("ObjectType").Value);
                        }
                        // A missing or empty ObjectType is replaced with one fixed guid.
                        if (dataObject.ObjectType == Guid.Empty)
                        {
                            dataObject.ObjectType = new Guid("D3CA3C10-8CD3-49BB-962A-13F0B12359E2");
                        }

                        // Cache values are read only under an AllowCache attribute; absent values
                        // keep whatever was copied from the existing data object.
                        if (dataObjectNode.Attribute("AllowCache") != null) {
                            dataObject.AllowCache = Convert.ToBoolean(dataObjectNode.Attribute("AllowCache").Value);
                            if (dataObjectNode.Attribute("RefreshRate") != null) {
                                dataObject.RefreshRate = StringToTimeSpan(dataObjectNode.Attribute("RefreshRate").Value);
                            }
                            if (dataObjectNode.Attribute("CacheWarning") != null) {
                                dataObject.CacheWarning = StringToTimeSpan(dataObjectNode.Attribute("CacheWarning").Value);
                            }
                            if (dataObjectNode.Attribute("CacheWarningMessage") != null) {
                                dataObject.CacheWarningMessage = dataObjectNode.Attribute("CacheWarningMessage").Value;
                            }
                            if (dataObjectNode.Attribute("CacheExpiry") != null) {
                                dataObject.CacheExpiry = StringToTimeSpan(dataObjectNode.Attribute("CacheExpiry").Value);
                            }
                        }

                        if (dataObjectNode.Attribute("UseAnswerFileData") != null) {
                            dataObject.UseAnswerFileData = Convert.ToBoolean(dataObjectNode.Attribute("UseAnswerFileData").Value);
                        }

                        DataObjectController.Update(dataObject);

                        CreateAuditLog("Create/Edit Data Object (Import Project)",
                            "Data Object Guid: " + dataObject.DataObjectGuid.ToString() +
                            " | Data Object Name: " + dataObject.Name +
                            " | Data Source Guid: " + dataObject.DataServiceGuid.ToString(),
                            auditCallback);

                        foreach (var keyNode in dataObjectNode.Elements("DataKey")) {
                            var keyField = new KeyField();
                            keyField.DataObjectGuid = dataObject.DataObjectGuid;
                            // IsDisplay defaults to true when the Display attribute is absent.
                            // DisplayName and FieldName are required.
                            keyField.IsDisplay = true;
                            keyField.DisplayName = keyNode.Attribute("DisplayName").Value;
                            keyField.Name = keyNode.Attribute("FieldName").Value;
                            
                            if (keyNode.Attribute("Display") != null) {
                                keyField.IsDisplay = Convert.ToBoolean(keyNode.Attribute("Display").Value);
                            }

                            if (keyNode.Attribute("Required") != null) {
                                keyField.IsRequiredInFilter = Convert.ToBoolean(keyNode.Attribute("Required").Value);
                            }

                            KeyFieldController.Update(keyField);
                        }

                        foreach (var schemaFieldNode in dataObjectNode.Elements("SchemaField")) {
                            var schemaField = new SchemaField();
                            schemaField.DataObjectGuid = dataObject.DataObjectGuid;
                            schemaField.Name = schemaFieldNode.Attribute("FieldName").Value;
                            SchemaFieldController.Update(schemaField);
                        }

                        foreach (var displayFieldNode in dataObjectNode.Elements("DisplayField")) {
                            var displayField = new DisplayField();
                            displayField.DataObjectGuid = dataObject.DataObjectGuid;
                            displayField.DisplayName = displayFieldNode.Attribute("DisplayName").Value;
                            displayField.Name = displayFieldNode.Attribute("FieldName").Value;
                            DisplayFieldController.Update(displayField);
                        }

                    }
                }
            }
        }

        private static void ImportResponseMetadata(Guid businessUnitGuid, XElement responseMetadataFieldsNode, List<Tuple<Guid, Guid>> guidRemaps)
        {
            // Loaded once, so fields created during this loop are not in the list that later name
            // lookups search.
            var existingResponseMetadata = ResponseMetadataController.GetResponseMetadataFields(businessUnitGuid);
            foreach (XElement responseMetadataFieldNode in responseMetadataFieldsNode.Elements("ResponseMetadataField")) {
                var responseMetadataFieldGuid = new Guid(responseMetadataFieldNode.Attribute("Guid").Value);
                var responseMetadataFieldName = responseMetadataFieldNode.Attribute("Name").Value;
                ResponseMetadataField responseMetadataField = null;
                // Case one: the guid already belongs to this business unit, so only its name is
                // updated to the imported name.
                if (existingResponseMetadata.Contains(responseMetadataFieldGuid)) {
                    responseMetadataField = ResponseMetadataController.GetResponseMetadataField(responseMetadataFieldGuid);
                    responseMetadataField.Name = responseMetadataFieldName;
                    ResponseMetadataController.UpdateField(responseMetadataField);
                } else {
                    responseMetadataField = ResponseMetadataController.GetResponseMetadataField(responseMetadataFieldGuid);
                    // Case two: the guid is unused everywhere. An existing field with the same
                    // name is reused through a remap; otherwise a field is created under the
                    // imported guid and no remap is needed.
                    if (responseMetadataField == null) {
                        /* new response metadata field */

                        responseMetadataField = existingResponseMetadata.FindResponseMetadataFieldByName(responseMetadataFieldName);
                        if (responseMetadataField == null) {
                            /* we haven't found an existing response metadata field with the same name */
                            responseMetadataField = CreateResponseMetadataField(businessUnitGuid, responseMetadataFieldGuid, responseMetadataFieldName);
                        }
                        else
                        {
                            guidRemaps.Add(new Tuple<Guid, Guid>(responseMetadataFieldGuid, responseMetadataField.ResponseMetadataFieldGuid));
                        }
                    } else {
                        /* The response metadata field guid is already being used elsewhere */

                        responseMetadataField = existingResponseMetadata.FindResponseMetadataFieldByName(responseMetadataFieldName);
                        if (responseMetadataField == null) {
                            /* we haven't found an existing response metadat field with the same name, so create it with a new guid */
                            responseMetadataField = CreateResponseMetadataField(businessUnitGuid, Guid.NewGuid(), responseMetadataFieldName);
                        }
                        guidRemaps.Add(new Tuple<Guid, Guid>(responseMetadataFieldGuid, responseMetadataField.ResponseMetadataFieldGuid));
                    }

                }
            }
        }

        private static ResponseMetadataField CreateResponseMetadataField(Guid businessUnitGuid, Guid responseMetadataFieldGuid, string name)
        {
            // The new field belongs to the target business unit and is stored at once, so
            // ImportResponseMetadata can add a remap to its guid straight away.
            var result = new ResponseMetadataField() { BusinessUnitGuid = businessUnitGuid, ResponseMetadataFieldGuid = responseMetadataFieldGuid, Name = name };
            ResponseMetadataController.UpdateField(result);
            return result;
        }

        private static void ImportContentItems(Guid businessUnitGuid, Guid userGuid, bool overwriteContentLibrary, Action<AuditLog> auditCallback, List<Tuple<Guid, Guid>> guidRemaps, ZipFile archive, XElement contentItemsNode, string importComment, string importedVersionText)
        {
            // Loaded once and used as an index by both guid and name. It is updated as items are
            // added, so later items in the same import are checked against earlier ones.
            var cil = ContentItemController.GetContentItems(businessUnitGuid, (ApprovalState)(-1));
            var categories = CategoryController.GetCategories(businessUnitGuid);
            var folders = ContentFolderController.GetContentFolders(businessUnitGuid, userGuid);

            foreach (var itemNode in contentItemsNode.Elements("ContentItem")) {
                string comment = importComment;
                if (itemNode.Attribute("Guid") != null)
                {
                    var overwrite = false;
                    var contentItemGuid = new Guid(itemNode.Attribute("Guid").Value);
                    var contentItemName = itemNode.Attribute("Name").Value.Trim();
                    ContentItem ci;

                    // An item not in this business unit is created under its own guid when that
                    // guid is unused anywhere. When another business unit uses the guid, the item
                    // gets a new guid, a remap and a new content data guid.
                    if (!cil.Contains(contentItemGuid)) {
                        ci = ContentItemController.GetContentItem(contentItemGuid, true);
                        if (ci == null) {
                            ci = new ContentItem();
                            ci.ContentItemGuid = contentItemGuid;
                        } else {
                            var newGuid = Guid.NewGuid();
                            guidRemaps.Add(new Tuple<Guid, Guid>(new Guid(itemNode.Attribute("Guid").Value), newGuid));
                            ci = new ContentItem();
                            ci.ContentItemGuid = newGuid;
                            overwrite = true;
                        }
                        cil.Add(ci);
                    }
                    else {
                        // Items already in this business unit are left untouched unless
                        // overwriteContentLibrary is set.
                        if (!overwriteContentLibrary) {
                            continue;
                        } else {
                            /* overwriting the content library resource */
                            ci = ContentItemController.GetContentItem(contentItemGuid, true);
                        }
                    }

                    // A name clash with another item gets a suffix: when "Logo" and "Logo (2)" are
                    // taken, the item becomes "Logo (3)". No suffix is added when the name equals
                    // the item's own current name.
                    if (contentItemName != ci.Name && cil.Contains(contentItemName)) {
                        int i = 2;
                        while (cil.Contains(contentItemName + " (" + i + ")")) {
                            i++;
                        }
                        contentItemName += " (" + i + ")";
                    }

                    ci.BusinessUnitGuid = businessUnitGuid;
                    // The category is cleared first, so an item is left with no category when the
                    // import has no Category attribute.
                    ci.CategoryId = 0;
                    ci.Name = contentItemName;
                    // A copy made under a new guid also gets a new ContentDataGuid. Otherwise an
                    // existing ContentDataGuid is kept, and only an empty one is taken from the
                    // import.
                    if (overwrite) {
                        ci.ContentDataGuid = Guid.NewGuid();
                    }
                    else if (ci.ContentDataGuid == Guid.Empty) {
                        ci.ContentDataGuid = new Guid(itemNode.Attribute("ContentDataGuid").Value);
                    }
                    ci.ContentTypeId = (ContentType)(Convert.ToInt32(itemNode.Attribute("ContentTypeId").Value));
                    ci.Description = itemNode.Attribute("Description").Value;
                    ci.ProviderName = itemNode.Attribute("ProviderName").Value;
                    ci.ReferenceId = itemNode.Attribute("ReferenceId").Value;
                    ci.SizeScale = Convert.ToDouble(itemNode.Attribute("SizeScale").Value);
                    // Import metadata

                    if (itemNode.Attribute("Category") != null) {
                        var categoryName = itemNode.Attribute("Category").Value;
                        var category = categories.FindCategoryByName(categoryName);
                        // A missing category is created and the list reloaded, so the new
                        // category's id can be read back by name.
                        if (category == null) {
                            CategoryController.Update(new Category()
                            {
                                BusinessUnitGuid = businessUnitGuid,
                                Name = categoryName
                            });
                            categories = CategoryController.GetCategories(businessUnitGuid);
                            category = categories.FindCategoryByName(categoryName);
                        }
                        ci.CategoryId = category.CategoryId;
                    }

                    if (itemNode.Attribute("Folder") != null) {
                        // Folders are matched by exact, case-sensitive name. When none matches,
                        // the folder is left as the item already had it.
                        foreach (var folder in folders)
                        {
                            if (folder.Name == itemNode.Attribute("Folder").Value)
                            {
                                ci.FolderGuid = folder.FolderGuid;
                                ci.FolderName = folder.Name;
                                break;
                            }
                        }
                    }

                    ContentItemController.Update(ci);
                    CreateAuditLog("Create/Edit Content Items (Import Project)",
                        "Content Item Guid: " + ci.ContentItemGuid.ToString() +
                        " | Content Item Name: " + ci.Name + 
                        " | Content Folder Guid: " + ci.FolderGuid.ToString(),
                        auditCallback);

                    // New items were added to the index before they had a name, so the index entry
                    // is updated now for the duplicate-name check of later items.
                    cil[ci.ContentItemGuid].Name = ci.Name;

                    int? importVersion = null;
                    DateTime? intLastModified = null;
                    if (ci.ProviderName == "Cybevex") {
                        var version = itemNode.Attribute("Version") == null ? "" : itemNode.Attribute("Version")?.Value ?? "";
                        // A missing or empty Version counts as 0, which is below any existing
                        // version that is at least 0.
                        int intVersion = string.IsNullOrEmpty(version) ? 0 : int.Parse(version, CultureInfo.InvariantCulture);
                        if (itemNode.Attribute("LastModified") != null) {
                            intLastModified = XmlConvert.ToDateTime(itemNode.Attribute("LastModified").Value, XmlDateTimeSerializationMode.RoundtripKind);
                        }

                        int? lastEditedVersion;
                        DateTime? lastModified;
                        DateTime? createdDate;
                        ContentItemController.GetLatestVersionInfo(ci.ContentItemGuid, out lastEditedVersion, out lastModified, out createdDate);
                        // The imported version is applied only when the item has no history or the
                        // history is older. Otherwise an unchanged earlier import is detected by
                        // date and skipped, leaving the item's metadata updated but its content
                        // alone.
                        if (!lastEditedVersion.HasValue || lastEditedVersion < intVersion) {
                            importVersion = intVersion;
                        }
                        else {
                            if (intLastModified.HasValue && (createdDate == intLastModified || lastModified == intLastModified)) {
                                /* This version has previously been imported, and hasn't been modified since */
                                continue;
                            }
                            // The note is appended directly after importComment with no separator:
                            // with importComment "A", importedVersionText "B" and version "3", the
                            // comment becomes "AB: 3".
                            comment += importedVersionText + ": " + version;
                        }
                    }

                    // Import underlying resource
                    switch (ci.ContentTypeId) {
                        case ContentType.Image:
                        case ContentType.DocumentFragment:
                        case ContentType.Attachment:
                            // The Extension attribute wins. When it is missing, fragments default
                            // to ".doc" and other types to no extension.
                            var ext = ci.Extension;
                            if (itemNode.Attribute("Extension") == null) {
                                if (ci.ContentTypeId == ContentType.DocumentFragment) {
                                    ext = ".doc";
                                } else {
                                    ext = "";
                                }
                            } else {
                                ext = itemNode.Attribute("Extension").Value;
                            }

                            byte[] data;
                            if (archive != null) {
                                var entry = archive.GetEntry(itemNode.Attribute("File").Value);
                                if (entry == null) {
                                    // When the exact File name is not found, the lookup is retried
                                    // with the name cleaned the way SharpZipLib cleans entry
                                    // names.
                                    entry = archive.GetEntry(ZipEntry.CleanName(itemNode.Attribute("File").Value));
                                }
                                data = ReadArchiveEntry(archive, entry);
                            }
                            else {
                                // A plain XML import carries the bytes as base64 in the element's
                                // value.
                                data = Convert.FromBase64String(itemNode.Value);
                            }
                            if (ci.ProviderName == "Cybevex") {
                                ContentItemController.UpdateBinary(ci.ContentItemGuid.ToString(), data, ext, userGuid, comment, importVersion, intLastModified);
                            } else {
                                //Library provider
                                LibraryService.UpdateData(ci.ProviderName, ci.ContentItemGuid.ToString(), data, ext, userGuid, comment);
                            }
                            break;
                        case ContentType.UnformattedText:
                            string text;
                            if (archive != null) {
                                var entry = archive.GetEntry(itemNode.Attribute("File").Value);
                                if (entry == null) {
                                    entry = archive.GetEntry(ZipEntry.CleanName(itemNode.Attribute("File").Value));
                                }
                                using (Stream s = archive.GetInputStream(entry)) {
                                    using (StreamReader reader = new StreamReader(s)) {
                                        text = reader.ReadToEnd();
                                    }
                                }
                            }
                            else {
                                text = itemNode.Value;
                            }
                            if (ci.ProviderName == "Cybevex") {
                                ContentItemController.UpdateText(ci.ContentItemGuid.ToString(), text, userGuid, comment, importVersion, intLastModified);
                            }
                            else {
                                //Library provider
                                LibraryService.UpdateText(ci.ProviderName, ci.ContentItemGuid.ToString(), text, userGuid, comment);
                            }
                            break;
                    }
                }

            }
        }

        private static byte[] ReadArchiveEntry(ZipFile archive, ZipEntry entry)
        {
            // The whole entry is copied into memory and returned as an array; the entry must not
            // be null.
            using (Stream s = archive.GetInputStream(entry))
            using (var ms = new MemoryStream()) {
                s.CopyTo(ms);
                return ms.ToArray();
            }
        }

        /// <summary>
        /// Builds one log entry and passes it to the caller's callback synchronously. Every import
        /// step calls this, so auditCallback must not be null.
        /// </summary>
        private static void CreateAuditLog(string message, string extraDetails, Action<AuditLog> auditCallback)
        {
            AuditLog log = new AuditLog();
            log.Message = message;
            log.ExtraDetails = extraDetails;

            //Invoke the audit callback methods
            auditCallback(log);
        }

        #endregion

        #region Dependencies

        public static ProjectCollection GetProjectsByContentItem(string contentGuid, Guid businessUnitGuid)
        {
            var projectList = new ProjectCollection();
            // Rows are mapped with FillProject plus the version columns this query returns;
            // LockedBy is not read here.
            using (DbDataReader dr = DataService.Instance().GetProjectsByContentItem(DbUtils.Conn(), contentGuid, businessUnitGuid)) {
                while (dr.Read()) {
                    var project = FillProject(dr);
                    project.Version = dr["Template_Version"].ToString();
                    project.IsMajorVersion = DbUtils.ToBool(dr["IsMajorVersion"]);

                    projectList.Add(project);
                }
            }
            return projectList;
        }

        #endregion

        #region Folder Dependencies

        public static DataTable GetFoldersByProject(Guid projectGuid)
        {
            return DataService.Instance().GetFoldersByProject(DbUtils.Conn(), projectGuid);
        }

        #endregion

        #region Versions

        public static DataTable GetProjectVersions(Guid projectGuid)
        {
            return DataService.Instance().GetProjectVersions(DbUtils.Conn(), projectGuid);
        }

        public static List<ProjectVersion> GetProjectVersionObjects(Guid projectGuid)
        {
            var versions = new List<ProjectVersion>();
            // The version DataTable is turned into a reader so FillProjectVersion can map it like
            // any other row.
            using (DbDataReader dr = DataService.Instance().GetProjectVersions(DbUtils.Conn(), projectGuid).CreateDataReader()) {
                while (dr.Read()) {
                    var version = FillProjectVersion(dr);
                    versions.Add(version);
                }
            }
            return versions;
        }

        public static void RestoreVersion(Guid projectGuid, string versionNumber, Guid userGuid, string restoreVersionComment, string projectVersion)
        {
            // The restore is stored as the next major version of projectVersion: "3.2" becomes
            // "4.0". The restored content is picked by versionNumber.
            var newVersionParts = projectVersion.Split('.');
            projectVersion = (Convert.ToInt32(newVersionParts[0]) + 1) + ".0";

            DataService.Instance().RestoreVersion(DbUtils.Conn(), projectGuid, versionNumber, userGuid, restoreVersionComment, projectVersion);
        }

        #endregion

        #region Document Style

        /// <summary>
        /// Remove document styles
        /// </summary>
        /// <param name="projectGuid">Document unique reference</param>
        public static void RemoveStyles(Guid projectGuid)
        {
            DataService.Instance().RemoveStyles(
                DbUtils.Conn(), projectGuid);
        }

        /// <summary>
        /// Update document style
        /// </summary>
        /// <param name="projectGuid">Document unique reference</param>
        /// <param name="wordStyle">Style information</param>
        public static void UpdateStyle(Guid projectGuid, StyleDetail wordStyle)
        {
            // Every StyleDetail property is passed separately; the data layer stores them against
            // the project.
            DataService.Instance().UpdateStyle(DbUtils.Conn(), projectGuid, wordStyle.Title, wordStyle.FontName, wordStyle.Size, wordStyle.FontColour, wordStyle.Bold, wordStyle.Italic, wordStyle.Underline);
        }

        /// <summary>
        /// Get document styles information
        /// </summary>
        /// <returns>Styles</returns>
        public static StyleDetail[] GetStyles(Guid projectGuid)
        {
            List<StyleDetail> wordStyleInfoList = new List<StyleDetail>();
            using (DbDataReader dr = DataService.Instance().GetStyles(
                    DbUtils.Conn(), projectGuid)) {
                while (dr.Read()) {
                    StyleDetail wordStyleInfo = new StyleDetail();
                    wordStyleInfo.Title = dr["Title"].ToString();
                    wordStyleInfo.FontName = dr["FontName"].ToString();
                    wordStyleInfo.FontColour = DbUtils.ToInt(dr["FontColour"]);
                    // Size is stored as a double and narrowed to float for StyleDetail.
                    wordStyleInfo.Size = Convert.ToSingle(DbUtils.ToDouble(dr["Size"]));
                    wordStyleInfo.Bold = DbUtils.ToBool(dr["Bold"]);
                    wordStyleInfo.Italic = DbUtils.ToBool(dr["Italic"]);
                    wordStyleInfo.Underline = DbUtils.ToBool(dr["Underline"]);
                    wordStyleInfoList.Add(wordStyleInfo);
                }
            }
            return wordStyleInfoList.ToArray();
        }

        #endregion

        #region Statistics

        /// <summary>
        /// Determines whether document is used in any groups.
        /// </summary>
        /// <param name="anonymous"></param>
        /// <param name="groupGuid"></param>
        /// <param name="folderGuid"></param>
        /// <returns></returns>
        public static int GetProjectCount(Guid folderGuid, Guid groupGuid, bool chkAnonymous)
        {
            // The parameter order differs from the doc comment; folderGuid, groupGuid and
            // chkAnonymous are passed in that order.
            return DataService.Instance().GetProjectCount(
                DbUtils.Conn(), folderGuid, groupGuid, chkAnonymous);
        }

        #endregion

        #region Stored wizard

        public static void StoreWizard(Guid jobGuid, byte[] wizardBytes)
        {
            DataService.Instance().StoreWizard(
                DbUtils.Conn(), jobGuid, wizardBytes);
        }

        /// <summary>
        /// Returns a stream for column 0 of the first row, or null when no wizard is stored for the
        /// job.
        /// </summary>
        public static Stream GetStoredWizard(Guid jobGuid)
        {
            using (var dr = DataService.Instance().GetStoredWizard(
                    DbUtils.Conn(), jobGuid)) {
                if (dr.Read()) {
                    return DbUtils.ReadStream(dr, 0);
                }
            }
            return null;
        }

        public static void RemoveStoredWizard(Guid jobGuid)
        {
            DataService.Instance().RemoveStoredWizard(
                DbUtils.Conn(), jobGuid);
        }

        #endregion

        #region Encryption

        /// <summary>
        /// For each business unit, every current definition is read and re-saved, which encrypts it
        /// when the global option is on. Each version with no encrypted copy is then re-saved the
        /// same way.
        /// </summary>
        public static void EncryptProjectDefinitions()
        {
            try {
                foreach (var businessUnit in BusinessUnitController.GetBusinessUnitsList()) {
                    using (DbDataReader dr = DataService.Instance().GetAllProjectDefinitions(
                            DbUtils.Conn(), businessUnit.BusinessUnitGuid)) {
                        while (dr.Read()) {
                            // A failure on one project is swallowed so the pass continues with the
                            // next project.
                            try {
                                var projectGuid = DbUtils.ToGuid(dr["Template_Guid"]);
                                var definition = GetProjectDefinition(projectGuid, businessUnit.TenantKey);
                                UpdateProjectDefinition(projectGuid, definition, businessUnit.TenantKey);
                            }
                            catch {
                                //Ignore errors caused by badly formatted strings (check tests set up before updating)
                            }
                        }
                    }

                    using (DbDataReader dr = DataService.Instance().GetAllProjectVersions(
                            DbUtils.Conn(), businessUnit.BusinessUnitGuid)) {
                        while (dr.Read()) {
                            var projectGuid = DbUtils.ToGuid(dr["Template_Guid"]);
                            // Every version row triggers its own definition query, and the outer
                            // reader stays open meanwhile.
                            using (DbDataReader dr2 = DataService.Instance().GetProjectDefinition(
                                    DbUtils.Conn(), projectGuid, dr["Template_Version"].ToString())) {
                                while (dr2.Read()) {
                                    try {
                                        // Versions that already have an encrypted copy are
                                        // skipped, so repeated runs do not encrypt the same
                                        // version again.
                                        if (dr2["EncryptedProjectDefinition"] == DBNull.Value) {
                                            UpdateProjectVersionDefinition(projectGuid, dr2["Project_Definition"].ToString(), dr["Template_Version"].ToString(), businessUnit.TenantKey, true);
                                        }
                                    }
                                    catch {
                                        //Ignore errors caused by badly formatted strings (check tests set up before updating)
                                    }
                                }
                            }
                        }
                    }
                }
            } catch {
                throw;
            }
        }
        
        /// <summary>
        /// aes256 chooses the algorithm used for both the stored tenant key and the data, so
        /// definitions encrypted with either setting can be read back.
        /// </summary>
        public static void DecryptProjectDefinitions(bool aes256 = true)
        {
            foreach (var businessUnit in BusinessUnitController.GetBusinessUnitsList()) {
                // A failure while re-saving current definitions skips the rest of them for that
                // business unit, but its versions are still processed below.
                try {
                    using (DbDataReader dr = DataService.Instance().GetAllProjectDefinitions(
                            DbUtils.Conn(), businessUnit.BusinessUnitGuid)) {
                        while (dr.Read()) {
                            var projectGuid = DbUtils.ToGuid(dr["Template_Guid"]);
                            var definition = GetProjectVersionDefinition(projectGuid, "0", businessUnit.TenantKey, aes256);
                            UpdateProjectDefinition(projectGuid, definition, businessUnit.TenantKey, aes256);
                        }
                    }
                }
                catch {
                    //Database may have just been re-created with no projects
                }

                using (DbDataReader dr = DataService.Instance().GetAllProjectVersions(
                        DbUtils.Conn(), businessUnit.BusinessUnitGuid)) {
                    while (dr.Read()) {
                        var projectGuid = DbUtils.ToGuid(dr["Template_Guid"]);
                        using (DbDataReader dr2 = DataService.Instance().GetProjectDefinition(
                                DbUtils.Conn(), projectGuid, dr["Template_Version"].ToString())) {
                            while (dr2.Read()) {
                                try {
                                    // Only versions with no plain copy are decrypted. They are
                                    // written back as plain text, with the encrypted value set to
                                    // null.
                                    if (dr2["Project_Definition"] == DBNull.Value) {
                                        DataService.Instance().UpdateProjectVersionDefinition(
                                            DbUtils.Conn(),
                                            projectGuid,
                                            dr["Template_Version"].ToString(),
                                            Talrarix.Encryption.Security.Decrypt(DbUtils.ToBytes(dr2["EncryptedProjectDefinition"]), Talrarix.Encryption.Security.AppDecrypt(businessUnit.TenantKey, aes256), aes256),
                                            null);
                                    }
                                }
                                catch {
                                    //Ignore errors caused by badly formatted strings (check tests set up before updating)
                                }
                            }
                        }
                    }
                }
            };
        }

        #endregion

        public static void UpdateProjectVersionsByContentItem(Guid contentGuid, Guid businessUnitGuid, Guid userGuid, string comment)
        {
            //Find Project list
            ProjectCollection imageProjectsList = GetProjectsByContentItem(contentGuid.ToString(), businessUnitGuid);
            // Every project that uses the content item is checked, and each is bumped at most
            // once.
            foreach (Project imageProject in imageProjectsList) {
                //Find projects that need updating
                DataTable folders = GetFoldersByProject(imageProject.ProjectGuid);
                foreach (DataRow row in folders.Rows) {
                    // One folder with MatchProjectVersion set is enough to trigger the bump; break
                    // stops further folders from bumping the same project again.
                    if (DbUtils.ToBool(row["MatchProjectVersion"])) {
                        // The same Project is passed as both old and new, so only the minor
                        // version moves, for example "2.3" to "2.4", with this comment.
                        ProjectController.Update(imageProject, imageProject, userGuid, false, comment);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Gets the Project version published relevant to specified date.
        /// </summary>
        /// <param name="projectGuid"></param>
        /// <param name="publishedBy"></param>
        /// <returns></returns>
        [Obsolete("Use GetVersionByPublishedBy(projectGroupGuid As Guid, projectGuid As Guid, publishedBy As DateTime)")]
        public static string GetVersionByPublishedBy(Guid projectGuid, DateTime publishedBy)
        {
            return DataService.Instance().GetProjectVersionByPublishedBy(DbUtils.Conn(), projectGuid, publishedBy);
        }

        /// <summary>
        /// Gets the Project version published relevant to specified date.
        /// </summary>
        /// <param name="projectGroupGuid"></param>
        /// <param name="projectGuid"></param>
        /// <param name="publishedBy"></param>
        /// <returns></returns>
        public static string GetVersionByPublishedBy(Guid projectGroupGuid, Guid projectGuid, DateTime publishedBy)
        {
            // Same as the obsolete overload, except the project group guid is also passed to the
            // query.
            return DataService.Instance().GetProjectVersionByPublishedBy(DbUtils.Conn(), projectGroupGuid, projectGuid, publishedBy);
        }

        public static DateTime GetVersionModifiedDate(Guid projectGuid, string version)
        {
            return DataService.Instance().GetVersionModifiedDate(DbUtils.Conn(), projectGuid, version);
        }

        public static List<ProjectReference> GetDependencies(Guid projectGuid, string version)
        {
            var dependencies = new List<ProjectReference>();
            using (var dr = DataService.Instance().GetFragmentDependencies(DbUtils.Conn(), projectGuid, version)) {
                while (dr.Read()) {
                    ProjectReference fragment = new ProjectReference();
                    // Fragment_Guid is cast directly to Guid, so the column must hold a guid
                    // value, not text.
                    fragment.ProjectGuid = (Guid)dr["Fragment_Guid"];
                    fragment.Name = dr["Name"].ToString();
                    dependencies.Add(fragment);
                }
            }

            return dependencies;
        }

        public static ProjectCollection GetProjectsUsingFragment(Guid projectGuid)
        {
            var projects = new ProjectCollection();
            // Only name, guid, type and folder are filled, not the full FillProject column set.
            using (DbDataReader dr = DataService.Instance().GetProjectsUsingFragment(DbUtils.Conn(), projectGuid)) {
                while (dr.Read()) {
                    Project project = new Project();
                    project.Name = dr["Name"].ToString();
                    project.ProjectGuid = DbUtils.ToGuid(dr["Template_Guid"]);
                    project.ProjectTypeId = DbUtils.ToInt(dr["Template_Type_Id"]);
                    project.FolderGuid = DbUtils.ToNullableGuid(dr["FolderGuid"]);

                    projects.Add(project);
                }
            }
            return projects;
        }

        /// <summary>
        /// Depth first, skipping any guid already in resultList, which also ends cycles. For A
        /// using B and C, and B using C, the result is [B, C]. Nested levels are queried with a
        /// null version.
        /// </summary>
        public static void GetAllDependencies(Guid projectGuid, string version, ref List<ProjectReference> resultList)
        {
            var dependencies = ProjectController.GetDependencies(projectGuid, version);
            foreach (var result in dependencies) {
                bool alreadyAdded = false;
                foreach (var resultItem in resultList) {
                    if (result.ProjectGuid == resultItem.ProjectGuid) {
                        alreadyAdded = true;
                        break;
                    }
                }
                if (!alreadyAdded) {
                    resultList.Add(result);
                    GetAllDependencies(result.ProjectGuid, null, ref resultList);
                }
            }
        }

        public static bool IsPackage(byte[] importFile)
        {
            // Only the first two bytes are checked, so the array must hold at least two bytes.
            return importFile[0] == 80 && importFile[1] == 75;
        }

        /// <summary>
        /// Reads the project list from a package, or the header of a single XML project. On any
        /// failure it returns one entry with an empty guid and name instead of throwing.
        /// </summary>
        public static List<ProjectDetail> GetProjectNames(byte[] importFile)
        {
            List<ProjectDetail> projectNames = new List<ProjectDetail>();
            try {
                if (IsPackage(importFile)) {
                    projectNames = GetProjectNames(new MemoryStream(importFile));
                } else {
                    var xDoc = LoadImportDocument(new MemoryStream(importFile));

                    projectNames.Add(new ProjectDetail()
                    {
                        SourceProjectGuid = new Guid(xDoc.Root.XPathSelectElement("HeaderInfo/TemplateGuid").Value),
                        Name = xDoc.Root.XPathSelectElement("HeaderInfo/Name").Value
                    });
                }
            }
            catch {
                projectNames.Add(new ProjectDetail()
                {
                    SourceProjectGuid = Guid.Empty,
                    Name = string.Empty
                });
            }

            return projectNames;
        }

        public static List<ProjectDetail> GetProjectNames(MemoryStream archiveStream)
        {
            List<ProjectDetail> projectNames = new List<ProjectDetail>();
            var currentCulture = Thread.CurrentThread.CurrentCulture;
            try {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
                // The package is opened with the thread culture set to en-US, and the caller's
                // culture is restored in finally.
                using (ZipFile archive = new ZipFile(archiveStream)) {
                    var entry = archive.GetEntry("projects.xml");
                    using (Stream s = archive.GetInputStream(entry)) {
                        var xDoc = LoadImportDocument(s);
                        // Every child of the root is read as a project node; Name and Guid are
                        // required, while LastModified and Version are optional.
                        foreach (var n in xDoc.Root.Elements()) {
                            projectNames.Add(new ProjectDetail() { 
                                Name = n.Attribute("Name").Value, 
                                SourceProjectGuid = new Guid(n.Attribute("Guid").Value),
                                ImportModifiedDateUtc = n.Attribute("LastModified") == null ? (DateTime?)null : XmlConvert.ToDateTime(n.Attribute("LastModified").Value, XmlDateTimeSerializationMode.RoundtripKind),
                                Version = n.Attribute("Version") != null ? n.Attribute("Version").Value : null});
                        }
                    }
                }
            }
            catch {
                projectNames.Add(new ProjectDetail() {
                    SourceProjectGuid = Guid.Empty,
                    Name = string.Empty
                });
            }
            finally {
                Thread.CurrentThread.CurrentCulture = currentCulture;
            }


            return projectNames;
        }

        public static Project GetProjectByName(string name, Guid businessUnitGuid, bool publishableOnly = false)
        {
            Project projectInfo = null;

            // publishableOnly is passed straight to the query, and only the first matching row is
            // mapped.
            using (DbDataReader dr = DataService.Instance().GetProjectByName(DbUtils.Conn(), name, businessUnitGuid, publishableOnly))
            {
                if (dr.Read())
                {
                    projectInfo = FillProject(dr);
                }
            }

            return projectInfo;
        }

        public static List<string> GetProjectDSProviderDependency(Guid projectGroupGuid)
        {
            var providers = new List<string>();
            using (DbDataReader dr = DataService.Instance().GetProjectDSProviderDependency(
                    DbUtils.Conn(), projectGroupGuid, DateTime.MaxValue)) {
                while (dr.Read()) {
                    providers.Add(dr["Provider_Name"].ToString());
                }
            }
            return providers;
        }

        /// <summary>
        /// Projects list for user that are publishable.
        /// </summary>
        /// <param name="userGuid">User reference</param>
        /// <returns>List of templates</returns>
        public static ProjectCollection GetPublishableProjects(Guid userGuid)
        {
            // Publishable here means type Content under the "Design" purpose, with no other
            // filter.
            return GetProjects(userGuid, ProjectType.Content, "", false, "");
        }

        public static bool Rename(Project project, string name, byte[] tenantKey)
        {
            // The name is trimmed before comparing, so "Report " and "Report" count as the same
            // and nothing is written.
            name = name.Trim();
            if (project.Name != name) {
                project.Name = name;
                // The project record is renamed first, and the stored definition's HeaderInfo/Name
                // is then rewritten to match. HeaderInfo/Name must exist in the stored definition.
                Update(project);

                //Update design
                var oldXtf = ProjectController.GetProjectDefinition(project.ProjectGuid, tenantKey);
                var xmlDoc = new XmlDocument();
                using (var reader = XmlReader.Create(new StringReader(oldXtf), XmlSettingsHelper.CreateSecureXmlReaderSettings()))
                {
                    xmlDoc.Load(reader);
                }

                //Update the xml in the project definition
                var node = xmlDoc.DocumentElement.SelectSingleNode("HeaderInfo/Name");
                node.InnerText = name.Trim();
                // Re-saves through UpdateProjectDefinition, so the definition is encrypted again
                // when the global option is on.
                ProjectController.UpdateProjectDefinition(project.ProjectGuid, xmlDoc.OuterXml, tenantKey);

                return true;
            }
            return false;
        }

        public static bool ConfirmUniqueName(Guid userGuid, string newName, Guid existingProjectGuid)
        {
            newName = newName.Trim();
            // Only projects the user can see under the "Design" purpose are checked.
            var allProjects = ProjectController.GetProjects(userGuid);
            foreach (Project project in allProjects) {
                // Names compare case-insensitively under the current culture, and the project
                // being renamed is ignored. With "Budget" already taken by another project,
                // "budget" returns false.
                if (string.Equals(project.Name, newName, StringComparison.CurrentCultureIgnoreCase)
                    && project.ProjectGuid != existingProjectGuid) {
                    return false;
                }
            }
            return true;
        }

        public static void UpdateDocumentStyles(Guid projectGuid)
        {
            var binaries = ProjectController.GetBinaries(projectGuid);
            var docBinaries = new List<DocumentBinary>();
            foreach (var binary in binaries)
            {
                // Only binaries in the three Word formats are inspected for custom styles.
                if ((binary.FormatType == TemplateFormatType.WordBinary) ||
                    (binary.FormatType == TemplateFormatType.WordDocx) ||
                    (binary.FormatType == TemplateFormatType.WordDocm))
                {
                    docBinaries.Add(binary);
                }
            }

            var inspector = new Inspector();
            var styles = inspector.GetCustomStylesDetail(docBinaries);
            // Existing styles are removed before the new set is written, so the stored styles
            // always mirror the current binaries.
            RemoveStyles(projectGuid);
            foreach (var style in styles)
            {
                UpdateStyle(projectGuid, style);
            }
        }
        #endregion
        #endregion
    }
}

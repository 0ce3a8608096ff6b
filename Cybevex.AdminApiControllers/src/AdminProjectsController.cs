/*
 * Serves the admin project endpoints. They move sets of projects and everything they depend on
 * between systems as a JSON sync pack, and they also import one project from an uploaded ixpkg,
 * export it, list its history, rename it and delete it. Export starts from the requested project
 * ids and walks definitions, fragments, published entries, workflows and folders. The related ids
 * it finds go into one shared ProjectSyncExportProperties instance, which later Get* methods read
 * and extend, so the order of their calls decides what the pack contains. Import reads the same
 * sections in a fixed order and passes each entry to the matching admin controller's Patch;
 * projects instead go through a rebuilt zip package and ProjectImportHelper.Import. PatchCheck
 * turns a failed per-item result into an HTTP error tagged with the failing array index, and the
 * single-project endpoints share CheckAccess for permission, business-unit, folder and lock
 * checks.
 */
using Cybevex.ApiControllers.Common;
using Cybevex.AdminApiControllers.Models;
using Cybevex.AdminApiControllers.Resources;
using Cybevex.Controller;
using Cybevex.DataObjects;
using Cybevex.ExtensionService;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using ICSharpCode.SharpZipLib.Core;
using ICSharpCode.SharpZipLib.Zip;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Results;
using System.Web.OData.Query;
using System.Xml;
using System.Xml.Linq;

namespace Cybevex.AdminApiControllers {
    /// <summary>
    /// Each public action checks the Design permission, directly or through CheckAccess, and
    /// answers 403 without it before anything is changed or exported.
    /// </summary>
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/admin/projects")]
    public class AdminProjectsController : ApiController {

        /// <summary>
        /// Per-section import mode read from the sync pack options. Always patches every entry.
        /// IfNotExists skips entries whose id already exists. IfNewer is only honoured by
        /// SetProjects, which compares modified dates; the other Set* methods answer 501 for it,
        /// and SetConnectorSettings also answers 501 for IfNotExists.
        /// </summary>
        private enum ImportOption {
            Always,
            IfNotExists,
            IfNewer
        }

        /// <summary>
        /// Holds one ImportOption per sync-pack section. The parameterless constructor sets every
        /// section to Always, and SyncImportPost keeps that when the pack has no options object.
        /// </summary>
        private class ProjectSyncImportProperties {
            public ImportOption ImportProjects;
            public ImportOption ImportDataSources;
            public ImportOption ImportContentItems;
            public ImportOption ImportContentFolders;
            public ImportOption ImportPublishFolders;
            public ImportOption ImportPublishProjects;
            public ImportOption ImportGroups;
            public ImportOption ImportUsers;
            public ImportOption ImportRoles;
            public ImportOption ImportCustomFields;
            public ImportOption ImportConnectorSettings;

            public ProjectSyncImportProperties() {
                ImportProjects = ImportOption.Always;
                ImportDataSources = ImportOption.Always;
                ImportContentItems = ImportOption.Always;
                ImportContentFolders = ImportOption.Always;
                ImportPublishFolders = ImportOption.Always;
                ImportPublishProjects = ImportOption.Always;
                ImportGroups = ImportOption.Always;
                ImportUsers = ImportOption.Always;
                ImportRoles = ImportOption.Always;
                ImportCustomFields = ImportOption.Always;
                ImportConnectorSettings = ImportOption.Always;
            }

            public ProjectSyncImportProperties(ImportOption importProjects, ImportOption importDataSources, ImportOption importContentItems, ImportOption importContentFolders, ImportOption importPublishFolders, ImportOption importPublishProjects, ImportOption importGroups, ImportOption importUsers, ImportOption importRoles, ImportOption importCustomFields, ImportOption importConnectorSettings) {
                this.ImportProjects = importProjects;
                this.ImportDataSources = importDataSources;
                this.ImportContentItems = importContentItems;
                this.ImportContentFolders = importContentFolders;
                this.ImportPublishFolders = importPublishFolders;
                this.ImportPublishProjects = importPublishProjects;
                this.ImportGroups = importGroups;
                this.ImportUsers = importUsers;
                this.ImportRoles = importRoles;
                this.ImportCustomFields = importCustomFields;
                this.ImportConnectorSettings = importConnectorSettings;
            }
        }

        /// <summary>
        /// Accumulator for one export run. The Include flags decide which sections CreateSyncPack
        /// writes. The Guid lists start empty and grow as Post, GetPublish, GetProjectRecursive and
        /// the later Get* methods discover dependencies. Every insertion in this controller checks
        /// Contains first, so each list holds an id at most once.
        /// </summary>
        private class ProjectSyncExportProperties {
            public bool IncludeProjects;
            public bool IncludeDataSources;
            public bool IncludeContentItems;
            public bool IncludeContentFolders;
            public bool IncludePublishFolders;
            public bool IncludePublishProjects;
            public bool IncludeGroups;
            public bool IncludeUsers;
            public bool IncludeRoles;
            public bool IncludeCustomFields;
            public bool IncludeConnectorSettings;
            /// <summary>
            /// Project ids to export: the request's ids in request order, plus layout projects
            /// appended by GetPublish. CreateSyncPack iterates this list only after GetPublish has
            /// run.
            /// </summary>
            public List<Guid> RequestProjects = new List<Guid>();
            /// <summary>
            /// Ids already entered by GetProjectRecursive. This guard stops a fragment shared by
            /// several projects from being exported twice, and stops a chain of fragments that
            /// refer back to each other from recursing without end.
            /// </summary>
            public List<Guid> ProcessedProjects = new List<Guid>();
            public List<Guid> DataSources = new List<Guid>();
            /// <summary>
            /// Data object ids named by datasource questions. GetDataObjects keeps only objects
            /// that belong to a listed data source and whose id is also here.
            /// </summary>
            public List<Guid> DataObjects = new List<Guid>();
            public List<Guid> ContentFolders = new List<Guid>();
            /// <summary>
            /// Content item ids taken from content library questions and their answers.
            /// GetContentLibraryItems turns them into exported items and adds their folders.
            /// </summary>
            public List<Guid> ContentLibraryItems = new List<Guid>();
            public List<Guid> Roles = new List<Guid>();
            public List<Guid> Groups = new List<Guid>();
            public List<Guid> Users = new List<Guid>();
            public List<Guid> CustomFields = new List<Guid>();
            public List<Guid> ConnectorSettings = new List<Guid>();

            /// <summary>
            /// Used when the export request has no options object, so every section is included.
            /// </summary>
            public ProjectSyncExportProperties() {
                IncludeProjects = true;
                IncludeDataSources = true;
                IncludeContentItems = true;
                IncludeContentFolders = true;
                IncludePublishFolders = true;
                IncludePublishProjects = true;
                IncludeGroups = true;
                IncludeUsers = true;
                IncludeRoles = true;
                IncludeCustomFields = true;
                IncludeConnectorSettings = true;
            }

            /// <summary>
            /// SyncExport Post passes true for every option key the request leaves out.
            /// </summary>
            public ProjectSyncExportProperties(bool includeProjects,
                bool includeProjectFragments,
                bool includeDataSources,
                bool includeContentItems,
                bool includeContentFolders,
                bool includePublishFolders,
                bool includePublishProjects,
                bool includeGroups,
                bool includeUsers,
                bool includeRoles,
                bool includeCustomFields,
                bool includeConnectorSettings) {
                IncludeProjects = includeProjects;
                IncludeDataSources = includeDataSources;
                IncludeContentItems = includeContentItems;
                IncludeContentFolders = includeContentFolders;
                IncludePublishFolders = includePublishFolders;
                IncludePublishProjects = includePublishProjects;
                IncludeGroups = includeGroups;
                IncludeUsers = includeUsers;
                IncludeRoles = includeRoles;
                IncludeCustomFields = includeCustomFields;
                IncludeConnectorSettings = includeConnectorSettings;
            }
        }

        /// <summary>
        /// Applies a sync pack of the shape CreateSyncPack produces. Sections are applied in a
        /// fixed order so that a later section can find what an earlier one created. For example, a
        /// project's folderName is looked up at import time, so contentFolders is applied first.
        /// Any section may be absent. A failing entry throws out of this method, so the completion
        /// audit event is written only when every present section has finished.
        /// </summary>
        [Route("sync/import", Name = "ProjectSyncImport")]
        public async Task<IHttpActionResult> SyncImportPost([FromBody] JObject syncPack) {
            if (!UserSettings.HasAccess(Permissions.Design)) {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            await AuditController.LogEvent(UserSettings.UserGuid, "ProjectSyncImportStart", string.Empty, this.Request.GetClientIpAddress());
            ProjectSyncImportProperties projectImportProperties = new ProjectSyncImportProperties();
            // Without an options object every section imports as Always. With one, a missing key
            // still means Always, but an unrecognised value is a 400 from GetImportOption.
            var options = syncPack["options"];
            if (options != null) {
                projectImportProperties = new ProjectSyncImportProperties(
                   GetImportOption(options, "projects"),
                   GetImportOption(options, "dataSources"),
                   GetImportOption(options, "contentItems"),
                   GetImportOption(options, "contentFolders"),
                   GetImportOption(options, "publishFolders"),
                   GetImportOption(options, "publishProjects"),
                   GetImportOption(options, "groups"),
                   GetImportOption(options, "users"),
                   GetImportOption(options, "roles"),
                   GetImportOption(options, "customFields"),
                   GetImportOption(options, "connectorSettings")
               );
            }

            // Collects, per section, the ids that were actually handed on (skipped entries are
            // left out). It is written only into the completion audit event; the response itself
            // is a bare 200.
            JObject processed = new JObject();

            // Custom field ids are strings that may be a Guid or an integer, so SetCustomFields
            // returns strings rather than Guids.
            var customFields = syncPack["customFields"];
            if (customFields != null) {
                processed.Add("customFields", new JArray(SetCustomFields((JArray)customFields, projectImportProperties.ImportCustomFields)));
            }

            var roles = syncPack["roles"];
            if (roles != null) {
                processed.Add("roles", new JArray(SetRoles((JArray)roles, projectImportProperties.ImportRoles)));
            }

            var groups = syncPack["groups"];
            if (groups != null) {
                processed.Add("groups", new JArray(SetGroups((JArray)groups, projectImportProperties.ImportGroups)));
            }

            var users = syncPack["users"];
            if (users != null) {
                processed.Add("users", new JArray(SetUsers((JArray)users, projectImportProperties.ImportUsers)));
            }

            var publishFolders = syncPack["publishFolders"];
            if (publishFolders != null) {
                processed.Add("publishFolders", new JArray(await SetPublishFoldersAsync((JArray)publishFolders, projectImportProperties.ImportPublishFolders)));
            }

            var contentFolders = syncPack["contentFolders"];
            if (contentFolders != null) {
                processed.Add("contentFolders", new JArray(await SetContentFolders((JArray)contentFolders, projectImportProperties.ImportContentFolders)));
            }

            var contentLibraryItems = syncPack["contentLibraryItems"];
            if (contentLibraryItems != null) {
                processed.Add("contentLibraryItems", new JArray(SetContentLibraryItems((JArray)contentLibraryItems, projectImportProperties.ImportContentItems)));
            }

            var dataSources = syncPack["dataSources"];
            if (dataSources != null) {
                // Data sources are applied before data objects, because each data object entry is
                // patched under the dataSourceId it carries.
                processed.Add("dataSources", new JArray(SetDataSources((JArray)dataSources, projectImportProperties.ImportDataSources)));
            }

            var dataObjects = syncPack["dataObjects"];
            if (dataObjects != null) {
                // Data objects have no option of their own and reuse the dataSources import
                // option.
                processed.Add("dataObjects", new JArray(SetDataObjects((JArray)dataObjects, projectImportProperties.ImportDataSources)));
            }

            var connectorSettings = syncPack["connectorSettings"];
            if (connectorSettings != null) {
                processed.Add("connectorSettings", new JArray(SetConnectorSettings((JArray)connectorSettings, projectImportProperties.ImportConnectorSettings)));
            }

            var projects = syncPack["projects"];
            if (projects != null) {
                // SetProjects resolves each project's folderName against existing content folders,
                // which the contentFolders section above may just have created.
                processed.Add("projects", new JArray(SetProjects((JArray)projects, projectImportProperties.ImportProjects)));
            }


            var publishedProjects = syncPack["publishedProjects"];
            if (publishedProjects != null) {
                // Published projects are applied last, after the projects they publish have been
                // imported.
                processed.Add("publishedProjects", new JArray(SetPublishedProjects((JArray)publishedProjects, projectImportProperties.ImportPublishProjects)));
            }

            await AuditController.LogEvent(UserSettings.UserGuid, "ProjectSyncImportComplete", processed.ToString(), this.Request.GetClientIpAddress());

            return StatusCode(HttpStatusCode.OK);
        }

        /// <summary>
        /// Reads one option by key. A missing key yields Always. Otherwise the text goes through
        /// Enum.TryParse, which is case-sensitive in this overload. So "IfNewer" parses, "ifnewer"
        /// is rejected with a 400 naming the key, and a numeric string such as "1" is accepted as
        /// the member with that value (IfNotExists).
        /// </summary>
        private ImportOption GetImportOption(JToken options, string property) {
            var value = options[property];
            if (value == null) {
                return ImportOption.Always;
            }
            ImportOption result;
            if (!Enum.TryParse((string)value, out result)) {
                throw ErrorHelper.CreateBadArgumentException(this, "Invalid Import Option Enum", property);
            }
            return result;
        }

        /// <summary>
        /// Imports each project entry by rebuilding an import package in memory and calling
        /// ProjectImportHelper.Import once per project. It returns the source ids of the projects
        /// passed to the importer. Entries run in array order, which in an exported pack puts each
        /// parent before its fragments. The thread culture is set to en-US for the whole loop and
        /// restored in finally, so DateTime.Parse on modifiedUtc gives the same result on any
        /// server locale.
        /// </summary>
        private List<Guid> SetProjects(JArray projects, ImportOption importOption) {
            List<Guid> processedProjects = new List<Guid>();
            var currentCulture = System.Threading.Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            var xmlWriterSettings = new XmlWriterSettings();
            xmlWriterSettings.Indent = true;
            xmlWriterSettings.Encoding = Encoding.UTF8;
            xmlWriterSettings.OmitXmlDeclaration = true;
            // Scratch buffer reused to copy template bytes into the zip and to copy the finished
            // zip into fs.
            byte[] buffer = new byte[1025];

            try {
                for (int i = 0; i < projects.Count; i++) {
                    JToken project = projects[i];
                    ImportSettings.ProjectDetail projectDetail = new ImportSettings.ProjectDetail();
                    // modifiedUtc, metadata.type, id and definition must be present and parseable.
                    // A missing or malformed value throws here and stops the whole import, not
                    // just this entry. metadata.type must be a ProjectType member name, as
                    // GetProjectRecursive writes it from wizard.TypeId.
                    projectDetail.ImportModifiedDateUtc = DateTime.Parse((string)project["modifiedUtc"]);
                    projectDetail.Name = (string)project["name"];
                    projectDetail.OverwriteProjectName = true;
                    projectDetail.ProjectTypeId = (int)Enum.Parse(typeof(ProjectType), (string)project["metadata"]["type"]);
                    projectDetail.SourceProjectGuid = Guid.Parse((string)project["id"]);
                    projectDetail.Version = (string)project["version"];

                    //always overwrite if not exist
                    if (importOption == ImportOption.IfNotExists || importOption == ImportOption.IfNewer) {
                        var existingProject = ProjectController.GetProject(projectDetail.SourceProjectGuid);
                        if (existingProject != null) {
                            if (importOption == ImportOption.IfNotExists) {
                                continue;
                            }
                            if (importOption == ImportOption.IfNewer) {
                                if (existingProject.ModifiedDateUtc > projectDetail.ImportModifiedDateUtc) {
                                    continue;
                                }
                            }
                        }
                    }

                    // Holds the rebuilt package. It is still readable after the zip stream is
                    // disposed, because IsStreamOwner is cleared below.
                    MemoryStream outputMemStream = new MemoryStream();

                    XDocument xtf;
                    // The definition string is parsed into an XDocument and written back out with
                    // the indented, UTF-8, declaration-free writer settings. DTDs are processed,
                    // but no XmlResolver is set, so external references are not fetched.
                    var xmlReaderSettings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Parse, XmlResolver = null, IgnoreWhitespace = true };
                    using (var definitionReader = new StringReader((string)project["definition"]))
                    using (var xmlReader = XmlReader.Create(definitionReader, xmlReaderSettings)) {
                        xtf = XDocument.Load(xmlReader);
                    }

                    // Package layout passed to the importer: "<guid>.xml" holds the definition,
                    // "projects.xml" lists this one project, and each document gets its own
                    // "Templates/<guid>/<documentId><extension>" entry.
                    using (ZipOutputStream zipOut = new ZipOutputStream(outputMemStream)) {
                        ZipEntry newEntryXTF = new ZipEntry(projectDetail.SourceProjectGuid.ToString() + ".xml");
                        zipOut.PutNextEntry(newEntryXTF);
                        using (XmlWriter xtfWriter = XmlWriter.Create(zipOut, xmlWriterSettings)) {
                            xtf.WriteTo(xtfWriter);
                        }

                        // The manifest has a single Project element carrying Guid, the pack's
                        // name, the numeric type id, the round-trip modified date and the version.
                        XElement projectGuids = new XElement("Projects");
                        XElement projectGuid = new XElement("Project");
                        projectGuid.Add(new XAttribute("Guid", projectDetail.SourceProjectGuid.ToString()));
                        projectGuid.Add(new XAttribute("Name", projectDetail.Name));
                        projectGuid.Add(new XAttribute("Type", projectDetail.ProjectTypeId));
                        projectGuid.Add(new XAttribute("LastModified", projectDetail.ImportModifiedDateUtc.Value.ToString("o"))); // ISO 8601 DateTime Format
                        projectGuid.Add(new XAttribute("Version", projectDetail.Version));
                        projectGuids.Add(projectGuid);

                        XDocument settings = new XDocument();
                        settings.Add(projectGuids);
                        ZipEntry newEntryProjects = new ZipEntry("projects.xml");
                        zipOut.PutNextEntry(newEntryProjects);
                        using (XmlWriter settingsWriter = XmlWriter.Create(zipOut, xmlWriterSettings)) {
                            settings.WriteTo(settingsWriter);
                        }

                        if (project["documents"] != null) {
                            // formatType must name a TemplateFormatType member; it picks the file
                            // extension through FormatType.GetExtension. The base64 text is
                            // decoded and copied straight into the entry.
                            foreach (JObject document in (JArray)project["documents"]) {
                                TemplateFormatType formatType = (TemplateFormatType)Enum.Parse(typeof(TemplateFormatType), (string)document["formatType"]);
                                ZipEntry newEntryTemplate = new ZipEntry("Templates/" + projectDetail.SourceProjectGuid.ToString()
                                    + "/" + (string)document["id"] + FormatType.GetExtension(formatType));
                                zipOut.PutNextEntry(newEntryTemplate);
                                using (MemoryStream inputMemStream = new MemoryStream(Convert.FromBase64String((string)document["base64"]))) {
                                    StreamUtils.Copy(inputMemStream, zipOut, buffer);
                                }
                            }
                        }
                        // Clearing IsStreamOwner first means disposing zipOut does not close
                        // outputMemStream, which is read back below. Finish writes the zip's
                        // closing directory before the block ends.
                        zipOut.IsStreamOwner = false;
                        zipOut.Finish();
                    }

                    // Rewinds the package so the copy loop below reads it from the first byte.
                    outputMemStream.Position = 0;

                    Guid? folderGuid = null;
                    var overwriteFolder = false;
                    // There are three cases. If the key is absent, OverwriteFolderGuid stays
                    // false. If it is an empty string, OverwriteFolderGuid is set with a null
                    // FolderGuid. If it holds a name, that name must match a content folder for
                    // this business unit and user, or the import stops with a 400 naming
                    // projects[i].folderName.
                    var folderName = project["folderName"];
                    if (folderName != null) {
                        overwriteFolder = true;
                        if (!string.IsNullOrEmpty((string)folderName)) {
                            var folder = ContentFolderController.GetContentFolderByName((string)folderName, UserSettings.BusinessUnit, UserSettings.UserGuid);
                            // An unmatched name shows up as an empty FolderGuid on the returned
                            // folder, not as a missing object.
                            if (folder.FolderGuid == Guid.Empty) {
                                throw ErrorHelper.CreateBadArgumentException(this, "Invalid Folder Name '" + folderName + "'", "projects[" + i + "].folderName");
                            }
                            folderGuid = folder.FolderGuid;
                        }
                    }
                    // Asks the importer to overwrite the project and use the pack's name, but not
                    // to overwrite content items. This project's detail is the only entry in
                    // ProjectNames.
                    var importSettings = new ImportSettings {
                        BusinessUnit = UserSettings.BusinessUnit,
                        FolderGuid = folderGuid,
                        OverwriteContentItems = false,
                        OverwriteProject = true,
                        OverwriteProjectNames = true,
                        ProjectNames = new List<ImportSettings.ProjectDetail>(new[] { projectDetail }),
                        TenantKey = UserSettings.TenantKey,
                        UserGuid = UserSettings.UserGuid,
                        OverwriteFolderGuid = overwriteFolder
                    };

                    // Copies the package into a new MemoryStream and takes its bytes, because
                    // Import takes a byte array rather than a stream.
                    using (MemoryStream fs = new MemoryStream()) {
                        int read;
                        while ((read = outputMemStream.Read(buffer, 0, buffer.Length)) > 0) {
                            fs.Write(buffer, 0, read);
                        }
                        byte[] fileContents = fs.ToArray();

                        // Each audit record the importer reports is logged under the calling
                        // user's username and the client IP.
                        ProjectImportHelper.Import(importSettings, fileContents, new Action<AuditLog>(
                            (AuditLog auditLog) =>
                            {
                                AuditController.LogEvent(UserSettings.UserGuid, UserController.GetUser(UserSettings.UserGuid).Username, auditLog.Message, auditLog.ExtraDetails, this.Request.GetClientIpAddress());
                            }),
                            Strings.ImportedVersion);
                    }

                    // The id is recorded once Import returns, so it appears in the completion
                    // audit event of SyncImportPost.
                    processedProjects.Add(projectDetail.SourceProjectGuid);
                }
            }
            finally {
                // Restores the caller's culture even when an entry throws partway through the
                // loop.
                Thread.CurrentThread.CurrentCulture = currentCulture;
            }

            return processedProjects;
        }

        /// <summary>
        /// Pattern shared by the Set* helpers below. A sibling admin controller is given this
        /// request's RequestContext and Request, so its Patch runs within the same request. Each
        /// array entry is passed whole, keyed by its id. PatchCheck turns a failed result into an
        /// exception targeting "dataSources[i]". Entries are handled in order, and the first
        /// failure ends the whole import.
        /// </summary>
        private List<Guid> SetDataSources(JArray dataSources, ImportOption importOption) {
            AdminDataSourcesController adminDataSourcesController = new AdminDataSourcesController();
            adminDataSourcesController.RequestContext = this.RequestContext;
            adminDataSourcesController.Request = this.Request;
            List<Guid> processedEntity = new List<Guid>();

            for (int i = 0; i < dataSources.Count; i++) {
                Guid id = (Guid)dataSources[i]["id"];

                if (importOption == ImportOption.IfNotExists) {
                    if (DataServiceController.GetDataService(id, UserSettings.TenantKey) != null) {
                        continue;
                    }
                }
                else if (importOption == ImportOption.IfNewer) {
                    // ImportOptionException always throws, so with IfNewer no entry reaches Patch
                    // and the client receives a 501.
                    ImportOptionException(ImportOption.IfNewer, "dataSource");
                }

                IHttpActionResult httpActionResult = adminDataSourcesController.Patch(id, (JObject)dataSources[i]);
                PatchCheck(httpActionResult, "dataSources", i);
                processedEntity.Add(id);
            }
            return processedEntity;
        }

        /// <summary>
        /// Data objects are patched under the owning data source read from each entry's
        /// dataSourceId. SyncImportPost applies the dataSources section before this one.
        /// </summary>
        private List<Guid> SetDataObjects(JArray dataObjects, ImportOption importOption) {
            AdminDataObjectsController adminDataObjectsController = new AdminDataObjectsController();
            adminDataObjectsController.RequestContext = this.RequestContext;
            adminDataObjectsController.Request = this.Request;
            List<Guid> processedEntity = new List<Guid>();

            for (int i = 0; i < dataObjects.Count; i++) {
                Guid id = (Guid)dataObjects[i]["id"];

                if (importOption == ImportOption.IfNotExists) {
                    if (DataObjectController.GetDataObject(id) != null) {
                        continue;
                    }
                }
                else if (importOption == ImportOption.IfNewer) {
                    ImportOptionException(ImportOption.IfNewer, "dataObject");
                }

                IHttpActionResult httpActionResult = adminDataObjectsController.Patch((Guid)dataObjects[i]["dataSourceId"], id, (JObject)dataObjects[i]);
                PatchCheck(httpActionResult, "dataObjects", i);
                processedEntity.Add(id);
            }
            return processedEntity;
        }

        /// <summary>
        /// With IfNotExists, an item is skipped when ContentItemController already returns an item
        /// for its id.
        /// </summary>
        private List<Guid> SetContentLibraryItems(JArray contentLibraryItems, ImportOption importOption) {
            AdminContentLibraryController adminContentLibraryController = new AdminContentLibraryController();
            adminContentLibraryController.RequestContext = this.RequestContext;
            adminContentLibraryController.Request = this.Request;
            List<Guid> processedEntity = new List<Guid>();

            for (int i = 0; i < contentLibraryItems.Count; i++) {
                Guid id = (Guid)contentLibraryItems[i]["id"];

                if (importOption == ImportOption.IfNotExists) {
                    if (ContentItemController.GetContentItem(id) != null) {
                        continue;
                    }
                }
                else if (importOption == ImportOption.IfNewer) {
                    ImportOptionException(ImportOption.IfNewer, "contentLibraryItem");
                }

                IHttpActionResult httpActionResult = adminContentLibraryController.Patch(id, (JObject)contentLibraryItems[i]);
                PatchCheck(httpActionResult, "contentLibraryItems", i);
                processedEntity.Add(id);
            }
            return processedEntity;
        }

        /// <summary>
        /// Async because the folders controller's Patch is awaited. Entries are applied in array
        /// order, and GetContentFolders exports folders parent-first, so for an exported pack each
        /// parent is patched before its children.
        /// </summary>
        private async Task<List<Guid>> SetContentFolders(JArray contentFolders, ImportOption importOption) {
            AdminContentFoldersController adminContentFoldersController = new AdminContentFoldersController();
            adminContentFoldersController.RequestContext = this.RequestContext;
            adminContentFoldersController.Request = this.Request;
            List<Guid> processed = new List<Guid>();

            for (int i = 0; i < contentFolders.Count; i++) {
                Guid id = (Guid)contentFolders[i]["id"];

                if (importOption == ImportOption.IfNotExists) {
                    if (ContentFolderController.GetContentFolder(id, UserSettings.UserGuid) != null) {
                        continue;
                    }
                }
                else if (importOption == ImportOption.IfNewer) {
                    ImportOptionException(ImportOption.IfNewer, "contentFolder");
                }

                IHttpActionResult httpActionResult = await adminContentFoldersController.Patch(id, (JObject)contentFolders[i]);
                PatchCheck(httpActionResult, "contentFolders", i);
                processed.Add(id);
            }
            return processed;
        }

        /// <summary>
        /// With IfNotExists, the existence check goes through
        /// ProjectGroupController.GetProjectGroup for the published project's id.
        /// </summary>
        private List<Guid> SetPublishedProjects(JArray publishedProjects, ImportOption importOption) {
            AdminPublishedProjectsController adminPublishedProjectsController = new AdminPublishedProjectsController();
            adminPublishedProjectsController.RequestContext = this.RequestContext;
            adminPublishedProjectsController.Request = this.Request;
            List<Guid> processedEntity = new List<Guid>();

            for (int i = 0; i < publishedProjects.Count; i++) {
                Guid id = (Guid)publishedProjects[i]["id"];

                if (importOption == ImportOption.IfNotExists) {
                    if (ProjectGroupController.GetProjectGroup(id, false, null) != null) {
                        continue;
                    }
                }
                else if (importOption == ImportOption.IfNewer) {
                    ImportOptionException(ImportOption.IfNewer, "publishedProject");
                }

                IHttpActionResult httpActionResult = adminPublishedProjectsController.Patch(id, (JObject)publishedProjects[i]);
                PatchCheck(httpActionResult, "publishedProjects", i);
                processedEntity.Add(id);
            }
            return processedEntity;
        }

        /// <summary>
        /// For IfNotExists, the business unit's full folder list is fetched once before the loop
        /// rather than once per entry. For the other options it stays null, and the Contains call
        /// that uses it sits only in the IfNotExists branch.
        /// </summary>
        private async Task<List<Guid>> SetPublishFoldersAsync(JArray publishFolders, ImportOption importOption) {
            AdminPublishFoldersController adminPublishFoldersController = new AdminPublishFoldersController();
            adminPublishFoldersController.RequestContext = this.RequestContext;
            adminPublishFoldersController.Request = this.Request;
            var allPublishFolders = importOption == ImportOption.IfNotExists ? FolderController.GetFolders(UserSettings.BusinessUnit) : null;
            List<Guid> processed = new List<Guid>();

            for (int i = 0; i < publishFolders.Count; i++) {
                Guid id = (Guid)publishFolders[i]["id"];

                if (importOption == ImportOption.IfNotExists) {
                    if (allPublishFolders.Contains(id)) {
                        continue;
                    }
                }
                else if (importOption == ImportOption.IfNewer) {
                    ImportOptionException(ImportOption.IfNewer, "publishFolder");
                }

                IHttpActionResult httpActionResult = await adminPublishFoldersController.Patch(id, (JObject)publishFolders[i]);
                PatchCheck(httpActionResult, "publishFolders", i);
                processed.Add(id);
            }
            return processed;
        }

        /// <summary>
        /// With IfNotExists, a user is skipped when UserController already returns a user for the
        /// id.
        /// </summary>
        private List<Guid> SetUsers(JArray users, ImportOption importOption) {
            AdminUsersController adminUsersController = new AdminUsersController();
            adminUsersController.RequestContext = this.RequestContext;
            adminUsersController.Request = this.Request;
            List<Guid> processedEntity = new List<Guid>();

            for (int i = 0; i < users.Count; i++) {
                Guid id = (Guid)users[i]["id"];

                if (importOption == ImportOption.IfNotExists) {
                    if (UserController.GetUser(id) != null) {
                        continue;
                    }
                }
                else if (importOption == ImportOption.IfNewer) {
                    ImportOptionException(ImportOption.IfNewer, "user");
                }

                IHttpActionResult httpActionResult = adminUsersController.Patch(id, (JObject)users[i]);
                PatchCheck(httpActionResult, "users", i);
                processedEntity.Add(id);
            }
            return processedEntity;
        }

        /// <summary>
        /// Imports groups in array order through the groups controller's Patch.
        /// </summary>
        private List<Guid> SetGroups(JArray groups, ImportOption importOption) {
            AdminGroupsController adminGroupsController = new AdminGroupsController();
            adminGroupsController.RequestContext = this.RequestContext;
            adminGroupsController.Request = this.Request;
            List<Guid> processedEntity = new List<Guid>();

            for (int i = 0; i < groups.Count; i++) {
                Guid id = (Guid)groups[i]["id"];

                //skip system groups
                if ((bool)groups[i]["system"]) {
                    continue;
                }

                if (importOption == ImportOption.IfNotExists) {
                    if (GroupController.GetGroup(id) != null) {
                        continue;
                    }
                }
                else if (importOption == ImportOption.IfNewer) {
                    ImportOptionException(ImportOption.IfNewer, "group");
                }

                IHttpActionResult httpActionResult = adminGroupsController.Patch(id, (JObject)groups[i]);
                PatchCheck(httpActionResult, "groups", i);
                processedEntity.Add(id);
            }
            return processedEntity;
        }

        /// <summary>
        /// Ids are strings that cover two stores. Under IfNotExists, a Guid id is checked as a
        /// response metadata field; anything else is parsed as an integer custom-field id within
        /// the business unit, and a value that is neither throws FormatException from int.Parse.
        /// The original id string is passed to Patch unchanged.
        /// </summary>
        private List<string> SetCustomFields(JArray customFields, ImportOption importOption) {
            AdminCustomFieldsController adminCustomFieldsController = new AdminCustomFieldsController();
            adminCustomFieldsController.RequestContext = this.RequestContext;
            adminCustomFieldsController.Request = this.Request;
            List<string> processedEntity = new List<string>();

            for (int i = 0; i < customFields.Count; i++) {
                string id = (string)customFields[i]["id"];

                if (importOption == ImportOption.IfNotExists) {
                    Guid metadataId;
                    if (Guid.TryParse(id, out metadataId)) {
                        if (ResponseMetadataController.GetResponseMetadataField(metadataId) != null) {
                            continue;
                        }
                    }
                    else if (CustomFieldController.GetCustomField(int.Parse(id), UserSettings.BusinessUnit) != null) {
                        continue;
                    }
                }
                else if (importOption == ImportOption.IfNewer) {
                    ImportOptionException(ImportOption.IfNewer, "customField");
                }

                IHttpActionResult httpActionResult = adminCustomFieldsController.Patch(id, (JObject)customFields[i]);
                PatchCheck(httpActionResult, "customFields", i);
                processedEntity.Add(id);
            }
            return processedEntity;
        }

        /// <summary>
        /// With IfNotExists, a role is skipped when RoleController already returns a role for the
        /// id.
        /// </summary>
        private List<Guid> SetRoles(JArray roles, ImportOption importOption) {
            AdminRolesController adminRolesController = new AdminRolesController();
            adminRolesController.RequestContext = this.RequestContext;
            adminRolesController.Request = this.Request;
            List<Guid> processedEntity = new List<Guid>();

            for (int i = 0; i < roles.Count; i++) {
                Guid id = (Guid)roles[i]["id"];

                if (importOption == ImportOption.IfNotExists) {
                    if (RoleController.GetRole(id) != null) {
                        continue;
                    }
                }
                else if (importOption == ImportOption.IfNewer) {
                    ImportOptionException(ImportOption.IfNewer, "role");
                }

                IHttpActionResult httpActionResult = adminRolesController.Patch(id, (JObject)roles[i]);
                PatchCheck(httpActionResult, "roles", i);
                processedEntity.Add(id);
            }
            return processedEntity;
        }

        /// <summary>
        /// Only Always is accepted. For a non-empty section, both other options answer 501 on the
        /// first entry, before anything is patched.
        /// </summary>
        private List<Guid> SetConnectorSettings(JArray connectorSettingsTypeElements, ImportOption importOption) {
            AdminConnectorSettingsController adminConnectorSettingsController = new AdminConnectorSettingsController();
            adminConnectorSettingsController.RequestContext = this.RequestContext;
            adminConnectorSettingsController.Request = this.Request;
            List<Guid> processed = new List<Guid>();

            for (int i = 0; i < connectorSettingsTypeElements.Count; i++) {
                Guid id = (Guid)connectorSettingsTypeElements[i]["id"];

                if (importOption == ImportOption.IfNotExists) {
                    ImportOptionException(ImportOption.IfNotExists, "connectorSetting");
                }
                else if (importOption == ImportOption.IfNewer) {
                    ImportOptionException(ImportOption.IfNewer, "connectorSetting");
                }

                IHttpActionResult httpActionResult = adminConnectorSettingsController.Patch(id, (JObject)connectorSettingsTypeElements[i]);
                PatchCheck(httpActionResult, "connectorSettings", i);
                processed.Add(id);
            }
            return processed;
        }

        /// <summary>
        /// Always throws a 501 whose JSON body, built by ErrorHelper.Create, names the option and
        /// the entity, e.g. "IfNewer not implemented for role.".
        /// </summary>
        private void ImportOptionException(ImportOption importOption, string entity) {
            throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotImplemented) {
                Content = new StringContent(ErrorHelper.Create("NotImplemented", importOption.ToString() + " not implemented for " + entity + ".", null).ToString(), Encoding.UTF8, "application/json")
            });
        }

        /// <summary>
        /// Turns a failed controller result into an HttpResponseException that the Set* callers and
        /// SyncImportPost let through, so the client gets that status. A StatusCodeResult outside
        /// 200–299 gets a new body holding only target. A failed ResponseMessageResult keeps its
        /// JSON body with the target prefixed: an error targeting "email" from users[2] becomes
        /// "users[2].email", and one with no target becomes "users[2]". Any other result type
        /// passes unchecked.
        /// </summary>
        private void PatchCheck(IHttpActionResult httpActionResult, string entity, int index) {
            var targetName = entity + "[" + index + "]";

            if (httpActionResult as StatusCodeResult != null) {
                var httpResult = httpActionResult as StatusCodeResult;
                var statusCodeResult = (int)httpResult.StatusCode;
                if (statusCodeResult < 200 || statusCodeResult > 299) {
                    JObject jResultBody = new JObject { { "target", targetName } };
                    throw new HttpResponseException(new HttpResponseMessage(httpResult.StatusCode) {
                        Content = new StringContent(jResultBody.ToString(), Encoding.UTF8, "application/json")
                    });
                }
            }
            else if (httpActionResult as ResponseMessageResult != null) {
                var httpResult = httpActionResult as ResponseMessageResult;
                if (!httpResult.Response.IsSuccessStatusCode) {
                    // The cast requires the content to be StringContent, and the parse requires a
                    // JSON object. The body is read synchronously through .Result.
                    JObject jResultBody = JObject.Parse(((StringContent)httpResult.Response.Content).ReadAsStringAsync().Result);
                    JToken target = jResultBody["target"];
                    if (target == null) {
                        jResultBody.Add("target", targetName);
                    }
                    else {
                        jResultBody["target"] = targetName + '.' + (string)target;
                    }
                    throw new HttpResponseException(new HttpResponseMessage(httpResult.Response.StatusCode) {
                        Content = new StringContent(jResultBody.ToString(), Encoding.UTF8, "application/json")
                    });
                }
            }
        }
   
        /// <summary>
        /// Returns a sync pack for the requested projects. Each option key defaults to true, so
        /// {"options":{"users":false}} drops only the users section. A missing or empty projects
        /// array, or an entry whose id is absent or not a Guid, is a 400 raised before any project
        /// data is read. Duplicate ids are dropped while keeping the request order.
        /// </summary>
        [Route("sync/export", Name = "ProjectSyncExport")]
        public async Task<JObject> Post([FromBody] JObject syncList) {
            if (!UserSettings.HasAccess(Permissions.Design)) {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            //Set options
            ProjectSyncExportProperties projectSyncExportProperties;
            JToken options = syncList["options"];
            if (options == null) {
                projectSyncExportProperties = new ProjectSyncExportProperties();
            }
            else {
                projectSyncExportProperties = new ProjectSyncExportProperties(
                  options["projects"] == null || (bool)options["projects"],
                  options["projectFragments"] == null || (bool)options["projectFragments"],
                  options["dataSources"] == null || (bool)options["dataSources"],
                  options["contentItems"] == null || (bool)options["contentItems"],
                  options["contentFolders"] == null || (bool)options["contentFolders"],
                  options["publishFolders"] == null || (bool)options["publishFolders"],
                  options["publishProjects"] == null || (bool)options["publishProjects"],
                  options["groups"] == null || (bool)options["groups"],
                  options["users"] == null || (bool)options["users"],
                  options["roles"] == null || (bool)options["roles"],
                  options["customFields"] == null || (bool)options["customFields"],
                  options["connectorSettings"] == null || (bool)options["connectorSettings"]
              );
            }

            JToken projectsArray = syncList["projects"];
            // Count() here is the number of child tokens, so an empty array and an empty object
            // are both rejected.
            if (projectsArray == null || projectsArray.Count() == 0) {
                throw ErrorHelper.CreateBadArgumentException(this, "Null or Empty", "projects");
            }
            foreach (JToken projectNode in projectsArray) {
                JToken projectGuidJToken = projectNode["id"];
                if (projectGuidJToken == null) {
                    throw ErrorHelper.CreateBadArgumentException(this, "Null Value", "id");
                }
                Guid projectGuid;
                if (!Guid.TryParse((string)projectGuidJToken, out projectGuid)) {
                    throw ErrorHelper.CreateBadArgumentException(this, "Invalid Value, Unable to parse Guid", "id");
                }
                if (!projectSyncExportProperties.RequestProjects.Contains(projectGuid)) {
                    projectSyncExportProperties.RequestProjects.Add(projectGuid);
                }
            }

            // The audit detail records the whole request body, options included.
            await AuditController.LogEvent(UserSettings.UserGuid, "ProjectSyncExport", "Projects : " + syncList.ToString() + "", this.Request.GetClientIpAddress());

            return await CreateSyncPack(projectSyncExportProperties);
        }

        /// <summary>
        /// Builds the pack in the order in which dependencies are discovered. GetPublish runs first
        /// because it can add layout projects to RequestProjects, and groups. The project walk then
        /// collects folders, data sources, content items, users, groups and custom fields. Content
        /// items add their folders before GetContentFolders runs, folders and users add groups
        /// before GetGroups, and users and groups add roles before GetRoles. Moving any of these
        /// calls can leave ids out of the pack.
        /// </summary>
        private async Task<JObject> CreateSyncPack(ProjectSyncExportProperties projectSyncProperties) {
            JObject result = new JObject();
            DateTime timeStamp = DateTime.UtcNow;
            // The calling user and their address book entry feed the metadata block; a missing
            // address gives an empty fullName.
            Model.User requestUser = UserController.GetUser(UserSettings.UserGuid);
            AddressBookItem requestUserAddress = AddressController.GetAddress(requestUser.AddressId);
            GlobalOptionsController.GetManageUrl(UserSettings.BusinessUnit, true, true);
            JArray projects = new JArray();

            JObject options = new JObject();
            JArray publishFolders = new JArray();
            JArray publishedProjects = new JArray();

            // GetPublish runs when either publish flag is set; the array for a section that is not
            // included is discarded below.
            if (projectSyncProperties.IncludePublishFolders || projectSyncProperties.IncludePublishProjects) {
                var publish = GetPublish(projectSyncProperties);
                publishFolders = publish.Item1;
                publishedProjects = publish.Item2;
            }

            // The walk runs even when IncludeProjects is false, so the other sections still
            // receive the requested projects' dependencies. A 404 or 403 inside the walk aborts
            // the whole export.
            foreach (var projectGuid in projectSyncProperties.RequestProjects) {
                GetProjectRecursive(projects, projectSyncProperties, projectGuid);
            }


            // HasValues keeps an empty projects array out of the pack.
            if (projectSyncProperties.IncludeProjects && projects.HasValues) {
                result.Add("projects", projects);
                // Each included section is paired with an Always option, so importing the pack
                // as-is patches every entry.
                options.Add("projects", ImportOption.Always.ToString());
            }

            if (projectSyncProperties.IncludeContentItems) {
                result.Add("contentLibraryItems", await GetContentLibraryItems(projectSyncProperties));
                options.Add("contentLibraryItems", ImportOption.Always.ToString());
            }

            if (projectSyncProperties.IncludeDataSources) {
                result.Add("dataSources", GetDataSources(projectSyncProperties));
                // Data objects ride on the dataSources flag and are limited to the objects
                // collected in DataObjects.
                result.Add("dataObjects", GetDataObjects(projectSyncProperties));
                options.Add("dataSources", ImportOption.Always.ToString());
            }

            if (projectSyncProperties.IncludeContentFolders) {
                result.Add("contentFolders", GetContentFolders(projectSyncProperties));
                options.Add("contentFolders", ImportOption.Always.ToString());
            }

            if (projectSyncProperties.IncludePublishProjects) {
                result.Add("publishedProjects", publishedProjects);
                options.Add("publishedProjects", ImportOption.Always.ToString());
            }

            if (projectSyncProperties.IncludePublishFolders) {
                result.Add("publishFolders", publishFolders);
                options.Add("publishFolders", ImportOption.Always.ToString());
            }

            if (projectSyncProperties.IncludeUsers) {
                result.Add("users", GetUsers(projectSyncProperties));
                options.Add("users", ImportOption.Always.ToString());
            }

            if (projectSyncProperties.IncludeGroups) {
                result.Add("groups", GetGroups(projectSyncProperties));
                options.Add("groups", ImportOption.Always.ToString());
            }

            if (projectSyncProperties.IncludeRoles) {
                result.Add("roles", GetRoles(projectSyncProperties));
                options.Add("roles", ImportOption.Always.ToString());
            }

            if (projectSyncProperties.IncludeCustomFields) {
                AdminCustomFieldsController controller = new AdminCustomFieldsController();
                // Custom fields and connector settings are exported as the full "value" list from
                // each controller's Get, not filtered by ids collected during the walk.
                result.Add("customFields", controller.Get()["value"]);
                options.Add("customFields", ImportOption.Always.ToString());
            }

            if (projectSyncProperties.IncludeConnectorSettings) {
                AdminConnectorSettingsController controller = new AdminConnectorSettingsController();
                result.Add("connectorSettings", controller.Get()["value"]);
                options.Add("connectorSettings", ImportOption.Always.ToString());
            }

            // AddFirst is called twice: options first, then metadata. The final object therefore
            // starts with metadata, then options, then the sections in the order they were added
            // above.
            result.AddFirst(
                new JProperty(
                    "options",
                    options
                )
            );

            // The metadata block describes the source system and the exporting user; dateTimeUtc
            // is the timestamp taken when the pack was started.
            result.AddFirst(
                new JProperty(
                    "metadata",
                    new JObject {
                        { "manageUrl", GlobalOptionsController.GetManageUrl(UserSettings.BusinessUnit, true,true) },
                        { "produceUrl",GlobalOptionsController.GetProduceUrl(UserSettings.BusinessUnit, true,true) },
                        { "systemName", GlobalOptionsController.GetSystemName(UserSettings.BusinessUnit, true) },
                        { "version", EnvironmentSettings.Version },
                        { "dateTimeUtc", timeStamp },
                        { "username", requestUser.Username },
                        { "fullName", requestUserAddress == null ? string.Empty : requestUserAddress.FullName },
                        { "userGuid", UserSettings.UserGuid }
                    }
                ));

            return result;
        }

        /// <summary>
        /// Fetches each collected content item through the content library controller. Its folder,
        /// matched by name among the user's content folders, is added to ContentFolders so that
        /// GetContentFolders, which CreateSyncPack calls afterwards, exports it. Items with a blank
        /// folderName add no folder, and when names repeat the first match is used.
        /// </summary>
        private async Task<JArray> GetContentLibraryItems(ProjectSyncExportProperties projectSyncProperties) {
            ContentFolderCollection contentFolders = ContentFolderController.GetContentFolders(UserSettings.BusinessUnit, UserSettings.UserGuid);
            AdminContentLibraryController controller = new AdminContentLibraryController();
            controller.RequestContext = this.RequestContext;
            controller.Request = this.Request;
            JArray contentLibraryItems = new JArray();

            foreach (var contentLibraryItem in projectSyncProperties.ContentLibraryItems) {
                var contentItem = await controller.Get(contentLibraryItem);
                contentLibraryItems.Add(contentItem);

                var folderName = (string)contentItem["folderName"];
                if (!string.IsNullOrWhiteSpace(folderName)) {
                    var folder = contentFolders.FirstOrDefault(f => f.Name == folderName);
                    if (!projectSyncProperties.ContentFolders.Contains(folder.FolderGuid)) {
                        projectSyncProperties.ContentFolders.Add(folder.FolderGuid);
                    }
                }
            }
            return contentLibraryItems;
        }

        /// <summary>
        /// Selects the publish folders and published entries that belong to requested projects. The
        /// folder list comes from the published projects controller's Get(null). Each folder has a
        /// forms array, and each form links a published entry to a projectId. Returns the folders
        /// as Item1 and the published entries as Item2; along the way it adds folder groups to
        /// Groups and layout projects to RequestProjects.
        /// </summary>
        private Tuple<JArray, JArray> GetPublish(ProjectSyncExportProperties projectSyncProperties) {
            AdminPublishFoldersController publishFoldersController = new AdminPublishFoldersController();
            AdminPublishedProjectsController publishedController = new AdminPublishedProjectsController();
            var allPublishFolders = (JArray)publishedController.Get(null)["folders"];
            List<Guid> processedPublishFolders = new List<Guid>();
            AdminGroupsController groupsController = new AdminGroupsController();
            var allGroups = (JArray)groupsController.Get(null)["value"];

            JArray publishFolders = new JArray();
            JArray publishedProjects = new JArray();

            foreach (var publishFolder in allPublishFolders) {
                foreach (var publishedProjectJO in (JArray)publishFolder["forms"]) {
                    if (projectSyncProperties.RequestProjects.Contains(Guid.Parse((string)publishedProjectJO["projectId"]))) { ///dont put it in if we aren't bringing it in
                        Guid publishFolderGuid = Guid.Parse((string)publishFolder["id"]);
                        // A folder is exported once, on the first form that matches. Later
                        // matching forms in the same folder add only their published entry.
                        if (!processedPublishFolders.Contains(publishFolderGuid)) {
                            var publishFolderController = publishFoldersController.Get(publishFolderGuid);
                            if (projectSyncProperties.IncludeGroups) {
                                // Folder groups are listed by name and mapped to ids through the
                                // full group list, so GetUsers and GetGroups later export them.
                                foreach (var group in (JArray)publishFolderController["groups"]) {
                                    var idg = Guid.Parse((string)allGroups.First(r => (string)r["name"] == (string)group)["id"]);
                                    if (!projectSyncProperties.Groups.Contains(idg)) {
                                        projectSyncProperties.Groups.Add(idg);
                                    }
                                }
                            }
                            publishFolders.Add(publishFolderController);
                            processedPublishFolders.Add(publishFolderGuid);
                        }
                        // A form's layout project joins RequestProjects. Because this runs before
                        // the project walk, the layout is exported like a requested project, and
                        // later forms for that layout in this same loop also match.
                        var layoutId = publishedProjectJO["layoutId"];
                        if (layoutId != null) {
                            Guid layoutGuid = new Guid((string)layoutId);
                            if (!projectSyncProperties.RequestProjects.Contains(layoutGuid)) {
                                projectSyncProperties.RequestProjects.Add(layoutGuid);
                            }
                        }
                        publishedProjects.Add(publishedController.Get(Guid.Parse((string)publishedProjectJO["id"])));
                    }
                }
            }
            return new Tuple<JArray, JArray>(publishFolders, publishedProjects);
        }

        /// <summary>
        /// Exports every collected user. It first expands each group collected so far (from publish
        /// folders, workflow transitions and content folders) into its members. Groups added by the
        /// second loop come after that expansion, so they contribute no members here. Each fetched
        /// user's role and group names are then mapped to ids by name for GetRoles and GetGroups.
        /// </summary>
        private JArray GetUsers(ProjectSyncExportProperties projectSyncProperties) {
            JArray users = new JArray();
            AdminUsersController usersController = new AdminUsersController();
            AdminRolesController rolesController = new AdminRolesController();
            AdminGroupsController groupsController = new AdminGroupsController();
            // The full role and group lists are fetched only when that section is included, and
            // are used only under the same flag.
            var allRoles = projectSyncProperties.IncludeRoles ? (JArray)rolesController.Get(null)["value"] : null;
            var allGroups = projectSyncProperties.IncludeGroups ? (JArray)groupsController.Get(null)["value"] : null;

            foreach (var groupGuid in projectSyncProperties.Groups) {
                foreach (var userGuid in groupsController.GetGroupUsers(groupGuid)["value"]) {
                    Guid id = (Guid)userGuid["userGuid"];
                    if (!projectSyncProperties.Users.Contains(id)) {
                        projectSyncProperties.Users.Add(id);
                    }
                }
            }

            foreach (var userGuid in projectSyncProperties.Users) {
                var user = usersController.Get(userGuid);
                users.Add(user);
                if (projectSyncProperties.IncludeRoles) {
                    var userRoles = user["roles"];
                    if (userRoles != null) {
                        foreach (var role in userRoles) {
                            var idr = Guid.Parse((string)allRoles.First(r => (string)r["name"] == (string)role)["id"]);
                            if (!projectSyncProperties.Roles.Contains(idr)) {
                                projectSyncProperties.Roles.Add(idr);
                            }
                        }
                    }
                }
                if (projectSyncProperties.IncludeGroups) {
                    var userGroups = user["groups"];
                    if (userGroups != null) {
                        foreach (var group in userGroups) {
                            var idg = Guid.Parse((string)allGroups.First(g => (string)g["name"] == (string)group)["id"]);
                            if (!projectSyncProperties.Groups.Contains(idg)) {
                                projectSyncProperties.Groups.Add(idg);
                            }
                        }
                    }
                }
            }
            return users;
        }

        /// <summary>
        /// Exports each collected group. When roles are included, it maps the group's role names to
        /// ids through the full role list so that GetRoles, which runs next, exports them. Groups
        /// are output in the order they were collected.
        /// </summary>
        private JArray GetGroups(ProjectSyncExportProperties projectSyncProperties) {
            JArray groups = new JArray();
            AdminRolesController rolesController = new AdminRolesController();
            AdminGroupsController groupsController = new AdminGroupsController();
            JArray allRoles = null;
            if (projectSyncProperties.IncludeRoles) {
                allRoles = (JArray)rolesController.Get(null)["value"];
            }
            foreach (var groupGuid in projectSyncProperties.Groups) {
                JObject groupJO = groupsController.Get(groupGuid);
                groups.Add(groupJO);
                if (projectSyncProperties.IncludeRoles) {
                    foreach (var role in (JArray)groupJO["roles"]) {
                        var id = Guid.Parse((string)allRoles.First(r => (string)r["name"] == (string)role)["id"]);
                        if (!projectSyncProperties.Roles.Contains(id)) {
                            projectSyncProperties.Roles.Add(id);
                        }
                    }
                }
            }
            return groups;
        }

        /// <summary>
        /// Runs last among the user, group and role sections, so Roles already holds every role
        /// found on users and groups.
        /// </summary>
        private JArray GetRoles(ProjectSyncExportProperties projectSyncProperties) {
            JArray roles = new JArray();
            AdminRolesController controller = new AdminRolesController();
            foreach (var roleGuid in projectSyncProperties.Roles) {
                roles.Add(controller.Get(roleGuid));
            }
            return roles;
        }

        /// <summary>
        /// Exports the collected content folders plus all their ancestors, parents first. Count()
        /// is re-read on each pass of the loop, so a parent appended during the loop is fetched in
        /// a later pass. Example: collected [C]; C's parent B is appended; B's parent A is
        /// appended; A has no parent and the loop ends after three fetches. Folder group names are
        /// mapped to ids for GetUsers and GetGroups, and canEdit is dropped from each folder.
        /// </summary>
        private JArray GetContentFolders(ProjectSyncExportProperties projectSyncProperties) {
            AdminContentFoldersController controller = new AdminContentFoldersController();
            AdminGroupsController groupController = new AdminGroupsController();
            JToken allGroups = groupController.Get(null)["value"];
            Dictionary<Guid, JObject> allContentFolders = new Dictionary<Guid, JObject>();
            for (var i = 0; i < projectSyncProperties.ContentFolders.Count(); i++) {
                Guid folderGuid = projectSyncProperties.ContentFolders[i];
                var folder = controller.Get(folderGuid);
                if (projectSyncProperties.IncludeGroups) {
                    foreach (var folderGroup in (JArray)folder["groups"]) {
                        var idg = (Guid)allGroups.First(g => (string)g["name"] == (string)folderGroup)["id"];
                        if (!projectSyncProperties.Groups.Contains(idg)) {
                            projectSyncProperties.Groups.Add(idg);
                        }
                    }
                }
                folder.Remove("canEdit");
                // Dictionary.Add would throw on a repeated key, and ContentFolders never repeats
                // one because every insertion checks Contains.
                allContentFolders.Add(folderGuid, folder);

                string parentFolderGuid = (string)folder["parentFolderGuid"];
                if (!string.IsNullOrEmpty(parentFolderGuid)) {
                    var parentFolder = new Guid(parentFolderGuid);
                    if (parentFolder != Guid.Empty && !projectSyncProperties.ContentFolders.Contains(parentFolder)) {
                        projectSyncProperties.ContentFolders.Add(parentFolder);
                    }
                }
            }

            var orderedContentFolders = new List<Guid>();
            // Roots are folders with no parentFolderGuid. A depth-first walk from each root lists
            // every parent before its children, which lets SetContentFolders create them in that
            // order on import.
            var rootContentFolders = allContentFolders.Where(f => string.IsNullOrEmpty((string)f.Value["parentFolderGuid"])).Select(f => f.Key);
            foreach (var folderGuid in rootContentFolders) {
                InsertChildFoldersRecursive(allContentFolders, orderedContentFolders, folderGuid);
            }

            var contentFolders = new JArray();
            foreach (var folderGuid in orderedContentFolders) {
                contentFolders.Add(allContentFolders[folderGuid]);
            }

            return contentFolders;
        }

        /// <summary>
        /// Appends currentFolder if it is not yet listed, then each child followed by that child's
        /// subtree. Children are matched by comparing parentFolderGuid case-insensitively with
        /// currentFolder.ToString(). Example: A with children B and C, and B with child D, gives A,
        /// B, D, C. The recursive call finds B already listed and does not add it again.
        /// </summary>
        private void InsertChildFoldersRecursive(Dictionary<Guid, JObject> allContentFolders, List<Guid> orderedContentFolders, Guid currentFolder) {
            if (!orderedContentFolders.Contains(currentFolder)) {
                orderedContentFolders.Add(currentFolder);
            }

            var childContentFolders = allContentFolders
                .Where(f => f.Value["parentFolderGuid"] != null && string.Equals((string)f.Value["parentFolderGuid"], currentFolder.ToString(), StringComparison.OrdinalIgnoreCase)).Select(f => f.Key);
            foreach (var folderGuid in childContentFolders) {
                orderedContentFolders.Add(folderGuid);
                InsertChildFoldersRecursive(allContentFolders, orderedContentFolders, folderGuid);
            }
        }

        /// <summary>
        /// Fetches the details of each collected data source in collection order.
        /// </summary>
        private JArray GetDataSources(ProjectSyncExportProperties projectSyncProperties) {
            JArray dataSources = new JArray();
            AdminDataSourcesController controller = new AdminDataSourcesController();
            foreach (var dataSourceGuid in projectSyncProperties.DataSources) {
                dataSources.Add(controller.Get(dataSourceGuid));
            }
            return dataSources;
        }

        /// <summary>
        /// For each collected data source, lists all its data objects and fetches full details only
        /// for those whose id was collected from a datasource question. An id whose source is not
        /// in DataSources is never exported.
        /// </summary>
        private JArray GetDataObjects(ProjectSyncExportProperties projectSyncProperties) {
            AdminDataObjectsController controller = new AdminDataObjectsController();
            JArray dataObjcts = new JArray();
            foreach (var dataSourceGuid in projectSyncProperties.DataSources) {
                foreach (var dataObject in (JArray)controller.Get(dataSourceGuid)["value"]) {
                    Guid id = Guid.Parse((string)dataObject["id"]);
                    if (projectSyncProperties.DataObjects.Contains(id)) {
                        dataObjcts.Add(controller.Get(dataSourceGuid, id));
                    }
                }
            }
            return dataObjcts;
        }

        /// <summary>
        /// Exports one project and, depth-first, everything it pulls in. The id is marked processed
        /// before any check, so each project is entered at most once. A missing project, or one
        /// outside the caller's business unit, answers 404; a project in a folder the caller cannot
        /// edit answers 403; either aborts the whole export. The JSON carries the fields
        /// SetProjects reads on import: id, name, version, modifiedUtc, folderName, metadata.type,
        /// definition and optional documents.
        /// </summary>
        private static void GetProjectRecursive(JArray projectsArray, ProjectSyncExportProperties projectSyncProperties, Guid projectGuid) {
            if (!projectSyncProperties.ProcessedProjects.Contains(projectGuid)) {
                projectSyncProperties.ProcessedProjects.Add(projectGuid);

                var project = ProjectController.GetProject(projectGuid);

                if (project == null || project.BusinessUnitGuid != UserSettings.BusinessUnit) {
                    throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
                }
                if (!ContentFolderController.UserCanEdit(project.FolderGuid, UserSettings.UserGuid)) {
                    throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
                }

                JObject projectJSON = new JObject();
                WizardController wizardController = new WizardController(UserSettings.BusinessUnit);
                var projectDefinition = ProjectController.GetProjectDefinition(projectGuid, UserSettings.TenantKey);
                // The definition is parsed into a wizard model, which supplies the name, type,
                // pages, questions, documents and workflow used below.
                var wizard = wizardController.CreateFromXTF(projectDefinition, true);

                projectJSON.Add("id", wizard.ProjectGuid);
                projectJSON.Add("name", wizard.Name);
                projectJSON.Add("version", project.Version);
                projectJSON.Add("modifiedUtc", project.ModifiedDateUtc);
                // The project's folder joins ContentFolders so it is exported. A project with no
                // folder gets an empty folderName, which on import sets OverwriteFolderGuid with
                // no folder.
                if (project.FolderGuid != null) {
                    Guid folderGuid = project.FolderGuid.Value;
                    projectJSON.Add("folderName", ContentFolderController.GetContentFolder(folderGuid, UserSettings.UserGuid).Name);
                    if (!projectSyncProperties.ContentFolders.Contains(folderGuid)) {
                        projectSyncProperties.ContentFolders.Add(folderGuid);
                    }
                }
                else {
                    projectJSON.Add("folderName", "");
                }

                JObject metadata = new JObject {
                    { "type", wizard.TypeId.ToString() },
                    { "modifiedBy", project.ModifiedByGuid }
                };
                projectJSON.Add("metadata", metadata);

                projectJSON.Add("definition", projectDefinition);

                // Binaries are read for the wizard's own version, and only when the wizard lists
                // documents.
                if (wizard.Documents.Any()) {
                    JArray documents = new JArray();
                    foreach (DocumentBinary documentBinary in ProjectController.GetBinaries(wizard.ProjectGuid, wizard.Version)) {
                        JObject document = new JObject(new JProperty("id", documentBinary.DocumentGuid), new JProperty("formatType", documentBinary.FormatType.ToString()), new JProperty("base64", Convert.ToBase64String(documentBinary.Document)));
                        documents.Add(document);
                    }
                    projectJSON.Add("documents", documents);
                }

                // The project is added before its fragments, so in the array a parent precedes the
                // fragments it uses.
                projectsArray.Add(projectJSON);

                //Fragments
                foreach (var page in wizard.Pages.Where(f => f.GetType() == typeof(FragmentPage))) {
                    FragmentPage fragmentPage = (FragmentPage)page;
                    GetProjectRecursive(projectsArray, projectSyncProperties, fragmentPage.ProjectGuid);
                }
                // Layout trees of every page are walked for fragment references, content items and
                // custom fields.
                foreach (var page in wizard.Pages) {
                    AddWizardContentRecursive(projectsArray, projectSyncProperties, page.Children);
                }

                //Datasources
                foreach (DatasourceQuestion datasourceQuestion in wizard.Questions.Where(q => q.GetType() == typeof(DatasourceQuestion))) {
                    if (!projectSyncProperties.DataSources.Contains(datasourceQuestion.DataSourceGuid)) {
                        projectSyncProperties.DataSources.Add(datasourceQuestion.DataSourceGuid);
                    }
                    if (!projectSyncProperties.DataObjects.Contains(datasourceQuestion.DataObjectGuid)) {
                        projectSyncProperties.DataObjects.Add(datasourceQuestion.DataObjectGuid);
                    }
                }


                //Workflow
                if (wizard.Workflow.HasWorkflow) {
                    JArray usersArray = new JArray();
                    JArray groupsArray = new JArray();
                    foreach (var state in wizard.Workflow.States) {
                        foreach (var transition in state.Transitions.Where(t => t.SendToType == StateTransitionSendToType.Specified)) {
                            if (transition.SendTo == StateTransitionSendTo.User && transition.SendToUser != Guid.Empty) {
                                if (!projectSyncProperties.Users.Contains(transition.SendToUser)) {
                                    projectSyncProperties.Users.Add(transition.SendToUser);
                                }
                                usersArray.Add(UserController.GetUser(transition.SendToUser).Username);
                            }
                            else if (transition.SendTo == StateTransitionSendTo.Group && transition.SendToGroup != Guid.Empty) {
                                if (!projectSyncProperties.Groups.Contains(transition.SendToGroup)) {
                                    projectSyncProperties.Groups.Add(transition.SendToGroup);
                                }
                                groupsArray.Add(GroupController.GetGroup(transition.SendToGroup).Name);
                            }
                        }

                    }
                    if (usersArray.Any()) {
                        metadata.Add("users", usersArray);
                    }
                    if (groupsArray.Any()) {
                        metadata.Add("groups", groupsArray);
                    }
                }
            }
        }

        /// <summary>
        /// Walks a layout tree. Fragment references go to GetProjectRecursive, which ignores
        /// projects it has already entered. Containers recurse into their children. Questions
        /// contribute content items and custom fields. The tests run in that order, so a node that
        /// is both a container and a question is handled as a container.
        /// </summary>
        private static void AddWizardContentRecursive(JArray projectsArray, ProjectSyncExportProperties projectSyncProperties, IList<ILayoutNode> children) {
            foreach (var child in children) {
                if (child is FragmentReference) {
                    GetProjectRecursive(projectsArray, projectSyncProperties, ((FragmentReference)child).ProjectGuid);
                }
                else if (child is IContainer) {
                    AddWizardContentRecursive(projectsArray, projectSyncProperties, ((IContainer)child).Children);
                }
                else if (child is Question) {
                    var contentLibraryQuestion = child as ContentLibraryQuestion;
                    // A content library question's pre-chosen item counts only when its Guid is
                    // not empty.
                    if (contentLibraryQuestion != null && contentLibraryQuestion.ExistingContentItemGuid != Guid.Empty && !projectSyncProperties.ContentLibraryItems.Contains(contentLibraryQuestion.ExistingContentItemGuid)) {
                        projectSyncProperties.ContentLibraryItems.Add(contentLibraryQuestion.ExistingContentItemGuid);
                    }

                    foreach (var answer in ((Question)child).Answers) {
                        // Answer content items are read only for content library questions, while
                        // response metadata fields are collected from the answers of every
                        // question.
                        if (child is ContentLibraryQuestion) {
                            foreach (var contentItem in answer.ContentItems) {
                                if (!projectSyncProperties.ContentLibraryItems.Contains(contentItem.ContentItemGuid)) {
                                    projectSyncProperties.ContentLibraryItems.Add(contentItem.ContentItemGuid);
                                }
                            }
                        }
                        foreach (var customFieldItem in answer.ResponseMetadataFields) {
                            if (!projectSyncProperties.CustomFields.Contains(customFieldItem.ResponseMetadataFieldGuid)) {
                                projectSyncProperties.CustomFields.Add(customFieldItem.ResponseMetadataFieldGuid);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns one page of the project's version history using OData $skip and $top. Without
        /// $top the page holds every remaining row. Example with 10 versions: $skip=0 and $top=4
        /// return rows 0–3 with a nextLink for $skip=4&amp;$top=4; $skip=8 and $top=5 clamp to rows
        /// 8–9 with no nextLink.
        /// </summary>
        [Route("{id}/history", Name = "GetAdminProjectHistory")]
        public JObject GetHistory(Guid id, ODataQueryOptions<JObject> queryOptions) {
            var project = ProjectController.GetProject(id);
            CheckAccess(Access.Read, project);

            var dtProjectVersions = ProjectController.GetProjectVersions(id);

            var jaHistory = new List<JObject>();
            var skip = 0;
            int pageSize = dtProjectVersions.Rows.Count;
            if (queryOptions.Skip != null) {
                skip = queryOptions.Skip.Value;
            }

            if (queryOptions.Top != null) {
                pageSize = queryOptions.Top.Value;
            }

            // When the page would run past the end, it is shortened to the rows that are left. A
            // skip beyond the end gives a negative size, which resets both values to 0, so the
            // value array is empty.
            if ((skip + pageSize) > dtProjectVersions.Rows.Count) {
                pageSize = dtProjectVersions.Rows.Count - skip;
                if (pageSize < 0) {
                    skip = 0;
                    pageSize = 0;
                }
            }

            // Modified_Date is labelled UTC without converting it, and published is true only when
            // InUse equals 1.
            for (int i = skip; i < (skip + pageSize); i++) {
                DataRow dtHistoryRow = dtProjectVersions.Rows[i];
                var json = new JObject {
                    { "version", dtHistoryRow["Template_Version"].ToString() },
                    { "modifiedDateTime", DateTime.SpecifyKind((DateTime)dtHistoryRow["Modified_Date"], DateTimeKind.Utc) },
                    { "modifiedBy", dtHistoryRow["Modified_By"].ToString() },
                    { "comment", dtHistoryRow["Comment"].ToString() },
                    { "published", (int)dtHistoryRow["InUse"] == 1 }
                };

                jaHistory.Add(json);
            }

            JObject jo = new JObject {
                {"value", new JArray(jaHistory)}
            };

            // The next link appears only while rows remain after this page. It is built from the
            // route name and the request URI, with $skip and $top appended by hand.
            if ((skip + pageSize) < dtProjectVersions.Rows.Count) {
                skip += pageSize;
                string v = Url.Link("GetAdminProjectHistory", null);
                var nextLinkUri = new Uri(this.Request.RequestUri, v).AbsoluteUri;
                nextLinkUri += "?$skip=" + skip + "&$top=" + pageSize;
                jo["@nextLink"] = nextLinkUri;
            }

            return jo;
        }

        /// <summary>
        /// Imports an uploaded package without a target project; Guid.Empty tells ImportProject
        /// there is none.
        /// </summary>
        [Route("")]
        public IHttpActionResult Post(ImportProjectDetail model) {
            if (!UserSettings.HasAccess(Permissions.Design)) {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            return ImportProject(Guid.Empty, model);
        }

        /// <summary>
        /// Imports a package over an existing project. CheckAccess with Write also rejects a
        /// project locked by another user.
        /// </summary>
        [Route("{id}")]
        public IHttpActionResult Post(Guid id, ImportProjectDetail model) {
            var project = ProjectController.GetProject(id);
            CheckAccess(Access.Write, project);

            // Needs to be true otherwise ImportProject will not overwrite
            model.OverwriteProjects = true;

            return ImportProject(id, model);
        }

        /// <summary>
        /// Validates the upload and optional folder and renames, runs the import, then maps the
        /// result to a response. Success unlocks the imported project with the comment and answers
        /// 201 pointing at GetAdminProjectById. Failure answers 400 with an ImportFailed error,
        /// plus an inner error for the known failure types. A null comment becomes empty, so the
        /// unlock and import always receive a string.
        /// </summary>
        private IHttpActionResult ImportProject(Guid id, ImportProjectDetail model) {
            if (model.Comment == null) {
                model.Comment = string.Empty;
            }

            // A missing or zero-length ixpkg is rejected before the package is read.
            if ((model.IxPkg == null) || (model.IxPkg.Length == 0)) {
                return ErrorHelper.CreateBadArgument(this, "Null value", "ixpkg");
            }

            var settings = new ImportSettings();
            settings.BusinessUnit = UserSettings.BusinessUnit;
            settings.UserGuid = UserSettings.UserGuid;
            settings.OverwriteContentItems = model.OverwriteContentItems;
            settings.OverwriteProjectNames = model.OverwriteProjectNames;
            settings.OverwriteProject = model.OverwriteProjects;
            // ProjectNames is read from the package itself, and the loop below can rename its
            // entries.
            settings.ProjectNames = ProjectController.GetProjectNames(model.IxPkg);
            settings.TenantKey = UserSettings.TenantKey;
            settings.ProjectGuid = id;
            settings.ImportComment = model.Comment;

            // A non-empty folder name must match a content folder for this business unit and user,
            // otherwise a 400 on folderName is returned.
            if (!string.IsNullOrEmpty(model.FolderName)) {
                var folderDto = ContentFolderController.GetContentFolderByName(model.FolderName, UserSettings.BusinessUnit, UserSettings.UserGuid);
                if (folderDto.FolderGuid == Guid.Empty) {
                    return ErrorHelper.CreateBadArgument(this, "Folder does not exist", "folderName");
                }
                settings.FolderGuid = folderDto.FolderGuid;
            }

            // Each model.Projects entry renames one project of the package. It needs a non-empty
            // id and name, and the id must be one of the package's source project ids. The first
            // problem returns a 400 naming projects[i].
            if (model.Projects != null) {
                for (int i = 0; i < model.Projects.Count; i++) {
                    var project = model.Projects[i];

                    if (project.Id == Guid.Empty) {
                        return ErrorHelper.CreateBadArgument(this, "Null value", "projects[" + i + "].id");
                    }

                    if (string.IsNullOrEmpty(project.Name)) {
                        return ErrorHelper.CreateBadArgument(this, "Null value", "projects[" + i + "].name");
                    }

                    var ixpkgProject = settings.ProjectNames.FirstOrDefault(p => p.SourceProjectGuid == project.Id);
                    if (ixpkgProject == null) {
                        return ErrorHelper.CreateBadArgument(this, "Project does not exist in ixpkg", "projects[" + i + "].id");
                    }

                    ixpkgProject.Name = project.Name;
                    ixpkgProject.OverwriteProjectName = true;
                }
            }

            // The IP address and username are captured once and reused by the audit callback for
            // every record the importer reports.
            string ipAddress = this.Request.GetClientIpAddress();
            string userName = UserController.GetUser(settings.UserGuid).Username;

            var result =
                ProjectImportHelper.Import(
                    settings,
                    model.IxPkg,
                    new Action<AuditLog>(
                        (AuditLog auditLog) =>
                        {
                            AuditController.LogEvent(settings.UserGuid, userName, auditLog.Message, auditLog.ExtraDetails, ipAddress);
                        }),
                    Strings.ImportedVersion);

            if (result.IsSuccess) {
                ProjectController.UnlockProject(result.ProjectGuid, model.Comment, UserSettings.UserGuid, true);

                return CreatedAtRoute("GetAdminProjectById", new { id = result.ProjectGuid.ToString() }, "");
            }

            JObject error = ErrorHelper.Create("ImportFailed", "Project import failed", "ixpkg");
            switch (result.FailureType) {
                case ImportFailure.InvalidFile:
                    error["innererror"] = ErrorHelper.CreateInner(result.FailureType.ToString(), "Invalid project file (XTF)");
                    break;
                case ImportFailure.InvalidVersion:
                    error["innererror"] = ErrorHelper.CreateInner(result.FailureType.ToString(), "Invalid project file - XTF was created in a later version");
                    break;
                case ImportFailure.TooManyDataSourcesForBasicLicence:
                    error["innererror"] = ErrorHelper.CreateInner(result.FailureType.ToString(), "Can't import project. Too many data sources - Basic licence may only have one data source defined.");
                    break;
                default:
                    // Here FailureMsgParameters[0] is "True" for a fragment, [1] is the name and
                    // [2] is the user holding the lock. Failure types other than ProjectAlreadyExists and
                    // ProjectLockedByAnotherUser leave no inner error.
                    string reason = result.FailureMsgParameters[0] == "True" ? "Fragment '" : "Project '";
                    if (result.FailureType == ImportFailure.ProjectAlreadyExists)
                        error["innererror"] = ErrorHelper.CreateInner(result.FailureType.ToString(), reason + result.FailureMsgParameters[1] + "' already exists");
                    else if (result.FailureType == ImportFailure.ProjectLockedByAnotherUser)
                        error["innererror"] = ErrorHelper.CreateInner(result.FailureType.ToString(), reason + result.FailureMsgParameters[1] + "' locked by user: " + result.FailureMsgParameters[2]);
                    break;
            }

            return ReturnErrorResponse(error);
        }

        /// <summary>
        /// Wraps an error object as a 400 response with a UTF-8 JSON body.
        /// </summary>
        private IHttpActionResult ReturnErrorResponse(JObject error) {
            HttpResponseMessage mesg = new HttpResponseMessage(HttpStatusCode.BadRequest);
            mesg.Content = new StringContent(error.ToString(), Encoding.UTF8, "application/json");

            return new ResponseMessageResult(mesg);
        }

        [Route("{id}/export")]
        public async Task<IHttpActionResult> GetExport(Guid id) {
            return await ExportProject(id, null);
        }

        [Route("{id}/history/{version}/export")]
        public async Task<IHttpActionResult> GetHistoryExport(Guid id, string version) {
            return await ExportProject(id, version);
        }

        /// <summary>
        /// Streams the stored package of a project after a Read access check and an audit entry. A
        /// null version exports the latest one, as the audit text records.
        /// </summary>
        private async Task<IHttpActionResult> ExportProject(Guid id, string version) {
            var project = ProjectController.GetProject(id);
            CheckAccess(Access.Read, project);

            await AuditController.LogEvent(UserSettings.UserGuid, "Export Project", "Project Guid: " + id.ToString() + " | Project Name: " + project.Name + " | Project Version: " + (string.IsNullOrEmpty(version) ? "latest version" : ("#" + version)), this.Request.GetClientIpAddress());

            var fs = new MemoryStream();
            ProjectController.ExportProjectToStream(UserSettings.BusinessUnit, id, version, UserSettings.TenantKey, fs);
            // The stream is rewound after writing so StreamContent sends the package from its
            // first byte.
            fs.Position = 0;

            HttpResponseMessage response = new HttpResponseMessage(HttpStatusCode.OK);
            response.Content = new StreamContent(fs);
            response.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");

            return new ResponseMessageResult(response);
        }

        /// <summary>
        /// Returns a summary of one project. CheckAccess has already required its folder to exist
        /// and be editable by the caller. The type is the ProjectType name for the stored numeric
        /// id.
        /// </summary>
        [Route("{id}", Name = "GetAdminProjectById")]
        public JObject Get(Guid id) {
            var project = ProjectController.GetProject(id);
            CheckAccess(Access.Read, project);

            var folder = ContentFolderController.GetContentFolder(project.FolderGuid, UserSettings.UserGuid);

            return new JObject {
                { "name", project.Name },
                { "type", ((ProjectType)project.ProjectTypeId).ToString() },
                { "version", project.Version },
                { "modifiedDateTime", project.ModifiedDateUtc },
                { "modifiedBy", project.ModifiedBy },
                { "folderName", folder?.Name }
            };
        }

        /// <summary>
        /// Renames a project when a non-blank name is supplied. The name is trimmed first, so "
        /// Plan  " becomes "Plan". It must be at most 100 characters and unique for the user,
        /// otherwise a 400 is returned. With no name, nothing changes and the response is still
        /// 204. Edit access does not run the lock check.
        /// </summary>
        [Route("{id}")]
        public async Task<IHttpActionResult> Patch(Guid id, [FromBody] JObject patchProject) {
            var project = ProjectController.GetProject(id);
            CheckAccess(Access.Edit, project);

            if (!string.IsNullOrWhiteSpace((string)patchProject["name"])) {
                var newName = (string)patchProject["name"];
                newName = newName.Trim();
                if (newName.Length > 100) {
                    return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", "name");
                }
                if (!ProjectController.ConfirmUniqueName(UserSettings.UserGuid, newName, id)) {
                    return ErrorHelper.CreateBadArgument(this, "Name \"" + newName + "\" is already in use.", "name");
                }

                // The tenant key is looked up from the business unit for the rename, and the audit
                // entry records both the new name and the old one.
                var tenantKey = BusinessUnitController.GetTenantKey(UserSettings.BusinessUnit);
                ProjectController.Rename(project, newName, tenantKey);
                await AuditController.LogEvent(UserSettings.UserGuid, "Edit Project", "Project Guid: " + id.ToString() + " | Project Name: " + newName + " | Old Project Name: " + project.Name, this.Request.GetClientIpAddress());
            }

            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Shared guard that runs its checks in order. Without Design the answer is 403. A missing
        /// project, or one in another business unit, gets 404, as does a folder the caller cannot
        /// see. A folder the caller cannot edit gets 403, even for Read. For Write and Delete, a
        /// project locked by another user gets 403.
        /// </summary>
        private static void CheckAccess(Access permission, Project project) {
            if (!UserSettings.HasAccess(Permissions.Design)) {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            if (project == null || project.BusinessUnitGuid != UserSettings.BusinessUnit) {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }

            var folder = ContentFolderController.GetContentFolder(project.FolderGuid, UserSettings.UserGuid);
            if (folder == null) {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }

            if (!folder.CanEdit) {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            if (permission == Access.Delete || permission == Access.Write) {
                // The lock holder is stored as a username and resolved to a user Guid. The request
                // is refused only when that lookup finds a user other than the caller; a name that
                // resolves to no user lets the request through.
                if (!string.IsNullOrEmpty(project.LockedBy) && UserController.FindUserByUsername(project.BusinessUnitGuid, project.LockedBy)?.UserGuid is Guid lockedByGuid && lockedByGuid != UserSettings.UserGuid) {
                    throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
                }
            }
        }

        /// <summary>
        /// Deletes a project after a Delete access check. The audit entry uses the name read before
        /// deletion.
        /// </summary>
        [Route("{id}")]
        public async Task<IHttpActionResult> Delete(Guid id) {
            var project = ProjectController.GetProject(id);
            CheckAccess(Access.Delete, project);

            ProjectController.Delete(id, false);
            await AuditController.LogEvent(UserSettings.UserGuid, "Delete Project", "Project Guid: " + id.ToString() + " | Project Name: " + project.Name, this.Request.GetClientIpAddress());
            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Returns the name of the folder with the given Guid from the supplied collection, or null
        /// when the Guid is null or no folder matches.
        /// </summary>
        private string GetFolderName(ContentFolderCollection folders, Guid? folderGuid) {
            if (folderGuid == null) {
                return null;
            }

            var folder = folders.FirstOrDefault(f => f.FolderGuid == folderGuid.Value);
            return folder?.Name;
        }
    }
}

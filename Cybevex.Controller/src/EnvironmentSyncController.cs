/*
 * Copies one business unit's setup from a source database to a destination database. It covers
 * folders, project groups and their outputs, projects with definitions, binaries and versions,
 * data services with their objects and fields, categories, content library items and their
 * versions, and the dependency links between templates and those items. The state is shared
 * through static flags: DbUtils.IsSource, IsSyncing, SourceDB and DestinationDB, and the matching
 * LibraryService flags. Reads are made after setting IsSource true and writes after setting it
 * false. InitiatePullSync or InitiatePushSync sets both connection strings before Sync runs, and
 * ClearSync empties them afterwards. Sync stops at the first of its three guarded steps that
 * reports failure.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Cybevex.Model;
using Cybevex.Model.Apis;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Library;
using Cybevex.Common;
using Cybevex.Common.Extensions;
using Microsoft.Practices.ServiceLocation;
using Microsoft.Extensions.Configuration;

namespace Cybevex.Controller
{
    public class EnvironmentSyncController
    {
        /// <summary>
        /// The order of steps is fixed: checks and version match, then folders with project groups
        /// and outputs, then projects, data sources, categories and content. Each dependency list
        /// is written after the items it links. The three guarded steps catch their own exceptions
        /// and report them through Success and Message. The folder and category loops are not
        /// wrapped and can throw out of Sync.
        /// </summary>
        public static EnvironmentSyncResult Sync(Talrarix.Model.Apis.SyncProperties syncProperties)
        {
            EnvironmentSyncResult syncResult = new EnvironmentSyncResult();
            syncResult.Success = false;
            syncResult.Message = string.Empty;

            DbUtils.IsSource = false;
            EventLogController.Log("Starting environment sync", Model.EventLevel.Debug);

            // IsSyncing stays true for the whole run, and each early return below sets it back to
            // false before returning.
            DbUtils.IsSyncing = true;

            DbUtils.IsSource = true;
            // DestinationDB is checked before SourceDB, so when both are empty the message names
            // the destination.
            if (String.IsNullOrEmpty(DbUtils.DestinationDB))
            {
                syncResult.Message = "Destination database not set";
                DbUtils.IsSyncing = false;
                EventLogController.Log("Environment sync failed - Destination DB not set", Model.EventLevel.Errored);
                return syncResult;
            }

            if (String.IsNullOrEmpty(DbUtils.SourceDB))
            {
                syncResult.Message = "Source connection string not set in web.config file";
                DbUtils.IsSyncing = false;
                EventLogController.Log("Environment sync failed - Source DB not set", Model.EventLevel.Errored);
                return syncResult;
            }

            //Check Versions match before updating
            DbUtils.IsSource = true;
            // The version and the user are each read twice, once with IsSource true and once with
            // it false.
            string sourceDBVersion = DatabaseController.GetVersion();
            // The source user's business unit decides what is read. The destination user's
            // business unit is stamped on written projects, categories and placeholder users.
            Cybevex.Model.User sourceUser = UserController.GetUser(syncProperties.SourceUserGuid);

            DbUtils.IsSource = false;
            string destinationDBVersion = DatabaseController.GetVersion();
            Cybevex.Model.User destinationUser = UserController.GetUser(syncProperties.DestinationUserGuid);

            // The comparison is ordinal and exact. For example, "5.2" against "5.2.0" counts as a
            // mismatch and ends the sync before anything is written.
            if (string.CompareOrdinal(sourceDBVersion, destinationDBVersion) != 0)
            {
                syncResult.Success = false;
                syncResult.Message = "Cannot synchronise. Database versions do not match.";
                DbUtils.IsSyncing = false;
                EventLogController.Log("Environment sync failed - Database versions do not match", Model.EventLevel.Errored);
                return syncResult;
            }

            DbUtils.IsSource = true;
            // Folders are taken from the source user's business unit and written unchanged,
            // keeping their FolderGuid.
            Cybevex.Model.FolderCollection folders = FolderController.GetFolders(sourceUser.BusinessUnitGuid);
            DbUtils.IsSource = false;

            //Push to Destination
            //Folder Groups
            foreach (Cybevex.Model.Folder folder in folders)
            {
                DbUtils.IsSource = false;
                FolderController.Update(folder);
                DbUtils.IsSource = true;
                // After a folder is written, IsSource is set back to true so that the group lookup
                // for that folder reads the source.
                foreach (ProjectGroup pg in ProjectGroupController.GetProjectGroupsByFolder(folder.FolderGuid))
                {
                    DbUtils.IsSource = true;
                    // The full group is loaded again for each listed group, and its FolderGuid is
                    // forced to the folder being copied before it is written.
                    ProjectGroup projectGroup = ProjectGroupController.GetProjectGroup(pg.ProjectGroupGuid, false);
                    projectGroup.FolderGuid = folder.FolderGuid;

                    DbUtils.IsSource = false;
                    SyncProjectGroup(projectGroup);
                    DbUtils.IsSource = true;
                    // The group's outputs are read from the source and written one by one to the
                    // destination.
                    GroupOutputCollection outputs = GroupOutputController.GetGroupOutput(pg.ProjectGroupGuid);
                    DbUtils.IsSource = false;
                    foreach (GroupOutput output in outputs)
                    {
                        GroupOutputController.Update(output);
                    }

                }

            }

            // syncResult is replaced by each step's result, so only the latest failure message is
            // returned.
            syncResult = SyncProjects(syncProperties, sourceUser, destinationUser);
            if (!syncResult.Success)
            {
                DbUtils.IsSyncing = false;
                EventLogController.Log("Environment sync failed - could not sync projects", Model.EventLevel.Errored);
                return syncResult;
            }

            syncResult = SyncDataSources(syncProperties, sourceUser, destinationUser);
            if (!syncResult.Success)
            {
                DbUtils.IsSyncing = false;
                // From this point LibraryService may also be in sync mode, because SyncContent
                // sets it, so this failure path and the next one reset it too.
                LibraryService.IsSyncing = false;
                EventLogController.Log("Environment sync failed - could not sync data sources", Model.EventLevel.Errored);
                return syncResult;
            }

            DbUtils.IsSource = true;
            CategoryCollection categories = CategoryController.GetCategories(sourceUser.BusinessUnitGuid);
            DbUtils.IsSource = false;
            foreach (Cybevex.Model.Category category in categories)
            {
                // Categories are written under the destination user's business unit, not the unit
                // they came from.
                UpdateCategory(category, destinationUser.BusinessUnitGuid);
            }

            syncResult = SyncContent(syncProperties, sourceUser, destinationUser);
            if (!syncResult.Success)
            {
                DbUtils.IsSyncing = false;
                LibraryService.IsSyncing = false;
                EventLogController.Log("Environment sync failed - could not sync content library", Model.EventLevel.Errored);
                return syncResult;
            }

            DbUtils.IsSyncing = false;
            EventLogController.Log("Completed environment sync", Model.EventLevel.Debug);

            syncResult.Success = true;
            syncResult.Message = string.Empty;
            return syncResult;
        }

        /// <summary>
        /// Pull mode reads from the connection named "SyncSource" in the application config and
        /// writes to this application's DefaultConnection.
        /// </summary>
        public static void InitiatePullSync()
        {
            DbUtils.IsSyncing = true;
            DbUtils.SourceDB = EnvironmentSyncController.GetSourceConn();
            DbUtils.DestinationDB = EnvironmentSyncController.GetDestinationConn();
        }

        /// <summary>
        /// Push mode reverses the roles. This application's DefaultConnection becomes the source
        /// and the given connection string becomes the destination.
        /// </summary>
        public static void InitiatePushSync(string connString)
        {
            DbUtils.IsSyncing = true;
            DbUtils.SourceDB = EnvironmentSyncController.GetDestinationConn();
            DbUtils.DestinationDB = connString;
        }

        /// <summary>
        /// Empty strings here make a later Sync stop at its destination check.
        /// </summary>
        public static void ClearSync()
        {
            DbUtils.IsSyncing = false;
            DbUtils.SourceDB = String.Empty;
            DbUtils.DestinationDB = String.Empty;
        }

        public static void SetDestination()
        {
            DbUtils.IsSource = false;
        }

        public static void SetSource()
        {
            DbUtils.IsSource = true;
        }

        /// <summary>
        /// Read from the IConfigurationRoot resolved through the service locator. Both pull and
        /// push use it for this application's own database.
        /// </summary>
        public static string GetDestinationConn()
        {
            return ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection");
        }

        public static string GetSourceConn()
        {
            // Throws when the config has no "SyncSource" entry, since the indexer then returns
            // null.
            return System.Configuration.ConfigurationManager.ConnectionStrings["SyncSource"].ConnectionString;
        }

        /// <summary>
        /// Projects are those returned for the source user's GUID. Each project's definition is
        /// read with the source unit's tenant key and written with the destination unit's tenant
        /// key. Any exception ends the whole step with Success false, and projects already written
        /// stay written.
        /// </summary>
        private static EnvironmentSyncResult SyncProjects(Talrarix.Model.Apis.SyncProperties syncProperties, Cybevex.Model.User sourceUser, Cybevex.Model.User destinationUser)
        {
            EnvironmentSyncResult syncResult = new EnvironmentSyncResult();
            syncResult.Success = true;
            syncResult.Message = string.Empty;
            try
            {
                DbUtils.IsSource = true;
                ProjectCollection projects = ProjectController.GetProjects(sourceUser.UserGuid);
                byte[] sourceKey = BusinessUnitController.GetBusinessUnit(sourceUser.BusinessUnitGuid).TenantKey;
                DbUtils.IsSource = false;
                byte[] destinationKey = BusinessUnitController.GetBusinessUnit(destinationUser.BusinessUnitGuid).TenantKey;
                //Projects
                foreach (Cybevex.Model.Project project in projects)
                {
                    DbUtils.IsSource = true;
                    Cybevex.Model.Project templateProject = ProjectController.GetProject(project.ProjectGuid);
                    string projectDefinition = string.Empty;
                    // If the definition cannot be read or decrypted, the error ends the project
                    // loop and nothing is written for this project.
                    try
                    {
                        projectDefinition = ProjectController.GetProjectDefinition(project.ProjectGuid, sourceKey);
                    }
                    catch
                    {
                        throw;
                    }
                    DbUtils.IsSource = false;

                    // The project's modifier is created in the destination first if missing. A
                    // null ModifiedByGuid becomes Guid.Empty, which passes through the same lookup
                    // and can end as an "Unknown" placeholder user.
                    UpdateUser(templateProject.ModifiedByGuid ?? System.Guid.Empty, destinationUser.BusinessUnitGuid);
                    UpdateProject(templateProject, destinationUser);
                    ProjectController.UpdateProjectDefinition(templateProject.ProjectGuid, projectDefinition, destinationKey);

                    //Project Binaries
                    DbUtils.IsSource = true;
                    // Current binaries are written with their format as an int, while version
                    // binaries below pass a file extension instead.
                    foreach (DocumentBinary pb in ProjectController.GetBinaries(project.ProjectGuid))
                    {
                        DbUtils.IsSource = false;
                        ProjectController.UpdateBinary(project.ProjectGuid, pb.DocumentGuid, pb.Document, (int)pb.FormatType);
                    }

                    //Project Versions
                    DbUtils.IsSource = true;
                    foreach (ProjectVersion projectVersion in ProjectController.GetProjectVersionObjects(project.ProjectGuid))
                    {
                        // The version equal to the project's current version is skipped, because
                        // UpdateProject and UpdateProjectDefinition have already written it. For
                        // example, a project at "3" with versions "1", "2" and "3" copies only "1"
                        // and "2" here.
                        if (string.CompareOrdinal(templateProject.Version, projectVersion.Version) != 0)
                        {
                            //Publish project version to destination projects table
                            DbUtils.IsSource = true;
                            projectDefinition = string.Empty;
                            try
                            {
                                projectDefinition = ProjectController.GetProjectVersionDefinition(project.ProjectGuid, projectVersion.Version, sourceKey);
                            }
                            catch
                            {
                                throw;
                            }

                            DbUtils.IsSource = false;
                            UpdateProjectVersion(projectVersion, destinationUser);
                            ProjectController.UpdateProjectVersionDefinition(projectVersion.ProjectGuid, projectDefinition, projectVersion.Version, destinationKey, true);

                            DbUtils.IsSource = true;
                            //Project Version Binaries
                            foreach (DocumentBinary pb in ProjectController.GetBinaries(projectVersion.ProjectGuid, projectVersion.Version))
                            {
                                DbUtils.IsSource = false;
                                // The format type is turned into its file extension before being
                                // written.
                                UpdateTemplateFileVersion(projectVersion.ProjectGuid, pb.DocumentGuid, pb.Document, projectVersion.Version, FormatType.GetExtension(pb.FormatType));
                            }
                        }

                    }

                }

            }
            catch (Exception ex)
            {
                // IsSource is left at whatever value the failing call set.
                syncResult.Success = false;
                syncResult.Message = "Failed to sync projects: " + ex.Message;
            }
            return syncResult;
        }


        /// <summary>
        /// Each data service is read with the source unit's key and written with the destination
        /// unit's key. Its data objects follow, with each object's key fields and display fields
        /// read before the object itself is written. Dependency links are copied only after all
        /// services are done.
        /// </summary>
        private static EnvironmentSyncResult SyncDataSources(Talrarix.Model.Apis.SyncProperties syncProperties, Cybevex.Model.User sourceUser, Cybevex.Model.User destinationUser)
        {
            EnvironmentSyncResult syncResult = new EnvironmentSyncResult();
            syncResult.Success = true;
            syncResult.Message = string.Empty;
            try
            {
                DbUtils.IsSource = true;
                byte[] sourceKey = BusinessUnitController.GetBusinessUnit(sourceUser.BusinessUnitGuid).TenantKey;
                DataServiceCollection dataServices = DataServiceController.GetDataServices(sourceUser.BusinessUnitGuid);
                DbUtils.IsSource = false;
                byte[] destinationKey = BusinessUnitController.GetBusinessUnit(destinationUser.BusinessUnitGuid).TenantKey;
                //Data Sources
                foreach (Cybevex.Model.DataService ds in dataServices)
                {
                    DbUtils.IsSource = true;
                    Cybevex.Model.DataService dataSource = DataServiceController.GetDataService(ds.DataServiceGuid, sourceKey);
                    DbUtils.IsSource = false;
                    DataServiceController.Update(dataSource, destinationKey);
                    // IsSource is set back to true so that the data object lookup in the next loop
                    // header reads the source.
                    DbUtils.IsSource = true;

                    foreach (DataObject dataObject in DataObjectController.GetDataObjects(ds.DataServiceGuid))
                    {
                        DbUtils.IsSource = true;
                        List<KeyField> keyFields = KeyFieldController.GetKeyFields(dataObject.DataObjectGuid);
                        List<DisplayField> displayFields = DisplayFieldController.GetDisplayFields(dataObject.DataObjectGuid);
                        DbUtils.IsSource = false;

                        DataObjectController.Update(dataObject);

                        foreach (KeyField keyField in keyFields)
                        {
                            KeyFieldController.Update(keyField);
                        }
                        foreach (DisplayField displayField in displayFields)
                        {
                            DisplayFieldController.Update(displayField);
                        }
                    }
                }

                DbUtils.IsSource = true;
                List<DependencyItem> dataSourceDependecies = GetDataSourceDependecies(sourceUser.BusinessUnitGuid);
                DbUtils.IsSource = false;
                foreach (DependencyItem dataSourceDependency in dataSourceDependecies)
                {
                    UpdateDataSourceDependency(dataSourceDependency);
                }
            }
            catch (Exception ex)
            {
                syncResult.Success = false;
                syncResult.Message = "Failed to sync data sources: " + ex.Message;
            }
            return syncResult;
        }

        /// <summary>
        /// Content folders are read for the source user within the source business unit. Content
        /// items are read in both approval states. Each item row is written before its text or
        /// binary versions.
        /// </summary>
        private static EnvironmentSyncResult SyncContent(Talrarix.Model.Apis.SyncProperties syncProperties, Cybevex.Model.User sourceUser, Cybevex.Model.User destinationUser)
        {
            EnvironmentSyncResult syncResult = new EnvironmentSyncResult();
            syncResult.Success = true;
            syncResult.Message = string.Empty;
            try
            {
                //Content folders
                DbUtils.IsSource = true;
                ContentFolderCollection contentFolders = ContentFolderController.GetContentFolders(sourceUser.BusinessUnitGuid, sourceUser.UserGuid);
                DbUtils.IsSource = false;

                foreach (ContentFolder contentFolder in contentFolders)
                {
                    ContentFolderController.Update(contentFolder);
                }


                //Library Items
                DbUtils.IsSource = true;
                ContentItemCollection contentItems = ContentItemController.GetContentItems(sourceUser.BusinessUnitGuid, ApprovalState.Both);
                // LibraryService keeps its own source and destination switches, separate from
                // DbUtils. It is aimed at the same source and destination pair that Sync was
                // started with.
                LibraryService.IsSyncing = true;
                // This must come before the item loop, because each LibraryService read and write
                // below depends on these two values.
                LibraryService.SourceDB = DbUtils.SourceDB;
                LibraryService.DestinationDB = DbUtils.DestinationDB;
                foreach (ContentItem contentItem in contentItems)
                {
                    DbUtils.IsSource = false;
                    ContentItemController.Update(contentItem);

                    LibraryService.IsSource = true;
                    List<ContentVersion> versions = LibraryService.GetContentVersions(contentItem.ProviderName, contentItem.ContentItemGuid);
                    ContentVersion latestPublished = null;
                    // The latest published version is the approved version with the highest
                    // Version, and the first match is taken on a tie. For example, versions 1
                    // (Yes), 2 (Yes) and 3 (No) give version 2.
                    List<ContentVersion> publishedVersions = versions.Where(x => x.Approved == ApprovedState.Yes).ToList();
                    if (publishedVersions.Count > 0)
                    {
                        var maxVersion = publishedVersions.Max(x => x.Version);
                        latestPublished = publishedVersions.Where(x => x.Version == maxVersion).FirstOrDefault();
                    }

                    // The item's modifier is created in the destination when missing, in the same
                    // way as for projects.
                    UpdateUser(contentItem.ModifiedByGuid, destinationUser.BusinessUnitGuid);

                    // Text and binary data are copied only for items whose provider is "Cybevex"
                    // (case-insensitive). Other providers get only the item row and, for
                    // placeholders, their references.
                    if (contentItem.ProviderName.EqualsIgnoreCase("Cybevex"))
                    {
                        if (contentItem.ContentTypeId == ContentType.UnformattedText)
                        {
                            LibraryService.IsSource = true;
                            // The current text is read with DateTime.MaxValue and written under
                            // the latest published version number. When no version is published,
                            // the current text is not written and every version goes through the
                            // loop below.
                            string data = LibraryService.GetText(contentItem.ProviderName, contentItem.ContentItemGuid.ToString(), DateTime.MaxValue);
                            if (latestPublished != null)
                            {
                                LibraryService.IsSource = false;
                                LibraryService.SyncText(contentItem.ContentDataGuid, data, latestPublished.Version, contentItem.ModifiedDateUtc, contentItem.ModifiedByGuid);
                            }

                            foreach (ContentVersion version in versions)
                            {
                                // This is a reference comparison, so every version except the
                                // chosen object is copied with its own approval state. In the
                                // example above, versions 1 and 3 go through SyncVersionText.
                                if ((version != latestPublished))
                                {
                                    LibraryService.IsSource = true;
                                    string versionData = LibraryService.GetText(contentItem.ProviderName, contentItem.ContentItemGuid.ToString(), version.Version);
                                    LibraryService.IsSource = false;
                                    LibraryService.SyncVersionText(contentItem.ContentDataGuid, versionData, version.Version, version.ModifiedDateUtc, version.ModifiedByGuid, Convert.ToInt32(version.Approved));
                                }
                            }
                        }
                        else
                        {
                            LibraryService.IsSource = true;
                            // The current binary is fetched by ContentDataGuid. Older versions are
                            // fetched by item GUID string, ReferenceId and version number instead.
                            byte[] data = LibraryService.GetData(contentItem.ProviderName, contentItem.ContentDataGuid);
                            if (latestPublished != null)
                            {
                                LibraryService.IsSource = false;
                                LibraryService.SyncBinary(contentItem.ContentDataGuid, data, contentItem.Extension, latestPublished.Version, contentItem.ModifiedDateUtc, contentItem.ModifiedByGuid);
                            }

                            foreach (ContentVersion version in versions)
                            {
                                if ((version != latestPublished))
                                {
                                    LibraryService.IsSource = true;
                                    byte[] versionData = LibraryService.GetData(contentItem.ProviderName, contentItem.ContentItemGuid.ToString(), contentItem.ReferenceId, version.Version);
                                    LibraryService.IsSource = false;
                                    LibraryService.SyncVersionBinary(contentItem.ContentDataGuid, versionData, contentItem.Extension, version.Version, version.ModifiedDateUtc, version.ModifiedByGuid, Convert.ToInt32(version.Approved));
                                }
                            }
                        }
                    }

                    // Placeholders are copied for every document fragment, whatever its provider.
                    // Nothing is written when the source returns null.
                    if (contentItem.ContentTypeId == ContentType.DocumentFragment)
                    {
                        DbUtils.IsSource = true;
                        List<PlaceholderReference> placeholders = ContentItemController.GetContentItemPlaceholders(contentItem.ContentItemGuid);
                        if (placeholders != null)
                        {
                            DbUtils.IsSource = false;
                            ContentItemController.UpdatePlaceholders(contentItem.ContentItemGuid, placeholders);
                        }
                    }
                }

                DbUtils.IsSource = true;
                List<DependencyItem> contentLibraryDependencies = GetContentLibraryDependecies(sourceUser.BusinessUnitGuid);
                DbUtils.IsSource = false;
                foreach (DependencyItem contentLibraryDependency in contentLibraryDependencies)
                {
                    UpdateContentLibraryDependency(contentLibraryDependency);
                }

                // This runs only on success. When an exception skips it, Sync resets
                // LibraryService.IsSyncing on seeing the failure.
                LibraryService.IsSyncing = false;

            }
            catch (Exception ex)
            {
                syncResult.Success = false;
                syncResult.Message = "Failed to sync content: " + ex.Message;
            }
            return syncResult;
        }

        /// <summary>
        /// A user already in the destination is left untouched. Otherwise the user is copied from
        /// the source's active users, then from its deleted users. As a last resort a placeholder
        /// named "Unknown" is written with empty names and user ID 0. IsSource is false on every
        /// return.
        /// </summary>
        private static void UpdateUser(Guid userGuid, Guid businessUnit)
        {
            //Check for existing user
            DbUtils.IsSource = false;
            Cybevex.Model.User user = UserController.GetUser(userGuid);
            if (user != null)
            {
                return;
            }

            //If doesn't exist retrieve from source
            DbUtils.IsSource = true;
            user = UserController.GetUser(userGuid);
            DbUtils.IsSource = false;
            if (user != null)
            {
                UpdateUnknownUser(userGuid, user.Username, businessUnit, user.AddressDetails.FirstName, user.AddressDetails.LastName, user.AddressDetails.Email, user.UserId);
                return;
            }

            DbUtils.IsSource = true;
            DeletedUser deletedUser = UserController.GetDeletedUser(userGuid);
            DbUtils.IsSource = false;
            if (deletedUser != null)
            {
                UpdateUnknownUser(userGuid, deletedUser.Username, businessUnit, deletedUser.FirstName, deletedUser.LastName, deletedUser.Email, deletedUser.UserID);
                return;
            }

            //Otherwise insert user as unknown.
            UpdateUnknownUser(userGuid, "Unknown", businessUnit, string.Empty, string.Empty, string.Empty, 0);
        }

        /// <summary>
        /// Reads whichever side IsSource currently selects, and callers set it true first. The
        /// result is empty when no rows match.
        /// </summary>
        private static List<Cybevex.Model.DependencyItem> GetContentLibraryDependecies(Guid businessUnitGuid)
        {
            List<Cybevex.Model.DependencyItem> retVal = new List<Cybevex.Model.DependencyItem>();
            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetContentLibraryDependencies(DbUtils.Conn(), businessUnitGuid))
            {
                while (dr.Read())
                {
                    Cybevex.Model.DependencyItem contentLibraryDependency = new Cybevex.Model.DependencyItem();
                    FillContentLibraryDependency(contentLibraryDependency, dr);
                    retVal.Add(contentLibraryDependency);
                }
            }

            return retVal;
        }

        /// <summary>
        /// Each row gives one template GUID and version and the data object it depends on.
        /// </summary>
        private static List<Cybevex.Model.DependencyItem> GetDataSourceDependecies(Guid businessUnitGuid)
        {
            List<Cybevex.Model.DependencyItem> retVal = new List<Cybevex.Model.DependencyItem>();
            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetDataSourceDependencies(DbUtils.Conn(), businessUnitGuid))
            {
                while (dr.Read())
                {
                    Cybevex.Model.DependencyItem dataSourceDependency = new Cybevex.Model.DependencyItem();
                    FillDataSourceDependency(dataSourceDependency, dr);
                    retVal.Add(dataSourceDependency);
                }
            }

            return retVal;
        }

        /// <summary>
        /// The source ProjectId and ProjectGuid are kept. The business unit is replaced by the
        /// destination user's.
        /// </summary>
        private static void UpdateProject(Model.Project project, Model.User destinationUser)
        {
            Cybevex.Dal.DataService.Instance().UpdateProjectSync(
                DbUtils.Conn(),
                project.ProjectId,
                project.Name,
                project.ProjectTypeId,
                project.ProjectGuid,
                project.Version,
                null,
                null,
                destinationUser.BusinessUnitGuid,
                project.SupplierGuid, null, project.ModifiedDateUtc, project.ModifiedByGuid, project.CurrentVersionComment, null, project.IsMajorVersion, (int)project.FeatureFlags, null);
        }

        /// <summary>
        /// Writes to whichever side IsSource selects, and SyncProjects sets it false before
        /// calling.
        /// </summary>
        private static void UpdateProjectVersion(Model.ProjectVersion projectVersion, Model.User destinationUser)
        {
            //Call this just to ensure that the content source has been got correctly. There are times when it's not, because we're in the middle of syncing.
            try
            {
                UserController.GetUser(Guid.NewGuid());
            }
            catch
            {
            }

            Cybevex.Dal.DataService.Instance().UpdateProjectVersionSync(
                DbUtils.Conn(),
                projectVersion.Version,
                projectVersion.ProjectGuid,
                projectVersion.ModifiedDateUtc,
                projectVersion.ModifiedBy, null, //LastWizard
                projectVersion.Comment, projectVersion.IsMajorVersion, projectVersion.FeatureFlagsValue, null);
        }



        /// <summary>
        /// formatTypeId receives a file extension string from SyncProjects.
        /// </summary>
        private static void UpdateTemplateFileVersion(System.Guid templateGuid, Guid fileGuid, byte[] binary, string templateVersion, string formatTypeId)
        {
            Cybevex.Dal.DataService.Instance().UpdateTemplateFileVersionSync(
                DbUtils.Conn(), templateGuid, fileGuid, binary,
                templateVersion, formatTypeId);
        }

        /// <summary>
        /// Writes one link between a template version and a content library item.
        /// </summary>
        private static void UpdateContentLibraryDependency(DependencyItem dataSourceDependency)
        {
            Cybevex.Dal.DataService.Instance().UpdateContentLibraryDependency(DbUtils.Conn(), dataSourceDependency.TemplateGuid, dataSourceDependency.Version, dataSourceDependency.DependencyGuid);
        }

        private static void UpdateDataSourceDependency(DependencyItem dataSourceDependency)
        {
            Cybevex.Dal.DataService.Instance().UpdateDataSourceDependency(DbUtils.Conn(), dataSourceDependency.TemplateGuid, dataSourceDependency.Version, dataSourceDependency.DependencyGuid);
        }

        /// <summary>
        /// The category keeps its CategoryId and Name but is stored under the given business unit.
        /// </summary>
        private static void UpdateCategory(Cybevex.Model.Category category, System.Guid businessUnitGuid)
        {
            Cybevex.Dal.DataService.Instance().UpdateCategorySync(
                DbUtils.Conn(), businessUnitGuid, category.CategoryId, category.Name);
        }

        /// <summary>
        /// The dependency GUID comes from the Data_Object_Guid column. The content variant below
        /// uses Content_Object_Guid instead.
        /// </summary>
        private static void FillDataSourceDependency(DependencyItem dataSourceDependency,
            System.Data.Common.DbDataReader dr)
        {
            dataSourceDependency.TemplateGuid = DbUtils.ToGuid(dr["Template_Guid"]);
            dataSourceDependency.Version = dr["Template_Version"].ToString();
            dataSourceDependency.DependencyGuid = DbUtils.ToGuid(dr["Data_Object_Guid"]);
        }

        private static void FillContentLibraryDependency(DependencyItem contentLibraryDependency,
           System.Data.Common.DbDataReader dr)
        {
            contentLibraryDependency.TemplateGuid = DbUtils.ToGuid(dr["Template_Guid"]);
            contentLibraryDependency.Version = dr["Template_Version"].ToString();
            contentLibraryDependency.DependencyGuid = DbUtils.ToGuid(dr["Content_Object_Guid"]);
        }

        private static void UpdateUnknownUser(Guid userGuid, string username, Guid businessUnit, string firstName, string lastName, string email, int userId)
        {
            Cybevex.Dal.DataService.Instance().UpdateUnknownUser(DbUtils.Conn(), userGuid, username, businessUnit, firstName, lastName, email, userId);
        }

        /// <summary>
        /// The group GUID is passed by reference. Whatever the call leaves in it is copied back
        /// into pg.
        /// </summary>
        private static void SyncProjectGroup(Model.ProjectGroup pg)
        {
            Guid guid = pg.ProjectGroupGuid;
            Cybevex.Dal.DataService.Instance().SyncProjectGroup(DbUtils.Conn(), pg.ProjectGroupId, ref guid,
            pg.HelpText,
            pg.AllowPreview,
            pg.FinishText,
            pg.PostGenerateText,
            pg.UpdateDocumentFields,
            pg.EnforceValidation,
            pg.HideNavigationPane,
            pg.EnforceAvailabilityPeriod,
            pg.PublishStartDate,
            pg.PublishFinishDate,
            pg.ContentGuid,
            pg.LayoutGuid,
            pg.ContentVersion,
            pg.LayoutVersion,
            pg.FolderGuid, pg.ShowFormActivity, pg.MatchProjectVersion);
            pg.ProjectGroupGuid = guid;
        }
    }
}

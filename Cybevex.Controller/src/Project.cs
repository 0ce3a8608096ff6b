/*
 * Loads, lists, saves and deletes project groups through the data service singleton, mapping
 * reader columns onto ProjectGroup and ProjectListItem models. Single-group reads go through
 * PopulateGroup, which may swap in a translated name, and then attach the group's skin. List reads
 * go through ParseProjects or inline loops that skip rows without a name. Access checks test
 * whether the group is in the user's bound project list, and the guest variants first resolve the
 * business unit's guest user and refuse when it is disabled. The troubleshooting methods combine
 * the group's stored flag, a configuration setting and the tenant licence to pick a message level.
 */
using Microsoft.Extensions.Configuration;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using Microsoft.Practices.ServiceLocation;
using System.Xml.Linq;
using Cybevex.Common;
using Talrarix.Encryption;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    using License = Cybevex.Model.License;

    public class TooManyDSForBasicException : Exception
    {
        public TooManyDSForBasicException() { }
    }

    public class ProjectGroupController
    {
        /// <summary>
        /// Returns null when the reader yields no row; otherwise only the first row is mapped. The
        /// skin is fetched after mapping, while the reader is still open, and bypassSkinCache is
        /// handed straight to SkinController. A non-null language makes PopulateGroup look up a
        /// translated name.
        /// </summary>
        public static ProjectGroup GetProjectGroup(Guid projectGroupGuid, bool bypassSkinCache = false, string language = null)
        {
            ProjectGroup projectGroupInfo = null;

            using (DbDataReader dr = DataService.Instance().GetProjectGroup(DbUtils.Conn(), projectGroupGuid))
            {
                if (dr.Read())
                {
                    projectGroupInfo = PopulateGroup(dr, language);

                    projectGroupInfo.Skin = SkinController.GetProjectGroupSkin(projectGroupInfo.ProjectGroupGuid, bypassSkinCache);
                }
            }

            return projectGroupInfo;
        }

        /// <summary>
        /// Both the standard and the mobile logo are set to empty arrays rather than null before
        /// the skin is serialised. The complete skin XML is then written back under the skin's own
        /// ProjectGroupGuid, so every other skin setting is saved again too.
        /// </summary>
        public static void RemoveSkinLogo(Skin skin, string size = "large")
        {
            skin.Logo = new byte[0];
            skin.LogoMobile = new byte[0];

            XDocument skinXml = SkinController.GetXDocSkin(skin);
            DataService.Instance().UpdateProjectGroupSkin(DbUtils.Conn(), skin.ProjectGroupGuid, skinXml.ToString());
        }

        /// <summary>
        /// Maps the current row of dr, so the caller must already have called Read and got true.
        /// Column names differ from property names; for example Template_Name feeds Name and
        /// EnforcePublishPeriod feeds EnforceAvailabilityPeriod.
        /// </summary>
        private static ProjectGroup PopulateGroup(DbDataReader dr, string language)
        {
            ProjectGroup projectGroupInfo = new ProjectGroup();

            projectGroupInfo.Name = dr["Template_Name"].ToString();
            projectGroupInfo.ProjectGroupGuid = DbUtils.ToGuid(dr["Template_Group_Guid"]);
            projectGroupInfo.ProjectGroupId = DbUtils.ToInt(dr["Template_Group_ID"]);
            projectGroupInfo.HelpText = dr["TemplateGroup_HelpText"].ToString();
            projectGroupInfo.AllowPreview = DbUtils.ToBool(dr["AllowPreview"]);
            projectGroupInfo.AllowRestart = DbUtils.ToBool(dr["AllowRestart"]);
            projectGroupInfo.AllowSave = DbUtils.ToBool(dr["AllowSave"]);
            projectGroupInfo.PostGenerateText = dr["PostGenerateText"].ToString();
            projectGroupInfo.FinishText = dr["WizardFinishText"].ToString();
            projectGroupInfo.UpdateDocumentFields = DbUtils.ToBool(dr["UpdateDocumentFields"]);
            projectGroupInfo.EnforceValidation = DbUtils.ToBool(dr["EnforceValidation"]);
            projectGroupInfo.HideNavigationPane = DbUtils.ToBool(dr["HideNavigationPane"]);
            projectGroupInfo.EnforceAvailabilityPeriod = DbUtils.ToBool(dr["EnforcePublishPeriod"]);
            projectGroupInfo.ShowFormActivity = DbUtils.ToBool(dr["ShowFormActivity"]);
            projectGroupInfo.MatchProjectVersion = DbUtils.ToBool(dr["MatchProjectVersion"]);

            // Publish dates are read only when the period is enforced. Otherwise they keep the
            // model's defaults, and Update later sends those defaults back.
            if (projectGroupInfo.EnforceAvailabilityPeriod)
            {
                projectGroupInfo.PublishStartDate = DbUtils.ToNullableDate(dr["PublishStartDate"]);
                projectGroupInfo.PublishFinishDate = DbUtils.ToNullableDate(dr["PublishFinishDate"]);
            }
            projectGroupInfo.OfflineDataSources = DbUtils.ToBool(dr["OfflineDataSources"]);
            projectGroupInfo.LogPageTransition = DbUtils.ToBool(dr["LogPageTransition"]);
            projectGroupInfo.ContentGuid = DbUtils.ToGuid(dr["Template_Guid"]);
            projectGroupInfo.LayoutGuid = DbUtils.ToNullableGuid(dr["Layout_Guid"]);
            projectGroupInfo.FolderGuid = DbUtils.ToGuid(dr["Folder_Guid"]);
            // The column is a boolean, so only FullMessages or NoTroubleshooting can come from the
            // database; HalfMessages is chosen later by TroubleshootingType.
            projectGroupInfo.TroubleshootingMode = DbUtils.ToBool(dr["TroubleshootingMode"]) ? Model.TroubleshootingType.FullMessages : Model.TroubleshootingType.NoTroubleshooting;
            projectGroupInfo.IsHomePage = DbUtils.ToBool(dr["IsHomePage"]);

            // DBNull is turned into null explicitly because DBNull.ToString() returns an empty
            // string, and callers would then see "" instead of no version.
            if (dr["Template_Version"] == DBNull.Value)
                projectGroupInfo.ContentVersion = null;
            else
                projectGroupInfo.ContentVersion = dr["Template_Version"].ToString();

            if (dr["Layout_Version"] == DBNull.Value)
                projectGroupInfo.LayoutVersion = null;
            else
                projectGroupInfo.LayoutVersion = dr["Layout_Version"].ToString();

            // The translation is looked up by content guid and content version, so both must
            // already be filled in above. If no translation row exists, the name from
            // Template_Name is kept.
            if (language != null)
            {
                using (var translationReader = DataService.Instance().GetProjectTranslation(
                    DbUtils.Conn(),
                    projectGroupInfo.ContentGuid,
                    projectGroupInfo.ContentVersion,
                    language))
                {                                       
                    if (translationReader.Read())
                    {
                        projectGroupInfo.Name = translationReader["Name"].ToString();
                    }
                }
            }

            return projectGroupInfo;
        }

        /// <summary>
        /// Takes separate folder and project search strings; rows are mapped by the same
        /// ParseProjects as the searchTerm overload.
        /// </summary>
        public static List<ProjectListItem> GetProjectGroupsFolderList(Guid userGuid, string foldersearch, string projectsearch)
        {
            using (var reader = DataService.Instance().GetProjectGroupsFolderList(DbUtils.Conn(), userGuid, foldersearch, projectsearch))
            {
                return ParseProjects(reader);
            }
        }

        public static List<ProjectListItem> GetProjectGroupsFolderList(Guid userGuid, string searchTerm, bool homePageOnly = false)
        {
            using (var reader = DataService.Instance().GetProjectGroupsFolderList(DbUtils.Conn(), userGuid, searchTerm, homePageOnly))
            {
                return ParseProjects(reader);
            }
        }

        /// <summary>
        /// Requests home-page-only groups with an empty search term and returns the first one in
        /// the order the data service gives them. Returns null when there are none.
        /// </summary>
        public static ProjectListItem GetHomePageDashboard(Guid userGuid)
        {
            var result = GetProjectGroupsFolderList(userGuid, "", true);
            if (result.Count > 0)
            {
                return result.First();
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Rows whose Template_Name is DBNull or empty are skipped, because DBNull.ToString() gives
        /// "". FeatureFlags is a direct unboxing cast, so that column must hold a value of the
        /// enum's underlying type; DBNull there throws InvalidCastException.
        /// </summary>
        private static List<ProjectListItem> ParseProjects(DbDataReader dr)
        {
            var projectsList = new List<ProjectListItem>();
            while (dr.Read())
            {
                string projectName = dr["Template_Name"].ToString();

                if (string.IsNullOrEmpty(projectName) == false)
                {

                    ProjectListItem projectGroupInfo = new ProjectListItem();
                    projectGroupInfo.Id = DbUtils.ToInt(dr["Template_Group_Id"]);
                    projectGroupInfo.ProjectGroupGuid = DbUtils.ToGuid(dr["Template_Group_Guid"]);
                    projectGroupInfo.FolderName = dr["Folder_Name"].ToString();
                    projectGroupInfo.Name = projectName;
                    projectGroupInfo.HelpText = dr["TemplateGroup_HelpText"].ToString();
                    projectGroupInfo.FeatureFlags = (ProjectFeatureFlag)dr["FeatureFlags"];

                    projectsList.Add(projectGroupInfo);
                }
            }

            return projectsList;
        }

        public static ProjectGroupCollection GetProjectGroupsByFolder(Guid folderGuid)
        {
            return GetProjectGroupsByFolder(folderGuid, false);
        }

        /// <summary>
        /// Several rows may share one group. A new group starts only when Template_Group_Guid
        /// differs from the previous row's, so only adjacent repeats merge. For example, guids A,
        /// A, B, A produce three groups: A, B, A. Only name, ids, help text and content/layout
        /// guids are filled.
        /// </summary>
        public static ProjectGroupCollection GetProjectGroupsByFolder(Guid folderGuid, bool includeRestricted)
        {
            ProjectGroupCollection projectGroups = new ProjectGroupCollection();
            // Starting at Guid.Empty means the first row with a non-empty group guid always opens
            // a group.
            Guid currentGroup = Guid.Empty;

            using (DbDataReader dr = DataService.Instance().GetProjectGroupsByFolder(DbUtils.Conn(), folderGuid, includeRestricted))
            {
                while (dr.Read())
                {
                    if (currentGroup != DbUtils.ToGuid(dr["Template_Group_Guid"]))
                    {
                        ProjectGroup group = new ProjectGroup();
                        currentGroup = DbUtils.ToGuid(dr["Template_Group_Guid"]);
                        group.Name = dr["Template_Name"].ToString();
                        group.ProjectGroupGuid = DbUtils.ToGuid(dr["Template_Group_Guid"]);
                        group.ProjectGroupId = DbUtils.ToInt(dr["Template_Group_ID"]);
                        group.HelpText = dr["TemplateGroup_HelpText"].ToString();

                        group.ContentGuid = DbUtils.ToGuid(dr["Template_Guid"]);
                        group.LayoutGuid = DbUtils.ToNullableGuid(dr["Layout_Guid"]);

                        projectGroups.Add(group);
                    }
                }
            }
            return projectGroups;
        }

        /// <summary>
        /// Every item gets the fixed folder name " Recent Documents", with a leading space, and
        /// carries the Log_Guid of that run.
        /// </summary>
        public static List<ProjectListItem> GetRecent(Guid userGuid, string projectsearch)
        {
            List<ProjectListItem> projectsList = new List<ProjectListItem>();

            using (DbDataReader dr = DataService.Instance().GetRecentProjectGroupsFolderList(DbUtils.Conn(), userGuid, projectsearch))
            {
                while (dr.Read())
                {
                    // DBNull is tested before ToString so a null name is treated the same as an
                    // empty one.
                    if (dr["Template_Name"] != DBNull.Value && !string.IsNullOrEmpty(dr["Template_Name"].ToString()))
                    {
                        ProjectListItem projectGroupInfo = new ProjectListItem();
                        projectGroupInfo.Id = DbUtils.ToInt(dr["Template_Group_Id"]);
                        // The group guid is parsed from text with new Guid, which throws
                        // FormatException if the value is not a guid.
                        projectGroupInfo.ProjectGroupGuid = new Guid(dr["Template_Group_Guid"].ToString());
                        projectGroupInfo.FolderName = " Recent Documents";
                        projectGroupInfo.Name = dr["Template_Name"].ToString();
                        projectGroupInfo.HelpText = dr["TemplateGroup_HelpText"].ToString();
                        projectGroupInfo.LogGuid = DbUtils.ToGuid(dr["Log_Guid"]);
                        projectsList.Add(projectGroupInfo);
                    }
                }
            }
            return projectsList;
        }

        /// <summary>
        /// A missing skin is saved as an empty string rather than left out. Troubleshooting is
        /// stored as a boolean, so HalfMessages and FullMessages are both saved as true and read
        /// back as FullMessages.
        /// </summary>
        public static void Update(ProjectGroup projectGroupInfo)
        {
            string skinXml = string.Empty;

            if (projectGroupInfo.Skin != null)
            {
                skinXml = SkinController.GetXDocSkin(projectGroupInfo.Skin).ToString();
            }

            // The guid is passed by ref. Whatever value the data service leaves in it is copied
            // back onto the model after the call.
            Guid projectGroupGuid = projectGroupInfo.ProjectGroupGuid;
            DataService.Instance().UpdateProjectGroup(DbUtils.Conn(),
                ref projectGroupGuid,
                projectGroupInfo.HelpText,
                projectGroupInfo.AllowPreview,
                projectGroupInfo.AllowRestart,
                projectGroupInfo.FinishText,
                projectGroupInfo.PostGenerateText,
                projectGroupInfo.UpdateDocumentFields,
                projectGroupInfo.EnforceValidation,
                projectGroupInfo.HideNavigationPane,
                projectGroupInfo.EnforceAvailabilityPeriod,
                projectGroupInfo.PublishStartDate,
                projectGroupInfo.PublishFinishDate,
                projectGroupInfo.ContentGuid,
                projectGroupInfo.LayoutGuid,
                projectGroupInfo.ContentVersion,
                projectGroupInfo.LayoutVersion,
                projectGroupInfo.FolderGuid,
                projectGroupInfo.ShowFormActivity,
                projectGroupInfo.MatchProjectVersion,
                projectGroupInfo.OfflineDataSources,
                projectGroupInfo.LogPageTransition,
                skinXml,
                projectGroupInfo.AllowSave,
                projectGroupInfo.IsHomePage,
                projectGroupInfo.TroubleshootingMode != Model.TroubleshootingType.NoTroubleshooting);
            projectGroupInfo.ProjectGroupGuid = projectGroupGuid;
        }

        public static void Delete(Guid id)
        {
            DataService.Instance().DeleteProjectGroup(DbUtils.Conn(), id);
        }

        public static Guid IdToGuid(int id)
        {
            return DataService.Instance().ProjectGroupIdToGuid(DbUtils.Conn(), id);
        }

        /// <summary>
        /// Access means the group appears in the list from DataBinding.BindProjectList with an
        /// empty search and "Name" ordering. The whole list is built on every call.
        /// </summary>
        public static bool HasAccess(Guid projectGroupGuid, Guid userGuid)
        {
            var result = DataBinding.BindProjectList(userGuid, "", "Name")
                .Any(project => (project.ProjectGroupGuid == projectGroupGuid));
            return result;
        }

        /// <summary>
        /// A disabled guest user is refused before any list is loaded; otherwise the guest's own
        /// user guid goes through HasAccess.
        /// </summary>
        public static bool HasAccessGuest(Guid projectGroupGuid, Guid businessUnitGuid)
        {
            User guestUser = UserController.GetGuestUser(businessUnitGuid);

            if (guestUser.IsDisabled)
            {
                return false;
            }
            else
            {
                return HasAccess(projectGroupGuid, guestUser.UserGuid);
            }        
        }

        /// <summary>
        /// The search results are checked again for an exact, case-insensitive match on both folder
        /// and project name. The first matching item is returned, or null if none matches.
        /// </summary>
        public static ProjectListItem GetProjectGroupByFolderAndName(Guid userGuid, string folder, string project)
        {
            var projects = GetProjectGroupsFolderList(userGuid, folder, project);
            foreach (var item in projects)
            {
                if (item.FolderName.Equals(folder, StringComparison.OrdinalIgnoreCase) 
                    && item.Name.Equals(project, StringComparison.OrdinalIgnoreCase))
                {
                    return item;
                }
            }
            return null;
        }

        /// <summary>
        /// Returns null for a disabled guest, the same result as a failed lookup.
        /// </summary>
        public static ProjectListItem GetProjectGroupByFolderAndNameGuest(Guid businessUnitGuid, string folder, string project)
        {
            User guestUser = UserController.GetGuestUser(businessUnitGuid);

            if (guestUser.IsDisabled)
            {
                return null;
            }
            
            return GetProjectGroupByFolderAndName(guestUser.UserGuid, folder, project);
        }

        /// <summary>
        /// The reader is returned open, so the caller owns it and must dispose it.
        /// </summary>
        public static DbDataReader GetPublishedProjects(Guid userGuid)
        {
            return DataService.Instance().GetPublishedProjects(DbUtils.Conn(), userGuid);
        }

        public static bool CheckReadOnly(Guid id, Guid userGuid)
        {
            return DataService.Instance().CheckReadOnly(DbUtils.Conn(), id, userGuid);
        }

        public static Model.TroubleshootingMode TroubleshootingMode(Guid projectGroupGuid, Guid businessUnitGuid)
        {
            return new Model.TroubleshootingMode(TroubleshootingType(projectGroupGuid, businessUnitGuid));
        }

        /// <summary>
        /// Uses only the group's guid, so the group is read from the database again inside
        /// TroubleshootingType.
        /// </summary>
        public static Model.TroubleshootingMode TroubleshootingMode(ProjectGroup projectGroup, Guid businessUnitGuid)
        {
            return TroubleshootingMode(projectGroup.ProjectGroupGuid, businessUnitGuid);
        }

        /// <summary>
        /// Returns NoTroubleshooting unless the group has troubleshooting on. A config flag set to
        /// true forces FullMessages; otherwise two licence types give FullMessages and all others
        /// give HalfMessages. An unparsable setting is treated as false. The group must exist, or
        /// projectGroup is null here.
        /// </summary>
        public static TroubleshootingType TroubleshootingType(Guid projectGroupGuid, Guid businessUnitGuid)
        {
            var projectGroup = ProjectGroupController.GetProjectGroup(projectGroupGuid);
            if (projectGroup.TroubleshootingMode == Model.TroubleshootingType.NoTroubleshooting)
            {
                return Model.TroubleshootingType.NoTroubleshooting;
            }

            var config = ServiceLocator.Current.GetInstance<IConfigurationRoot>();
            // The key uses ':' as the section separator of Microsoft.Extensions.Configuration. A
            // missing key also makes TryParse fail, so the check falls through to the licence.
            if (bool.TryParse(config["AppSettings:ShowDatasourceTroubleshootingErrors"], out var forceErrorTroubleshootingType) && forceErrorTroubleshootingType == true)
            {
                return Model.TroubleshootingType.FullMessages;
            }
            else
            {
                License license = LicenseController.GetLicense(businessUnitGuid);

                if (license.Type == LicenseType.UL2018Plus || license.Type == LicenseType.AdvTrial15Day)
                {
                    return Model.TroubleshootingType.FullMessages;

                }
                else
                {
                    return Model.TroubleshootingType.HalfMessages;                    
                }                
            }
        }
    }
}

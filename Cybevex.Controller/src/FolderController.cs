/*
 * Loads, saves and deletes a business unit's folders through the data service, mapping each reader
 * row to a Folder via FillFolder. It also checks whether a folder name clashes within the unit. A
 * further check decides whether a group's folder change fits project license limits, testing the
 * anonymous case before the internal one.
 */
using System.Data;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    using License = Cybevex.Model.License;

    public class FolderController
    {
        public static Folder GetFolder(System.Guid folderGuid)
        {
            // Stays null when no row matches folderGuid.
            Folder folderInfo = null;
            using (IDataReader dr = DataService.Instance().GetFolder(DbUtils.Conn(), folderGuid))
            {
                if (dr.Read())
                {
                    folderInfo = new Folder();
                    FillFolder(folderInfo, dr);
                }
            }
            return folderInfo;
        }

        public static FolderCollection GetFolders(System.Guid businessUnitGuid)
        {
            FolderCollection folders = new FolderCollection();
            using (IDataReader dr = DataService.Instance().GetFolders(DbUtils.Conn(), businessUnitGuid))
            {
                while (dr.Read())
                {
                    Folder folderInfo = new Folder();
                    FillFolder(folderInfo, dr);
                    folders.Add(folderInfo);
                }
            }
            return folders;
        }

        public static void Update(Folder folderInfo)
        {
            // The key goes by ref so that a key set by the data service is copied back onto
            // folderInfo.
            System.Guid newKey = folderInfo.FolderGuid;
            DataService.Instance().UpdateFolder(DbUtils.Conn(), ref newKey, folderInfo.Name, folderInfo.BusinessUnitGuid);
            folderInfo.FolderGuid = newKey;
        }

        public static void Delete(System.Guid id)
        {
            DataService.Instance().DeleteFolder(DbUtils.Conn(), id);
        }

        /// <summary>
        /// Loads every folder in the unit and compares names ignoring case, skipping existingGuid
        /// so an edited folder doesn't clash with itself. For example, "Reports" against an
        /// existing "reports" with another Guid is a duplicate.
        /// </summary>
        public static bool IsDuplicate(System.Guid businessUnitGuid, System.Guid existingGuid, string newFolder)
        {
            bool isDuplicate = false;
            FolderCollection objList = GetFolders(businessUnitGuid);
            foreach (Folder folder in objList)
            {
                if (string.Equals(folder.Name, newFolder, System.StringComparison.OrdinalIgnoreCase) &&
                    folder.FolderGuid != existingGuid)
                {
                    isDuplicate = true;
                    break;
                }
            }
            return isDuplicate;
        }

        /// <summary>
        /// A check fails when the license lacks unlimited projects of that kind, the group check
        /// returns true, the folder check returns false, and LicenseController reports no project
        /// available for the folder's current count. Short-circuiting means the count is only
        /// queried when the earlier conditions hold.
        /// </summary>
        public static bool IsProjectLicenseAvailable(System.Guid businessUnitGuid, Group group, System.Guid folderGuid, ref string displayMessageAnonymous, ref string displayMessageInternal)
        {

            License thisLicense = LicenseController.GetLicense(businessUnitGuid);
            if (!thisLicense.HasUnlimitedAnonymousProjects &&
                UserController.CheckUserAccessByGroup(group.GroupGuid, true) &&
                !UserController.CheckUserAccessByFolder(folderGuid, true) &&
                    !LicenseController.IsProjectLicenseAvailable(businessUnitGuid, true, ProjectController.GetProjectCount(folderGuid, System.Guid.Empty, true)))
            {
                // The group name plus ", " is appended so callers can gather names over several
                // groups. Returning here skips the internal check.
                displayMessageAnonymous = displayMessageAnonymous + group.Name + ", ";
                return false;

            }


            if (!thisLicense.HasUnlimitedInternalProjects &&
                UserController.CheckUserAccessByGroup(group.GroupGuid, false) &&
                !UserController.CheckUserAccessByFolder(folderGuid, false) &&
                   !LicenseController.IsProjectLicenseAvailable(businessUnitGuid, false, ProjectController.GetProjectCount(folderGuid, System.Guid.Empty, false)))
            {
                displayMessageInternal = displayMessageInternal + group.Name + ", ";
                return false;
            }

            return true;
        }

        /// <summary>
        /// Reads the Folder_Guid, Business_Unit_Guid and Folder_Name columns, so every reader
        /// passed in must supply them.
        /// </summary>
        private static void FillFolder(Folder folderInfo, IDataReader dr)
        {
            folderInfo.FolderGuid = DbUtils.ToGuid(dr["Folder_Guid"]);
            folderInfo.BusinessUnitGuid = DbUtils.ToGuid(dr["Business_Unit_Guid"]);
            folderInfo.Name = dr["Folder_Name"].ToString();
        }
    }
}

/*
 * Loads content folders from the data service into ContentFolder objects and writes folder changes
 * back. Each loaded folder also records whether the given user may edit it. Every read sends its
 * reader rows through FillFolder, which maps the columns and then calls UserCanEdit, so each
 * loaded folder with a non-empty key costs one extra access query. GetContentFoldersByUser and
 * IsDuplicate both build on GetContentFolders and filter the result in memory.
 */
using System;
using System.Data.Common;
using Cybevex.Dal;
using Cybevex.Model;

namespace Cybevex.Controller
{
    public class ContentFolderController
    {
        public static ContentFolder GetContentFolder(Guid? folderGuid, Guid userGuid)
        {
            ContentFolder folderInfo = new ContentFolder();
            // When no folder key is given (null or Guid.Empty), no query runs and an empty
            // ContentFolder with default fields is returned rather than null.
            if (folderGuid.HasValue && folderGuid != null && folderGuid != Guid.Empty)
            {
                using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetContentFolder(DbUtils.Conn(), (Guid)folderGuid))
                {
                    if (dr.Read())
                    {
                        FillFolder(folderInfo, userGuid, dr);
                    }
                    else
                    {
                        // A key that matches no row returns null, unlike the no-key case above, so
                        // callers must handle both outcomes.
                        return null;
                    }
                }
            }

            return folderInfo;
        }
        
        public static ContentFolder GetContentFolderByName(string folderName, Guid businessUnitGuid, Guid userGuid)
        {
            ContentFolder folderInfo = new ContentFolder();
            // Unlike GetContentFolder, a name with no matching row still returns a new empty
            // ContentFolder, never null; only the first matching row is used.
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetContentFolderByName(DbUtils.Conn(), folderName, businessUnitGuid))
            {
                if (dr.Read())
                {
                    FillFolder(folderInfo, userGuid, dr);
                }
            }

            return folderInfo;
        }

        public static ContentFolderCollection GetContentFolders(Guid businessUnitGuid, Guid userGuid)
        {
            ContentFolderCollection folders = new ContentFolderCollection();
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetContentFolders(DbUtils.Conn(), businessUnitGuid))
            {
                while (dr.Read())
                {
                    ContentFolder folderInfo = new ContentFolder();
                    FillFolder(folderInfo, userGuid, dr);
                    folders.Add(folderInfo);
                }
            }
            return folders;
        }

        public static ContentFolderCollection GetContentFoldersByUser(Guid businessUnitGuid, Guid userGuid)
        {
            var editableFolders = new ContentFolderCollection();

            // CanEdit was already set for each folder by FillFolder, so this loop only filters and
            // makes no further queries.
            var allFolders = GetContentFolders(businessUnitGuid, userGuid);

            foreach (var folder in allFolders)
            {
                if (folder.CanEdit)
                    editableFolders.Add(folder);
            }

            return editableFolders;
        }

        public static void Update(ContentFolder folderInfo)
        {
            Guid folderGuid = folderInfo.FolderGuid;
            // The key is passed by reference, and whatever value the data layer leaves in it is
            // copied back onto folderInfo, so callers can read the resulting key after the call.
            Cybevex.Dal.DataService.Instance().UpdateContentFolder(DbUtils.Conn(), ref folderGuid, folderInfo.Name, folderInfo.BusinessUnitGuid, folderInfo.ParentFolderGuid);
            folderInfo.FolderGuid = folderGuid;
        }

        public static void Delete(Guid id)
        {
            Cybevex.Dal.DataService.Instance().DeleteContentFolder(DbUtils.Conn(), id);
        }

        public static bool UserCanEdit(Guid? contentFolderGuid, Guid userGuid)
        {
            // A missing or empty folder key always counts as editable without touching the
            // database.
            if (contentFolderGuid == null || contentFolderGuid == Guid.Empty)
            {
                return true;
            }

            return Cybevex.Dal.DataService.Instance().ContentFolderUserHasAccess(DbUtils.Conn(), contentFolderGuid, userGuid);
        }

        private static void FillFolder(ContentFolder folderInfo, Guid userGuid, DbDataReader dr)
        {
            folderInfo.FolderGuid = DbUtils.ToGuid(dr["FolderGuid"]);
            folderInfo.BusinessUnitGuid = DbUtils.ToGuid(dr["BusinessUnitGuid"]);
            folderInfo.Name = dr["FolderName"].ToString();
            folderInfo.ParentFolderGuid = DbUtils.ToGuid(dr["ParentFolderGuid"]);

            // This must run after FolderGuid is set above, because the access check is made
            // against that key.
            folderInfo.CanEdit = UserCanEdit(folderInfo.FolderGuid, userGuid);
        }

        public static int ContentItemCount(Guid folderGuid)
        {
            return Cybevex.Dal.DataService.Instance().ContentFolderContentItemCount(DbUtils.Conn(), folderGuid);
        }

        public static int ProjectCount(Guid folderGuid)
        {
            return Cybevex.Dal.DataService.Instance().ContentFolderProjectCount(DbUtils.Conn(), folderGuid);
        }

        public static bool IsDuplicate(Guid businessUnitGuid, Guid userGuid, Guid existingFolderGuid, string newFolderName)
        {
            // Only the new name is trimmed; stored names are compared as they are, and a null
            // newFolderName throws here.
            newFolderName = newFolderName.Trim();

            var allFolders = GetContentFolders(businessUnitGuid, userGuid);

            foreach (var folder in allFolders)
            {   
                //If not this folder, and the name is the same, then yes! Is a duplicate
                if (string.Equals(folder.Name, newFolderName, StringComparison.CurrentCultureIgnoreCase) && folder.FolderGuid != existingFolderGuid)
                    return true;
            }

            // Example: renaming folder A to " reports " is a duplicate if any other folder is
            // named "Reports", but not if A itself is the only folder with that name.
            return false;
        }
    }
}

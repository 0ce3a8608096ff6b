/*
 * Reads and writes links between folders and groups through the data layer, in two parallel sets:
 * plain folder groups and content folder groups. Reads map each reader row through FillFolderGroup
 * into a FolderGroup and collect the results. Updates pass the folder Guid by ref and copy back
 * whatever key the data layer returns. Each method gets its connection from DbUtils.Conn().
 */
using System;
using System.Data;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    public class FolderGroupController
    {
        public static FolderGroupCollection GetFolderGroups(Guid folderGuid)
        {
            FolderGroupCollection folderGroups = new FolderGroupCollection();
            // The using block disposes the reader even if mapping a row throws. A query with no
            // rows gives an empty collection, not null.
            using (IDataReader dr = DataService.Instance().GetFolderGroups(DbUtils.Conn(), folderGuid))
            {
                while (dr.Read())
                {
                    FolderGroup folderGroupInfo = new FolderGroup();
                    FillFolderGroup(folderGroupInfo, dr);
                    folderGroups.Add(folderGroupInfo);
                }
            }
            return folderGroups;
        }

        /// <summary>
        /// The data layer may give back a new key, which is copied into the folder Guid.
        /// </summary>
        public static void Update(FolderGroup folderGroupInfo)
        {
            Guid newKey = folderGroupInfo.FolderGuid;
            DataService.Instance().UpdateFolderGroup(DbUtils.Conn(), ref newKey, folderGroupInfo.GroupGuid);
            folderGroupInfo.FolderGuid = newKey;
        }

        public static void Delete(Guid folderGuid, Guid groupGuid)
        {
            DataService.Instance().DeleteFolderGroup(DbUtils.Conn(), folderGuid, groupGuid);
        }

        /// <summary>
        /// Both the plain and content reads use this mapping, so both result sets must have
        /// FolderGuid and GroupGuid columns.
        /// </summary>
        private static void FillFolderGroup(FolderGroup folderGroupInfo, IDataReader dr)
        {
            folderGroupInfo.FolderGuid = DbUtils.ToGuid(dr["FolderGuid"]);
            folderGroupInfo.GroupGuid = DbUtils.ToGuid(dr["GroupGuid"]);
        }

        public static FolderGroupCollection GetContentFolderGroups(System.Guid folderGuid)
        {
            FolderGroupCollection folderGroups = new FolderGroupCollection();
            // Uses the same mapping as GetFolderGroups, but reads the content folder group query.
            using (IDataReader dr = DataService.Instance().GetContentFolderGroups(DbUtils.Conn(), folderGuid))
            {
                while (dr.Read())
                {
                    FolderGroup folderGroupInfo = new FolderGroup();
                    FillFolderGroup(folderGroupInfo, dr);
                    folderGroups.Add(folderGroupInfo);
                }
            }
            return folderGroups;
        }

        public static void ContentDelete(Guid folderGuid, Guid groupGuid)
        {
            // Content links are removed here; plain folder group links are removed through Delete.
            DataService.Instance().DeleteContentFolderGroup(DbUtils.Conn(), folderGuid, groupGuid);
        }

        public static void ContentUpdate(FolderGroup folderGroupInfo)
        {
            // As in Update, a key assigned by the data layer replaces the folder Guid on the
            // object.
            Guid newKey = folderGroupInfo.FolderGuid;
            DataService.Instance().UpdateContentFolderGroup(DbUtils.Conn(), ref newKey, folderGroupInfo.GroupGuid);
            folderGroupInfo.FolderGuid = newKey;
        }
    }
}

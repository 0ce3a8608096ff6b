using Cybevex.Model;

namespace Cybevex.Controller
{
    /// <summary>
    /// Controls the access to role permissions stored 
    /// in the database
    /// </summary>
    public class RolePermissionController
    {
        /// <summary>
        /// Gets a collection of role permission objects for the given role
        /// </summary>
        public static RolePermissionCollection GetRolePermissionList(System.Guid roleGuid)
        {
            // Rows are added in the order the reader returns them; an unknown role yields an empty
            // collection, never null.
            RolePermissionCollection list = new RolePermissionCollection();
            // The reader is disposed by the using block even if filling a row throws, so a failed
            // read does not leave it open.
            using (System.Data.Common.DbDataReader dr = Dal.DataService.Instance().GetRolePermissionList(DbUtils.Conn(), roleGuid))
            {
                while (dr.Read())
                {
                    RolePermission info = new RolePermission();
                    FillRolePermission(info, dr);
                    list.Add(info);
                }
            }
            return list;
        }


        /// <summary>
        /// Adds or Updates the roles permissions information to the database
        /// </summary>
        public static void Update(RolePermission permissionInfo)
        {
            // Only the role and permission ids are passed, so any other field set on the
            // permission object is not saved here.
            Dal.DataService.Instance().UpdateRolePermission(
                DbUtils.Conn(), 
                permissionInfo.RoleGuid, 
                permissionInfo.PermissionGuid);
        }


        /// <summary>
        /// Removes the role permission from the database
        /// </summary>
        public static void Delete(RolePermission permissionInfo)
        {
            Dal.DataService.Instance().DeleteRolePermission(
                DbUtils.Conn(),
                permissionInfo.RoleGuid,
                permissionInfo.PermissionGuid);
        }

        #region "Private Methods"

        /// <summary>
        /// Copies data from supplied DataReader to supplied role permission
        /// </summary>
        private static void FillRolePermission(RolePermission permissionInfo, System.Data.Common.DbDataReader dr)
        {
            // The reader must expose columns named PermissionGuid and RoleGuid; a missing column
            // throws when read.
            permissionInfo.PermissionGuid = DbUtils.ToGuid(dr["PermissionGuid"]);
            permissionInfo.RoleGuid = DbUtils.ToGuid(dr["RoleGuid"]);
        }


        #endregion


    }
}

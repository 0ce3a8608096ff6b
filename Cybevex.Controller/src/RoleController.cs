/*
 * Maps role rows from the data layer to Model.Role objects and forwards role changes and
 * role-to-group links to the DataService singleton. FillRole holds the column names, and GetRole,
 * GetRoles and LoadGroupRoles all go through it. ConfirmUniqueName builds on GetRoles to check a
 * description within one business unit.
 */
using System;
using System.Data.Common;
using Cybevex.Dal;

namespace Cybevex.Controller
{
    public class RoleController
    {
        public static Model.Role GetRole(Guid id)
        {
            // Null, not an empty role, is returned when no row matches; only the first row is
            // read.
            Model.Role roleInfo = null;
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetRole(DbUtils.Conn(), id))
            {
                if (dr.Read())
                {
                    roleInfo = new Model.Role();
                    FillRole(roleInfo, dr);
                }
            }
            return roleInfo;
        }

        public static Model.RoleCollection GetRoles(Guid businessUnit)
        {
            Model.RoleCollection roleList = new Model.RoleCollection();

            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetRoles(DbUtils.Conn(), businessUnit))
            {
                while (dr.Read())
                {
                    Model.Role roleInfo = new Model.Role();
                    FillRole(roleInfo, dr);
                    roleList.Add(roleInfo);
                }
            }
            return roleList;
        }

        /// <summary>
        /// Appends to groupInfo.Roles without clearing it, so calling twice on the same group adds
        /// each role twice.
        /// </summary>
        internal static void LoadGroupRoles(Model.Group groupInfo)
        {
            using (DbDataReader dr = Cybevex.Dal.DataService.Instance().GetRolesByGroup(
                DbUtils.Conn(), groupInfo.GroupGuid))
            {
                while (dr.Read())
                {
                    Model.Role roleInfo = new Model.Role();
                    FillRole(roleInfo, dr);
                    groupInfo.Roles.Add(roleInfo);
                }
            }
        }

        public static void SubscribeToGroup(Guid roleGuid, Guid groupGuid)
        {
            Cybevex.Dal.DataService.Instance().SubscribeRoleToGroup(DbUtils.Conn(), roleGuid, groupGuid);
        }

        public static void UnsubscribeFromGroup(Guid roleGuid, Guid groupGuid)
        {
            Cybevex.Dal.DataService.Instance().UnsubscripeRoleFromGroup(DbUtils.Conn(), roleGuid, groupGuid);
        }

        private static void FillRole(Model.Role roleInfo, DbDataReader dr)
        {
            // Column names differ from property names, e.g. AdminLevel_Description fills
            // Description; a DBNull description becomes an empty string.
            roleInfo.BusinessUnitGuid = DbUtils.ToGuid(dr["Business_Unit_Guid"]);
            roleInfo.Description = dr["AdminLevel_Description"].ToString();
            roleInfo.RoleGuid = DbUtils.ToGuid(dr["RoleGuid"]);
        }

        public static bool ConfirmUniqueName(string name, Guid id, Guid businessUnit)
        {
            Model.RoleCollection roles = GetRoles(businessUnit);
            foreach (Model.Role role in roles)
            {
                // The role whose id matches is skipped, so saving a role under its own name, or
                // with only its letter case changed, passes; the ordinal, case-ignoring comparison
                // makes "Admin" and "admin" clash between two different roles.
                if (role.RoleGuid != id && string.Compare(role.Description, name, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    return false;
                }
            }
            return true;
        }

        public static void Update(Model.Role roleInfo)
        {
            // Update does not call ConfirmUniqueName itself.
            DataService.Instance().UpdateRole(DbUtils.Conn(), roleInfo.RoleGuid,
                roleInfo.Description, roleInfo.BusinessUnitGuid);
        }

        public static void Delete(Guid id)
        {
            DataService.Instance().DeleteRole(DbUtils.Conn(), id);
        }
    }
}

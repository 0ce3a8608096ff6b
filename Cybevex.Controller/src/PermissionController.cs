/*
 * Loads permissions from the shared DataService, either every known permission for a business unit
 * or the permissions of one role. Each row is mapped through FillPermission. Only the full list is
 * filtered by licensing: one permission, identified by a fixed GUID, is dropped unless the
 * business unit has the QAWeb module.
 */
using System;
using System.Data.Common;
using Cybevex.Dal;
using DataService = Cybevex.Dal.DataService;
using Cybevex.Model;

namespace Cybevex.Controller
{
    /// <summary>
    /// Permission related commands
    /// </summary>
    public class PermissionController
    {

        #region Get methods

        /// <summary>
        /// Retrieves all known permissions
        /// </summary>
        public static PermissionCollection GetPermissions(Guid businessUnitGuid)
        {
            PermissionCollection returnValue = new PermissionCollection();

            // Fixed id of the one permission gated by the QAWeb module check below.
            Guid qaGuid = new Guid( new byte[]{0x69, 0x77, 0x2C, 0xFA, 0x15, 0x6D, 0x2E, 0x44, 0x9F, 0x7F, 0xE8, 0xCE, 0x82, 0x59, 0x0D, 0x8D});

            using (DbDataReader dr = DataService.Instance().GetPermissions(DbUtils.Conn()))
            {
                while (dr.Read())
                {
                    Permission permissionInfo = new Permission();
                    FillPermission(permissionInfo, dr);
                    // The condition short-circuits, so the license check runs only for the row
                    // with that id.
                    if (permissionInfo.PermissionGuid != qaGuid || LicenseController.HasModule(businessUnitGuid, CybevexModule.QAWeb))
                    {
                        returnValue.Add(permissionInfo);
                    }
                }
            }

            return returnValue;
        }

        /// <summary>
        /// Retrieves all permissions for the specified role
        /// </summary>
        public static PermissionCollection GetRolePermissions(Guid roleGuid)
        {
            // No module filtering happens here; a role's permissions are returned as stored.
            PermissionCollection returnValue = new PermissionCollection();

            using (DbDataReader dr = DataService.Instance().GetRolePermissions(DbUtils.Conn(), roleGuid))
            {
                while (dr.Read())
                {
                    Permission permissionInfo = new Permission();
                    FillPermission(permissionInfo, dr);
                    returnValue.Add(permissionInfo);
                }
            }

            return returnValue;
        }
        #endregion

        private static void FillPermission(Permission permissionInfo, DbDataReader dr)
        {
            // This is an unboxing cast, so the column must hold a Guid, and DBNull throws
            // InvalidCastException. Name and Description use ToString, so DBNull becomes an empty
            // string.
            permissionInfo.PermissionGuid = (Guid)dr["PermissionGuid"];
            permissionInfo.Name = dr["Name"].ToString();
            permissionInfo.Description = dr["Description"].ToString();
        }
    }
}

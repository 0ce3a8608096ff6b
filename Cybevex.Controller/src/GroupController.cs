/*
 * Reads and maintains the user groups of a business unit and the roles attached to them, mapping
 * reader rows into Group objects through FillGroup. GetGroup by guid, called directly or through
 * the business unit overload, is the only reader that also hands the group to
 * RoleController.LoadGroupRoles. UpdateRoles relies on GetGroup to learn the stored roles before
 * it subscribes or unsubscribes any. Name lookups and the uniqueness check scan the full GetGroups
 * list of a business unit. The e-mail helpers combine a group's users from UserController with
 * their entries from AddressController.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cybevex.Dal;
using Cybevex.Model;

namespace Cybevex.Controller
{
    public class GroupController
    {
        /// <summary>
        /// Returns null for an unknown guid. Roles are loaded only when a row is found.
        /// </summary>
        public static Group GetGroup(Guid groupGuid)
        {
            Group obj = null;
            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetGroup(DbUtils.Conn(), groupGuid))
            {
                if (dr.Read())
                {
                    obj = new Group();
                    FillGroup(obj, dr);
                    RoleController.LoadGroupRoles(obj);
                }
            }

            return obj;
        }

        /// <summary>
        /// Ignores case and returns the first matching group, or null. The group comes from
        /// GetGroups, so its roles are not loaded here.
        /// </summary>
        public static Group GetGroup(string groupName, Guid businessUnitGuid)
        {
            return (from g in GetGroups(businessUnitGuid)
                    where string.Equals(g.Name, 
                        groupName, 
                        StringComparison.OrdinalIgnoreCase)
                    select g).FirstOrDefault();
        }

        /// <summary>
        /// Returns null when the group exists but belongs to another business unit, so a caller
        /// scoped to one unit can't reach another unit's groups through this overload.
        /// </summary>
        public static Group GetGroup(Guid groupGuid, Guid businessUnitGuid)
        {
            Group grp = GetGroup(groupGuid);
            if (grp != null &&
                grp.BusinessUnitGuid != businessUnitGuid)
                return null;

            return grp;
        }

        /// <summary>
        /// Builds groups without their roles. Use GetGroup by guid when roles are needed.
        /// </summary>
        public static GroupCollection GetGroups(Guid businessUnitGuid)
        {
            GroupCollection list = new GroupCollection();

            using (System.Data.Common.DbDataReader dr = Cybevex.Dal.DataService.Instance().GetGroups(DbUtils.Conn(), businessUnitGuid))
            {
                while (dr.Read())
                {
                    Group info = new Group();
                    FillGroup(info, dr);

                    list.Add(info);
                }
            }

            return list;
        }

        public static GroupCollection GetWindowsGroups()
        {
            return ReadGroups(Cybevex.Dal.DataService.Instance().GetWindowsGroups(DbUtils.Conn()));
        }

        /// <summary>
        /// The business unit's Windows groups.
        /// </summary>
        public static GroupCollection GetWindowsGroups(Guid businessUnitGuid)
        {
            return ReadGroups(Cybevex.Dal.DataService.Instance().GetWindowsGroups(DbUtils.Conn(), businessUnitGuid));
        }

        /// <summary>
        /// Takes ownership of the reader and disposes it after the last row.
        /// </summary>
        private static GroupCollection ReadGroups(System.Data.Common.DbDataReader reader)
        {
            GroupCollection list = new GroupCollection();

            using (System.Data.Common.DbDataReader dr = reader)
            {
                while (dr.Read())
                {
                    Group info = new Group();
                    FillGroup(info, dr);

                    list.Add(info);
                }
            }

            return list;
        }

        public static void Update(Group groupInfo)
        {
            Cybevex.Dal.DataService.Instance().UpdateGroup(DbUtils.Conn(), groupInfo.GroupGuid, groupInfo.Name, groupInfo.BusinessUnitGuid, groupInfo.IsExternalGroup, groupInfo.AddressId);
        }
        
        /// <summary>
        /// Compares the stored roles with groupInfo.Roles by RoleGuid, unsubscribes roles that are
        /// no longer selected, subscribes new ones and returns a summary. The group must already
        /// exist, because its stored roles are read first. Example: with A and B stored and B and C
        /// selected, A is unsubscribed, C is subscribed, and the text lists C under Added and A
        /// under Removed. If nothing changes, the result is an empty string.
        /// </summary>
        public static string UpdateRoles(Group groupInfo)
        {
            Group group = GetGroup(groupInfo.GroupGuid);
            string addedRoles = "";
            string removedRoles = "";

            foreach (Role role in group.Roles)
            {
                if (!groupInfo.Roles.Any(selectedRole => role.RoleGuid == selectedRole.RoleGuid))
                {
                    RoleController.UnsubscribeFromGroup(role.RoleGuid, groupInfo.GroupGuid);
                    // The first entry of each list opens it with its label, and later entries are
                    // separated by a comma.
                    if (string.IsNullOrEmpty(removedRoles))
                        removedRoles = " | Removed Role(s): ";
                    else
                        removedRoles += ", ";

                    removedRoles += $"{role.RoleGuid}({role.Description})";
                }
            }

            foreach (Role selectedRole in groupInfo.Roles)
            {
                if (!group.Roles.Any(role => role.RoleGuid == selectedRole.RoleGuid))
                {
                    RoleController.SubscribeToGroup(selectedRole.RoleGuid, groupInfo.GroupGuid);
                    if (string.IsNullOrEmpty(addedRoles))
                        addedRoles = " | Added Role(s): ";
                    else
                        addedRoles += ", ";

                    addedRoles += $"{selectedRole.RoleGuid}({selectedRole.Description})";
                }
            }

            // Added roles come first in the text, although removals are applied first.
            return addedRoles + removedRoles;
        }

        public static void Delete(Guid id)
        {
            Cybevex.Dal.DataService.Instance().DeleteGroup(DbUtils.Conn(), id);
        }

        public static Guid IdToGuid(int id)
        {
            return Cybevex.Dal.DataService.Instance().GroupIdToGuid(DbUtils.Conn(), id);
        }

        /// <summary>
        /// Returns the e-mails of the group's users, joined by commas with no spaces. Users with no
        /// address entry or an empty e-mail are skipped, and duplicates are kept. An unknown group
        /// gives an empty string.
        /// </summary>
        public static string BuildEmailList(Guid groupGuid)
        {
            Group group = GetGroup(groupGuid);
            if (group != null)
            {
                // Passes 1 as the last argument, as GetGroupEmailAddressList does, where
                // GetGroupUsers passes 0.
                UserCollection users = UserController.GetUsers(group.BusinessUnitGuid, group.GroupId, string.Empty, string.Empty, string.Empty, 1);

                List<string> emails = new List<string>();
                foreach (User user in users)
                {
                    AddressBookItem address = AddressController.GetAddress(user.AddressId);
                    if (address != null)
                    {
                        string email = address.EmailAddress;
                        if (!string.IsNullOrEmpty(email))
                        {
                            emails.Add(email);
                        }
                    }
                }

                return string.Join(",", emails);
            }

            return "";
        }

        /// <summary>
        /// The members of a group, or an empty collection for an unknown group.
        /// </summary>
        public static UserCollection GetGroupUsers(Guid groupGuid)
        {
            Group group = GetGroup(groupGuid);
            if (group == null)
            {
                return new UserCollection();
            }

            return UserController.GetUsers(group.BusinessUnitGuid, group.GroupId, string.Empty, string.Empty, string.Empty, 0);
        }

        /// <summary>
        /// Each active member with an address-book e-mail, as (user guid, e-mail), picked as
        /// BuildEmailList picks them.
        /// </summary>
        public static List<(Guid, string)> GetGroupEmailAddressList(Guid groupGuid)
        {
            // Returns an empty list for an unknown group. Each address stays paired with its
            // user's guid instead of being joined into one string.
            var result = new List<(Guid, string)>();
            Group group = GetGroup(groupGuid);
            if (group != null)
            {
                foreach (User user in UserController.GetUsers(group.BusinessUnitGuid, group.GroupId, string.Empty, string.Empty, string.Empty, 1))
                {
                    AddressBookItem address = AddressController.GetAddress(user.AddressId);
                    if (address != null && !string.IsNullOrEmpty(address.EmailAddress))
                    {
                        result.Add((user.UserGuid, address.EmailAddress));
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Unlike the data service and data object checks, this comparison is ordinal and
        /// case-sensitive, so "Admins" passes beside an existing "admins". The group whose guid
        /// equals id is skipped.
        /// </summary>
        public static bool ConfirmUniqueName(string name, Guid id, Guid businessUnit)
        {
            GroupCollection groups = GetGroups(businessUnit);
            foreach (Group group in groups)
            {
                if (group.GroupGuid != id && string.Equals(group.Name, name, StringComparison.Ordinal))
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Expects a row that has all of these columns. WinNT_Group is read into IsExternalGroup,
        /// which Update writes back.
        /// </summary>
        private static void FillGroup(Group groupInfo, System.Data.Common.DbDataReader dr)
        {
            groupInfo.GroupId = DbUtils.ToInt(dr["User_Group_ID"]);
            groupInfo.GroupGuid = DbUtils.ToGuid(dr["Group_Guid"]);
            groupInfo.BusinessUnitGuid = DbUtils.ToGuid(dr["Business_Unit_Guid"]);
            groupInfo.Name = dr["Name"].ToString();
            groupInfo.IsAutoAssigned = DbUtils.ToBool(dr["AutoAssignment"]);
            groupInfo.IsSystemGroup = DbUtils.ToBool(dr["SystemGroup"]);
            groupInfo.IsExternalGroup = DbUtils.ToBool(dr["WinNT_Group"]);
            groupInfo.AddressId = DbUtils.ToInt(dr["Address_Id"]);
            groupInfo.IsSystemGroup = DbUtils.ToBool(dr["SystemGroup"]);
        }
    }
}

/*
 * Validates a group request and copies its fields onto the given group and its address book entry.
 * It saves both, replaces the roles when they are given and writes an audit entry.
 * Access.ModifyGroup is the create mode: the name becomes required and the answer is 201 with a
 * route to the new group, while other values answer 204. All validation returns come before
 * AddressController.Update and GroupController.Update. The address is saved first, so its
 * AddressId can be copied onto the group before the group is saved.
 */
using Cybevex.ApiControllers.Common;
using Cybevex.Common;
using Cybevex.Controller;
using Cybevex.Model;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Net;
using System.Web.Http;

namespace Cybevex.AdminApiControllers
{
    public partial class AdminGroupsController
    {
        /// <summary>
        /// Applies a request in the shape Get returns (name, external, email,
        /// emailIndividualMembers, roles by name). ModifyGroup means create: the name is then
        /// required. Absent fields keep their values.
        /// </summary>
        private IHttpActionResult PostPatchApply(Access permission, Group group, AddressBookItem emailGroup, JObject postGroup)
        {
            string oldName = string.Empty;
            string name = (string)postGroup["name"];
            if (!string.IsNullOrWhiteSpace(name))
            {
                oldName = group.Name;
                group.Name = name.Trim();
                if (group.Name.Length > Group.NameMaxLength)
                {
                    return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", "name");
                }

                if (!GroupController.ConfirmUniqueName(group.Name, group.GroupGuid, UserSettings.BusinessUnit))
                {
                    return ErrorHelper.CreateBadArgument(this, "Duplicate value", "name");
                }

                // The suffix is set only when a non-empty old name differs from the new one.
                oldName = string.IsNullOrEmpty(oldName) || string.Equals(oldName, group.Name) ? string.Empty : " | Old Group Name: " + oldName;
            }
            else if (permission == Access.ModifyGroup)
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "name");
            }

            if (postGroup["external"]?.Type == JTokenType.Boolean)
            {
                group.IsExternalGroup = (bool)postGroup["external"];
            }

            // A roles array replaces the whole role set, so an empty array removes all roles,
            // while a missing or non-array value leaves them as they are.
            bool rolesGiven = postGroup["roles"] is JArray;
            if (rolesGiven)
            {
                RoleCollection businessUnitRoles = RoleController.GetRoles(UserSettings.BusinessUnit);
                RoleCollection selectedRoles = new RoleCollection();
                JArray jRoles = (JArray)postGroup["roles"];
                for (int i = 0; i < jRoles.Count; i++)
                {
                    if (jRoles[i].Type != JTokenType.String)
                    {
                        // A single non-string or unknown entry rejects the whole request, and the
                        // failing index goes into the argument name, for example roles[2].
                        return ErrorHelper.CreateBadArgument(this, "Expected string value", "roles[" + i.ToString() + "]");
                    }

                    // Roles are matched by Description, ignoring case, within the user's business
                    // unit, so ["Admin", "admin"] resolves to one role, and the RoleGuid check
                    // below keeps it only once.
                    Role role = businessUnitRoles.FirstOrDefault(r => string.Equals(r.Description, (string)jRoles[i], StringComparison.OrdinalIgnoreCase));
                    if (role == null)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Role not found", "roles[" + i.ToString() + "]");
                    }

                    if (!selectedRoles.Contains(role.RoleGuid))
                    {
                        selectedRoles.Add(role);
                    }
                }

                group.Roles = selectedRoles;
            }

            // The presence of either key sets this flag, so an emailIndividualMembers value that
            // isn't a boolean still causes the address to be saved.
            bool addressGiven = postGroup["email"] != null || postGroup["emailIndividualMembers"] != null;
            if (postGroup["email"] != null)
            {
                string email = (string)postGroup["email"];
                // An empty string passes validation and clears the group address; only a non-empty
                // value must be a valid address.
                if (!string.IsNullOrEmpty(email) && !Functions.IsValidEmailAddress(email))
                {
                    return ErrorHelper.CreateBadArgument(this, "Invalid value", "email");
                }

                emailGroup.EmailAddress = email;
            }

            if (postGroup["emailIndividualMembers"]?.Type == JTokenType.Boolean)
            {
                emailGroup.EmailIndividualMembers = (bool)postGroup["emailIndividualMembers"];
            }

            if (addressGiven)
            {
                // As on the group address page: a group whose members are emailed one by one keeps
                // no group address.
                if (emailGroup.EmailIndividualMembers)
                {
                    emailGroup.EmailAddress = string.Empty;
                }

                AddressController.Update(emailGroup);
                // The group takes its AddressId from the address entry after that entry has been
                // saved.
                group.AddressId = emailGroup.AddressId;
            }

            GroupController.Update(group);
            // UpdateRoles runs only when roles were sent, after the group itself is saved, and the
            // text it returns is appended to the audit detail.
            string rolesAudit = rolesGiven ? GroupController.UpdateRoles(group) : string.Empty;

            string clientIP = Request.GetClientIpAddress();
            AuditController.LogEvent(UserSettings.UserGuid, permission == Access.ModifyGroup ? "Create Group" : "Edit Group", "Group Guid: " + group.GroupGuid.ToString() + " | Group Name: " + group.Name + oldName + rolesAudit, clientIP);

            if (permission == Access.ModifyGroup)
            {
                return CreatedAtRoute("GetAdminGroupById", new { id = group.GroupGuid.ToString() }, string.Empty);
            }

            return StatusCode(HttpStatusCode.NoContent);
        }
    }
}

/*
 * Admin REST endpoints for groups and roles, scoped to the caller's business unit and returning
 * hand-built JSON (JObject/JArray) with OData-style "value" arrays for lists. Each write or
 * single-item action loads the model, or builds a new one stamped with the caller's business unit,
 * then passes it through the controller's private CheckAccess, which throws 403 or 404 before any
 * data changes. Create and update share one PostPatchApply path per controller, so a PATCH on a
 * missing id becomes a create unless the client sent If-Match: *. Changes that alter data are
 * written to the audit log with the caller's user GUID and client IP.
 */
namespace Cybevex.AdminApiControllers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Net;
    using System.Net.Http;
    using System.Web.Http;
    using System.Web.OData.Query;
    using Cybevex.ApiControllers.Common;
    using Cybevex.Extension.Datasource;
    using Cybevex.Model;
    using Newtonsoft.Json.Linq;

    /// <summary>
    /// Admin Api For Groups
    /// </summary>
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/admin/groups")]
    public partial class AdminGroupsController : ApiController
    {
        /// <summary>
        /// Get groups
        /// </summary>
        /// <param name="queryOptions">OData Query Options</param>
        /// <returns>Group list</returns>
        [Route("", Name = "GetAdminGroups")]
        public JObject Get(ODataQueryOptions<JObject> queryOptions)
        {
            // Listing groups needs only the User permission; there is no per-group check because
            // the collection is already filtered by business unit below.
            if (!UserSettings.HasAccess(Permissions.User))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            // Only groups of the caller's own business unit are fetched, so other units' groups
            // never appear in the list.
            GroupCollection groups = Cybevex.Controller.GroupController.GetGroups(UserSettings.BusinessUnit);

            JObject output = new JObject()
            {
                { 
                    "value", new JArray(
                    from grp in groups
                    select new JObject()
                    {
                        { "id", grp.GroupGuid },
                        { "name", grp.Name },
                        { "external", grp.IsExternalGroup },
                        { "system", grp.IsSystemGroup }
                    })
                }
            };

            return output;
        }

        /// <summary>
        /// Get group from GUID
        /// </summary>
        /// <param name="id">Group GUID</param>
        /// <returns>Group details</returns>
        [Route("{id}", Name = "GetAdminGroupById")]
        public JObject Get(Guid id)
        {
            // A missing id gives null here; CheckAccess turns that into 404 before any property is
            // read.
            Group group = Cybevex.Controller.GroupController.GetGroup(id);
            CheckAccess(Access.ViewGroup, group);

            // The e-mail settings live in the address book, keyed by the group's internal GroupId
            // rather than its public GUID.
            AddressBookItem emailGroup = Cybevex.Controller.AddressController.GetUserGroupAddress(group.GroupId);

            // Roles are emitted only as their description strings, the same value the roles API
            // exposes as "name".
            JObject output = new JObject()
                {
                    { "id", group.GroupGuid },
                    { "name", group.Name },
                    { "external", group.IsExternalGroup },
                    { "system", group.IsSystemGroup },
                    { "email", emailGroup.EmailAddress },
                    { "emailIndividualMembers", emailGroup.EmailIndividualMembers },
                    {
                        "roles",
                        new JArray(from role in @group.Roles
                                   select role.Description)
                    }
                };

            return output;
        }

        /// <summary>
        /// Get users of a group
        /// </summary>
        /// <param name="id">Group GUID</param>
        /// <returns>User list</returns>
        [Route("{id}/Users", Name = "GetAdminGroupUsersById")]
        public JObject GetGroupUsers(Guid id)
        {
            // This route needs Security, and CheckAccess then also requires User, so
            // the caller must have both.
            if (!UserSettings.HasAccess(Permissions.Security))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            // Loaded only for the access check; the member list itself is fetched by GUID below.
            Group group = Cybevex.Controller.GroupController.GetGroup(id);
            CheckAccess(Access.ViewGroup, group);

            JArray users = new JArray();

            // Each member is reduced to username and GUID, wrapped in a "value" array like the
            // list endpoints.
            foreach (var user in Cybevex.Controller.GroupController.GetGroupUsers(id))
            {
                users.Add(new JObject()
                    {
                        { "username", user.Username },
                        { "userGuid", user.UserGuid }
                    });
            }

            JObject output = new JObject()
                {
                    { "value", users }
                };

            return output;
        }

        /// <summary>
        /// Create Group
        /// </summary>
        /// <param name="postGroup">Group data to create</param>
        /// <returns>Http result</returns>
        [Route("")]
        public IHttpActionResult Post([FromBody]JObject postGroup)
        {
            // The new group gets a fresh GUID and the caller's business unit so that CheckAccess's
            // business-unit test passes; ModifyGroup skips the system-group check, so this call
            // only enforces the User permission.
            Group group = new Group();
            // A blank address-book entry is handed to PostPatchApply, which fills it from the
            // request body.
            AddressBookItem emailGroup = new AddressBookItem();
            group.GroupGuid = Guid.NewGuid();
            group.BusinessUnitGuid = UserSettings.BusinessUnit;

            CheckAccess(Access.ModifyGroup, group);

            return PostPatchApply(Access.ModifyGroup, group, emailGroup, postGroup);
        }

        /// <summary>
        /// Update Group
        /// </summary>
        /// <param name="id">Group Guid</param>
        /// <param name="patchGroup">Data to apply</param>
        /// <returns>Http result</returns>
        [Route("{id}")]
        public IHttpActionResult Patch(Guid id, [FromBody]JObject patchGroup)
        {
            // If the group exists this is an update (UpdateGroup, which rejects system groups);
            // otherwise it falls through to create with the client-chosen id.
            Group group = Cybevex.Controller.GroupController.GetGroup(id);
            Access access = Access.UpdateGroup;

            if (group == null)
            {
                // If-Match: * asks that the resource already exist, so a missing group answers 412
                // instead of being created.
                if (Request.Headers.IfMatch.Any(head => head.Tag == "*"))
                {
                    return StatusCode(HttpStatusCode.PreconditionFailed);
                }

                group = new Group();
                group.GroupGuid = id;
                group.BusinessUnitGuid = UserSettings.BusinessUnit;
                // Switching to ModifyGroup makes PostPatchApply treat the request as a create.
                access = Access.ModifyGroup;
            }
            
            CheckAccess(access, group);
            // Read after CheckAccess so the group is known to be in the caller's business unit.
            AddressBookItem emailGroup = Cybevex.Controller.AddressController.GetUserGroupAddress(group.GroupId);
            return PostPatchApply(access, group, emailGroup, patchGroup);
        }

        /// <summary>
        /// Remove group
        /// </summary>
        /// <param name="id">Group GUID</param>
        /// <returns>Http result</returns>
        [Route("{id}")]
        public IHttpActionResult Delete(Guid id)
        {
            // The group is loaded before deletion so its name is still available for the audit
            // text.
            Group group = Cybevex.Controller.GroupController.GetGroup(id);
            // DeleteGroup rejects system groups with 403 and unknown or foreign groups with 404.
            CheckAccess(Access.DeleteGroup, group);

            Cybevex.Controller.GroupController.Delete(id);

            string clientIP = Request.GetClientIpAddress();
            // Audit detail example: "Group Guid: <guid> | Group Name: Sales".
            Cybevex.Controller.AuditController.LogEvent(UserSettings.UserGuid, "Delete Group", "Group Guid: " + id.ToString() + " | Group Name: " + group.Name, clientIP);

            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Confirm Rights to Group
        /// </summary>
        /// <param name="permission">Required Permission</param>
        /// <param name="group">Group Model</param>
        private static void CheckAccess(Access permission, Group group)
        {
            // Every group operation through this check needs the User permission, whatever the
            // requested Access value.
            if (!UserSettings.HasAccess(Permissions.User))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            // A group from another business unit answers 404 like a missing one, so its existence
            // is not revealed.
            if (group == null || group.BusinessUnitGuid != UserSettings.BusinessUnit)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }

            // Only update and delete are blocked for system groups; viewing and the create path
            // are not.
            if (permission == Access.UpdateGroup || permission == Access.DeleteGroup)
            {
                if (group.IsSystemGroup)
                {
                    throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
                }
            }
        }
    }

    /// <summary>
    /// Admin Api For Roles
    /// </summary>
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/admin/roles")]
    public class AdminRolesController : ApiController
    {
        /// <summary>
        /// Get User Roles
        /// </summary>
        /// <param name="queryOptions">OData Query Options</param>
        /// <returns>Role list</returns>
        [Route("", Name = "GetAdminRoles")]
        public JObject Get(ODataQueryOptions<JObject> queryOptions)
        {
            // Role endpoints need the Security permission rather than User.
            if (!UserSettings.HasAccess(Permissions.Security))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            RoleCollection roles = Cybevex.Controller.RoleController.GetRoles(UserSettings.BusinessUnit);

            JObject output = new JObject()
            {
                { 
                    "value", new JArray(
                    from role in roles
                    select new JObject()
                    {
                        { "id", role.RoleGuid },
                        { "name", role.Description }
                    })
                }
            };

            return output;
        }

        /// <summary>
        /// Get User Role
        /// </summary>
        /// <param name="id">Role GUID</param>
        /// <returns>Role details</returns>
        [Route("{id}", Name = "GetAdminRoleById")]
        public JObject Get(Guid id)
        {
            // Null for an unknown id; CheckAccess then answers 404 before RoleGuid is read.
            Role role = Cybevex.Controller.RoleController.GetRole(id);

            CheckAccess(Access.ViewRole, role);
           
            PermissionCollection permissions = Cybevex.Controller.PermissionController.GetPermissions(UserSettings.BusinessUnit);
            // The role's assignments hold only permission GUIDs; the query below cross-joins them
            // with the business unit's permissions and keeps matching GUIDs to get names, in
            // assignment order, dropping any GUID with no match.
            RolePermissionCollection rolePermissions = Cybevex.Controller.RolePermissionController.GetRolePermissionList(role.RoleGuid);

            JObject output = new JObject()
                {
                    { "id", role.RoleGuid },
                    { "name", role.Description },
                    {
                        "permissions",
                        new JArray(from rolePermission in rolePermissions.SelectMany(rolePermission => permissions, (rolePermission, permission) => new { rolePermission, permission })
                                   where rolePermission.rolePermission.PermissionGuid == rolePermission.permission.PermissionGuid
                                   select rolePermission.permission.Name)
                    }
                };

            return output;
        }

        /// <summary>
        /// Create Role
        /// </summary>
        /// <param name="postRole">Role data to create</param>
        /// <returns>Http result</returns>
        [Route("")]
        public IHttpActionResult Post([FromBody]JObject postRole)
        {
            // A fresh GUID and the caller's business unit make the new role pass CheckAccess's
            // business-unit test.
            Role role = new Role();
            role.RoleGuid = Guid.NewGuid();
            role.BusinessUnitGuid = UserSettings.BusinessUnit;

            CheckAccess(Access.ModifyRole, role);

            // ModifyRole marks this as a create in PostPatchApply: name becomes mandatory, the
            // audit action is "Create Role" and the answer is 201.
            return PostPatchApply(Access.ModifyRole, role, postRole);
        }

        /// <summary>
        /// Update Role
        /// </summary>
        /// <param name="id">Role Guid</param>
        /// <param name="postRole">Data to apply</param>
        /// <returns>Http result</returns>
        [Route("{id}")]
        public IHttpActionResult Patch(Guid id, [FromBody]JObject postRole)
        {
            Access permission = Access.UpdateRole;
            // An existing role is updated with UpdateRole; a missing one is created under the
            // requested id unless If-Match: * demands it exist.
            Role role = Cybevex.Controller.RoleController.GetRole(id);

            if (role == null)
            {
                if (Request.Headers.IfMatch.Any(head => head.Tag == "*"))
                {
                    // If-Match: * means the client expects an existing role, so 412 is returned
                    // rather than creating one.
                    return StatusCode(HttpStatusCode.PreconditionFailed);
                }

                role = new Role();
                role.BusinessUnitGuid = UserSettings.BusinessUnit;
                role.RoleGuid = id;

                // From here the request behaves exactly like a POST, including the required name
                // and 201 answer.
                permission = Access.ModifyRole;
            }

            CheckAccess(permission, role);
            return PostPatchApply(permission, role, postRole);
        }

        /// <summary>
        /// Apply Post/Patch data to role
        /// </summary>
        /// <param name="permission">Permission type</param>
        /// <param name="role">Role model</param>
        /// <param name="postRole">JSON data</param>
        /// <returns>Http status code</returns>
        private IHttpActionResult PostPatchApply(Access permission, Role role, JObject postRole)
        {
            // Each of these three strings stays empty unless something changed, and the audit
            // entry below is written on create, or when at least one of them is non-empty, so an
            // update that changes nothing leaves no audit record.
            string oldRoleName = string.Empty;
            string addPermissions = string.Empty;
            string removePermissions = string.Empty;

            // A missing, empty or whitespace-only name leaves the stored name as is on update but
            // is rejected on create.
            if (!string.IsNullOrWhiteSpace((string)postRole["name"]))
            {
                oldRoleName = role.Description;
                role.Description = (string)postRole["name"];              
                // Trimming comes before the length and uniqueness checks, so "  Editors " is
                // stored and checked as "Editors".
                role.Description = role.Description.Trim();

                // The limit applies to the trimmed text: 50 characters pass, 51 return 400 for
                // "name".
                if (role.Description.Length > 50)
                {
                    return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", "name");
                }

                // Uniqueness is checked within the caller's business unit, with this role's GUID
                // passed along.
                if (Cybevex.Controller.RoleController.ConfirmUniqueName(role.Description, role.RoleGuid, UserSettings.BusinessUnit) == false)
                {
                    return ErrorHelper.CreateBadArgument(this, "Duplicate value", "name");
                }

                // The name is saved here, before the permissions array is read, so a later 400 for
                // a bad permission entry leaves the new name stored.
                Cybevex.Controller.RoleController.Update(role);
                // Holds audit text only for a real rename: "Editors" renamed to "Editor" gives " |
                // Old Role Name: Editors"; a create (no old name) or the same name gives empty.
                oldRoleName = string.IsNullOrEmpty(oldRoleName) || string.Equals(oldRoleName, role.Description) ? string.Empty : " | Old Role Name: " + oldRoleName;
            }
            else if (permission == Access.ModifyRole)
            {
                // On create a name is required, so no role is saved without one.
                return ErrorHelper.CreateBadArgument(this, "Null value", "name");
            }

            // The permission set is replaced only when "permissions" is a JSON array; if it is
            // absent or another type, assignments stay unchanged, while an empty array removes
            // them all.
            if (postRole["permissions"] is JArray)
            {
                List<Guid> newPermissions = new List<Guid>();
                List<Permission> importedPermissions = new List<Permission>();

                PermissionCollection systemPermissions = Cybevex.Controller.PermissionController.GetPermissions(UserSettings.BusinessUnit);
                PermissionCollection rolePermissions = Cybevex.Controller.PermissionController.GetRolePermissions(role.RoleGuid);
                JArray jPermissions = (JArray)postRole["permissions"];
                // The loop only validates and sorts entries; no assignment is written until it
                // finishes, so any bad entry returns 400 with permissions untouched.
                for (int i = 0; i < jPermissions.Count; i++)
                {
                    JToken token = jPermissions[i];
                    if (token.Type != JTokenType.String)
                    {
                        // The error names the element, e.g. a number at index 2 gives
                        // "permissions[2]".
                        return ErrorHelper.CreateBadArgument(this, "Expected string value", "permissions[" + i.ToString() + "]");
                    }

                    string permissionName = (string)token;
                    // Names match case-insensitively against the business unit's permissions, so
                    // "edit" finds "Edit".
                    Permission permissionModel = systemPermissions.FirstOrDefault(p => p.Name.Equals(permissionName, StringComparison.OrdinalIgnoreCase));
                    if (permissionModel == null)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Permission not found", "permissions[" + i.ToString() + "]");
                    }

                    Permission rolePermission = rolePermissions.FirstOrDefault(rp => rp.PermissionGuid == permissionModel.PermissionGuid);
                    // Already assigned permissions are collected so the Except below keeps them.
                    if (rolePermission != null)
                    {
                        importedPermissions.Add(rolePermission);
                        continue;
                    }

                    // Builds the audit fragment: adding A then B gives " | Added Permission(s):
                    // <guidA>(A), <guidB>(B)".
                    addPermissions = string.IsNullOrEmpty(addPermissions) ? " | Added Permission(s): " : addPermissions + ", ";
                    addPermissions += permissionModel.PermissionGuid.ToString() + "(" + permissionModel.Name + ")";
                    // A name listed twice and not yet on the role is queued twice.
                    newPermissions.Add(permissionModel.PermissionGuid);
                }

                // Whatever the role held but the request did not list is removed; e.g. role {A, B}
                // with request ["A", "C"] keeps A, deletes B and adds C.
                IEnumerable<Permission> deletePermissions = rolePermissions.Except(importedPermissions);

                foreach (Permission deleteItem in deletePermissions)
                {
                    // Each removal is also appended to the audit text in the same comma-separated
                    // form as additions.
                    Cybevex.Controller.RolePermissionController.Delete(new RolePermission() { RoleGuid = role.RoleGuid, PermissionGuid = deleteItem.PermissionGuid });
                    removePermissions = string.IsNullOrEmpty(removePermissions) ? " | Removed Permission(s): " : removePermissions + ", ";
                    removePermissions += deleteItem.PermissionGuid.ToString() + "(" + deleteItem.Name + ")";
                }

                foreach (var newPermission in newPermissions)
                {
                    // New assignments are written after the removals.
                    Cybevex.Controller.RolePermissionController.Update(new RolePermission() { RoleGuid = role.RoleGuid, PermissionGuid = newPermission });
                }
            }

            if (permission == Access.ModifyRole || !string.IsNullOrEmpty(oldRoleName) || !string.IsNullOrEmpty(addPermissions) || !string.IsNullOrEmpty(removePermissions))
            {
                string clientIP = Request.GetClientIpAddress();
                // Detail text concatenates name, old name, added and removed parts, e.g. "Role
                // Guid: <guid> | Role Name: Editor | Old Role Name: Editors".
                Cybevex.Controller.AuditController.LogEvent(UserSettings.UserGuid, permission == Access.ModifyRole ? "Create Role" : "Edit Role", "Role Guid: " + role.RoleGuid.ToString() + " | Role Name: " + role.Description + oldRoleName + addPermissions + removePermissions, clientIP);
            }

            if (permission == Access.ModifyRole)
            {
                // A create answers 201 with a Location built from the GetAdminRoleById route and
                // an empty body; updates answer 204.
                return CreatedAtRoute(
                            "GetAdminRoleById",
                            new { id = role.RoleGuid.ToString() },
                            string.Empty);
            }

            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Remove role
        /// </summary>
        /// <param name="id">Role GUID</param>
        /// <returns>Http result</returns>
        [Route("{id}")]
        public IHttpActionResult Delete(Guid id)
        {
            // Loaded before deletion so the role's description can go into the audit record.
            Role role = Cybevex.Controller.RoleController.GetRole(id);
            // Unknown or foreign roles give 404 before anything is deleted; unlike groups, there
            // is no system-role exemption.
            CheckAccess(Access.DeleteRole, role);

            Cybevex.Controller.RoleController.Delete(id);

            string clientIP = Request.GetClientIpAddress();
            Cybevex.Controller.AuditController.LogEvent(UserSettings.UserGuid, "Delete Role", "Role Guid: " + id.ToString() + " | Role Name: " + role.Description, clientIP);
            
            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Confirm Rights to Role
        /// </summary>
        /// <param name="permission">Required Permission</param>
        /// <param name="role">Role Model</param>
        private static void CheckAccess(Access permission, Role role)
        {
            // Every role operation through this check needs the Security permission.
            if (!UserSettings.HasAccess(Permissions.Security))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            // A role from another business unit is reported as 404, the same as a missing one.
            if (role == null || role.BusinessUnitGuid != UserSettings.BusinessUnit)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }
        }
    }
}

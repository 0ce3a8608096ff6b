/*
 * Serves admin endpoints that read, create, rename or upsert, and delete publish folders of the
 * caller's business unit, along with the links between a folder and that unit's groups. Clients
 * name groups by name, not by id. Every action passes the folder through CheckAccess before using
 * it, so a missing folder or one from another business unit answers 404, and a caller without
 * Publish permission answers 403. Create and rename save the folder and write an audit event
 * before touching group links.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cybevex.ApiControllers.Common;
using Cybevex.Controller;
using Cybevex.Model;
using Newtonsoft.Json.Linq;
using System.Net;
using System.Web.Http;
using System.Net.Http;
using System.Threading.Tasks;

namespace Cybevex.AdminApiControllers
{
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/admin/publishfolders")]
    public class AdminPublishFoldersController : ApiController
    {
        /// <summary>
        /// Returns the folder's id, name and the names of its linked groups. The group list is an
        /// inner join of the folder's links with the business unit's groups on GroupGuid. With
        /// links to A and B where only A, named Sales, belongs to the unit, groups is ["Sales"];
        /// links to groups outside the unit are left out.
        /// </summary>
        [Route("{id}", Name = "GetAdminPublishFolderById")]
        public JObject Get(Guid id)
        {
            var folder = FolderController.GetFolder(id);
            // Runs before any field is read, so a null folder becomes a 404 response rather than a
            // null reference.
            CheckAccess(Access.View, folder);
            var userGroups = GroupController.GetGroups(UserSettings.BusinessUnit);
            var folderGroups = FolderGroupController.GetFolderGroups(id);
            return new JObject
            {
                { "id", folder.FolderGuid },
                { "name", folder.Name },
                { "groups", new JArray(folderGroups.SelectMany(folderGroup => userGroups, (folderGroup,
                        grp) => new {folderGroup, grp })
                    .Where(c => c.folderGroup.GroupGuid == c.grp.GroupGuid)
                    .Select(c => c.grp.Name)) }
            };
        }

        /// <summary>
        /// Creates a folder with a server-chosen id. Nothing is stored until the name and every
        /// posted group name have passed. Then the folder, the audit event and the group links are
        /// written in that order, and the response is 201 with a Location built from the
        /// GetAdminPublishFolderById route and an empty body.
        /// </summary>
        [Route("")]
        public async Task<IHttpActionResult> Post([FromBody]JObject postFolder)
        {
            var folder = new Folder();
            folder.FolderGuid = Guid.NewGuid();
            // The unit is set before CheckAccess so that the new folder passes its business unit
            // test.
            folder.BusinessUnitGuid = UserSettings.BusinessUnit;
            CheckAccess(Access.Add, folder);

            folder.Name = (string)postFolder["name"];
            if (string.IsNullOrWhiteSpace(folder.Name))
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "name");
            }

            // The 50-character limit applies after trimming, so "  Reports  " is stored as
            // "Reports" and counts as 7 characters.
            folder.Name = folder.Name.Trim();
            if (folder.Name.Length > 50)
            {
                return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", "name");
            }

            if (FolderController.IsDuplicate(UserSettings.BusinessUnit, folder.FolderGuid, folder.Name))
            {
                return ErrorHelper.CreateBadArgument(this, "A folder with this name already exists", "name");
            }

            // A missing groups key, or one that is not an array, leaves matchedGroups null and
            // creates no links; an empty array creates none either.
            var postedGroups = postFolder["groups"] as JArray;
            List<FolderGroup> matchedGroups = null;
            if (postedGroups != null)
            {
                var userGroups = GroupController.GetGroups(UserSettings.BusinessUnit);
                matchedGroups = new List<FolderGroup>();
                for (int i = 0; i < postedGroups.Count; i++)
                {
                    var postedGroup = (string)postedGroups[i];

                    bool match = false;
                    foreach (var group in userGroups)
                    {
                        // Group names match without regard to case, and the first matching unit
                        // group wins; the index of the first unknown name is reported, as in
                        // groups[2].
                        if (string.Equals(postedGroup, group.Name, StringComparison.OrdinalIgnoreCase))
                        {
                            matchedGroups.Add(new FolderGroup() { FolderGuid = folder.FolderGuid, GroupGuid = group.GroupGuid });
                            match = true;
                            break;
                        }
                    }

                    if (!match)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Group not found", "groups[" + i + "]");
                    }
                }
            }

            FolderController.Update(folder);
            await AuditController.LogEvent(UserSettings.UserGuid,
                "Create Folder",
                "Folder Guid: " + folder.FolderGuid.ToString() + " | Folder Name: " + folder.Name,
                Request.GetClientIpAddress());

            if (matchedGroups != null)
            {
                foreach (var matchedGroup in matchedGroups)
                {
                    // Links are stored only after the folder row, and each one pairs the new
                    // folder id with a matched group id.
                    FolderGroupController.Update(matchedGroup);
                }
            }

            return CreatedAtRoute(
                "GetAdminPublishFolderById", new { id = folder.FolderGuid.ToString() }, "");
        }

        /// <summary>
        /// Updates a folder, or creates it under the URL id when it does not exist, then returns
        /// 204. A creation needs Add rather than Update access and requires a name; on an update, a
        /// blank or absent name leaves the name as it is. When groups is posted, the folder's links
        /// are made to match the posted list exactly.
        /// </summary>
        [Route("{id}")]
        public async Task<IHttpActionResult> Patch(Guid id, [FromBody]JObject patchFolder)
        {
            var minAccess = Access.Update;
            var folder = FolderController.GetFolder(id);
            if (folder == null)
            {
                // If-Match: * asks for an existing resource only, so a missing folder answers 412
                // instead of being created.
                if (Request.Headers.IfMatch.Any(head => head.Tag == "*"))
                {
                    return StatusCode(HttpStatusCode.PreconditionFailed);
                }

                folder = new Folder()
                {
                    BusinessUnitGuid = UserSettings.BusinessUnit,
                    FolderGuid = id
                };
                minAccess = Access.Add;
            }

            // For a new folder the business unit was just set to the caller's, so only the Publish
            // permission can fail here.
            CheckAccess(minAccess, folder);

            // Posted group names are resolved before the name is saved, so an unknown group
            // returns 400 with nothing stored.
            var postedGroups = patchFolder["groups"] as JArray;
            if (postedGroups != null)
            {
                var buGroups = GroupController.GetGroups(UserSettings.BusinessUnit);
                for (int i = 0; i < postedGroups.Count; i++)
                {
                    var postedGroup = (string)postedGroups[i];
                    if (!buGroups.Any(g => g.Name.Equals(postedGroup, StringComparison.OrdinalIgnoreCase)))
                    {
                        return ErrorHelper.CreateBadArgument(this, "Group not found", "groups[" + i + "]");
                    }
                }
            }

            // The blank test runs before trimming, so a name made only of spaces counts as absent.
            if (!string.IsNullOrWhiteSpace((string)patchFolder["name"]))
            {
                var name = (string)patchFolder["name"];
                name = name.Trim();
                if (name.Length > 50)
                {
                    return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", "name");
                }

                if (FolderController.IsDuplicate(UserSettings.BusinessUnit, id, name))
                {
                    return ErrorHelper.CreateBadArgument(this, "A folder with this name already exists", "name");
                }

                var oldName = folder.Name;
                folder.Name = name;
                FolderController.Update(folder);
                await AuditController.LogEvent(UserSettings.UserGuid,
                    "Edit Folder",
                    "Folder Guid: " + folder.FolderGuid.ToString() + " | Folder Name: " + folder.Name + " | Old Folder Name: " + oldName,
                    Request.GetClientIpAddress());
            }
            else if (minAccess == Access.Add)
            {
                // Only reached when creating, since an existing folder may keep its current name.
                return ErrorHelper.CreateBadArgument(this, "Null value", "name");
            }

            // Reconciles links: with existing links to A and B and posted ["a", "C"], A is kept, B
            // is deleted and C is added. An empty array deletes every link, and an absent groups
            // key leaves them untouched.
            if (postedGroups != null)
            {
                var addGroupGuids = new List<Guid>();
                var matchedGroups = new List<FolderGroup>();

                var userGroups = GroupController.GetGroups(UserSettings.BusinessUnit);
                var folderGroups = FolderGroupController.GetFolderGroups(folder.FolderGuid);
                for (int i = 0; i < postedGroups.Count; i++)
                {
                    var postedGroup = (string)postedGroups[i];

                    var groupModel = userGroups.FirstOrDefault(g => g.Name.Equals(postedGroup, StringComparison.OrdinalIgnoreCase));
                    if (groupModel == null)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Group not found", "groups[" + i + "]");
                    }

                    var folderGroup = folderGroups.FirstOrDefault(fg => fg.GroupGuid == groupModel.GroupGuid);
                    if (folderGroup != null)
                    {
                        matchedGroups.Add(folderGroup);
                    }
                    else
                    {
                        addGroupGuids.Add(groupModel.GroupGuid);
                      
                        //check group limit of this primary business unit
                        string anonGroup = "";
                        string authenGroup = "";
                        // Runs only for groups that are not linked yet. On failure it fills
                        // anonGroup or authenGroup with group names. The last two characters are
                        // cut off before the list goes into the message, and the anonymous case is
                        // reported first when both are filled.
                        if (!FolderController.IsProjectLicenseAvailable(UserSettings.BusinessUnit, groupModel, folder.FolderGuid, ref anonGroup, ref authenGroup))
                        {
                            if (!string.IsNullOrEmpty(anonGroup))
                            {
                                anonGroup = anonGroup.Substring(0, anonGroup.Length - 2);
                                anonGroup = string.Format("The following groups could not be added: {0}. Anonymous project license count exceeds the maximum number of available licenses.", anonGroup);
                                return ErrorHelper.CreateBadArgument(this, anonGroup, "groups[" + i + "]");
                            }
                            else if (!string.IsNullOrEmpty(authenGroup))
                            {
                                authenGroup = authenGroup.Substring(0, authenGroup.Length - 2);
                                authenGroup = string.Format("The following groups could not be added: {0}. Authenticated User project license count exceeds the maximum number of available licenses.", authenGroup);
                                return ErrorHelper.CreateBadArgument(this, authenGroup, "groups[" + i + "]");
                            }
                        }
                    }
                }

                // Removals and additions run only after every posted group has passed, so a failed
                // lookup or licence check changes no links. A name change saved earlier in the
                // request stays saved when a licence check fails.
                foreach (var existingGroup in folderGroups.Except(matchedGroups))
                {
                    // matchedGroups holds the same instances taken from folderGroups, so Except
                    // leaves exactly the links whose group was not posted.
                    FolderGroupController.Delete(existingGroup.FolderGuid, existingGroup.GroupGuid);
                }
                foreach (var addGroup in addGroupGuids)
                {
                    FolderGroupController.Update(new FolderGroup() { FolderGuid = folder.FolderGuid, GroupGuid = addGroup });
                }
            }

            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Removes a folder of the caller's unit and returns 204. The folder is loaded first, both
        /// for the access check and so that the audit entry can still record its name after the
        /// delete.
        /// </summary>
        [Route("{id}")]
        public async Task<IHttpActionResult> Delete(Guid id)
        {
            var folder = FolderController.GetFolder(id);
            CheckAccess(Access.Remove, folder);

            FolderController.Delete(id);
            await AuditController.LogEvent(UserSettings.UserGuid,
                "Delete Folder",
                "Folder Guid: " + folder.FolderGuid.ToString() + " | Folder Name: " + folder.Name,
                Request.GetClientIpAddress());
            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Throws instead of returning a result, which ends the request with that status. The
        /// Publish test comes first, so a caller without it gets 403 even for a missing folder. A
        /// folder from another business unit answers 404, the same as one that does not exist.
        /// </summary>
        private static void CheckAccess(Access permission, Folder folder)
        {
            if (!UserSettings.HasAccess(Permissions.Publish))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            if (folder == null || folder.BusinessUnitGuid != UserSettings.BusinessUnit)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }
        }
    }
}

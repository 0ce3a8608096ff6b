/*
 * Exposes admin REST endpoints for content folders scoped to the caller's business unit: the
 * folder tree, one folder with its group names and parent, create, upsert-style update, and
 * delete. Each write step validates parent, name and group names in that order, then saves the
 * folder, then writes an audit entry, then changes the folder-to-group links. A 400 response from
 * validation therefore leaves nothing stored. CheckAccess is the shared gate that turns missing
 * permissions into 403 and a missing or foreign folder into 404. The tree and single-folder reads
 * add their own stricter permission check first.
 */
using Cybevex.AdminApiControllers.Models;
using Cybevex.ApiControllers.Common;
using Cybevex.Controller;
using Cybevex.Model;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.OData.Query;

namespace Cybevex.AdminApiControllers
{
    [RoutePrefix("api/v1/admin/contentfolders")]

    [BearerTokenAuthorize()]
    public class AdminContentFoldersController : ApiController
    {
        /// <summary>
        /// Returns the whole folder tree for the caller's business unit and user. A Design-only
        /// user is refused here, although CheckAccess would accept them.
        /// </summary>
        [Route("", Name = "GetAdminContentFolder")]
        public JObject Get(ODataQueryOptions<JObject> queryOptions)
        {
            if (!UserSettings.HasAccess(Permissions.Publish) && !UserSettings.HasAccess(Permissions.User))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            var folderTree = new ContentFolderTree(UserSettings.BusinessUnit, UserSettings.UserGuid);
            return folderTree.ContentFolderTreeToJObject();
        }

        [Route("{id}", Name = "GetAdminContentFolderById")]
        public JObject Get(Guid id)
        {
            if (!UserSettings.HasAccess(Permissions.Publish) && !UserSettings.HasAccess(Permissions.User))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            // A null result or a folder from another business unit becomes 404 inside CheckAccess,
            // so the Forbidden check above runs before any lookup result is revealed.
            var folder = ContentFolderController.GetContentFolder(id, UserSettings.UserGuid);

            CheckAccess(Access.Read, folder);

            // Groups are loaded for the whole business unit so that folder links, which carry only
            // group ids, can be turned into names.
            GroupCollection groups = GroupController.GetGroups(UserSettings.BusinessUnit);
            FolderGroupCollection folderGroups = FolderGroupController.GetContentFolderGroups(folder.FolderGuid);

            // The groups array pairs every folder link with every business-unit group and keeps
            // only pairs with the same GroupGuid. Links to groups outside the business unit are
            // dropped, and names follow the order of the folder links.
            var json = new JObject
                {
                    { "id", folder.FolderGuid},
                    { "name", folder.Name},
                    { "canEdit", folder.CanEdit},
                    { "groups", new JArray(folderGroups.SelectMany(folderGroup => groups, (folderGroup, grp) => new {folderGroup, grp})
                                    .Where(c => c.folderGroup.GroupGuid == c.grp.GroupGuid)
                                    .Select(c => c.grp.Name))
                    }
                };

            // A root folder has an empty ParentFolderGuid. It gets "parentFolder" as an empty
            // string and no "parentFolderGuid" key.
            if(folder.ParentFolderGuid != Guid.Empty)
            {
                json.Add("parentFolder", ContentFolderController.GetContentFolder(folder.ParentFolderGuid, UserSettings.UserGuid).Name);
                json.Add("parentFolderGuid", folder.ParentFolderGuid);
            }
            else
            {
                json.Add("parentFolder", "");
            }

            return json;
        }

        [Route("")]
        public async Task<IHttpActionResult> Post([FromBody]JObject postFolder)
        {
            // The new folder already carries the caller's business unit, so CheckAccess can only
            // fail here on permissions.
            var folder = new ContentFolder();
            folder.FolderGuid = Guid.NewGuid();
            folder.BusinessUnitGuid = UserSettings.BusinessUnit;

            CheckAccess(Access.Create, folder);

            folder.Name = (string)postFolder["name"];

            var parentName = (string)postFolder["parentFolder"];

            // The parent is resolved by name before the name is checked. A body with both a bad
            // parent and no name reports the parentFolder error.
            if (!string.IsNullOrEmpty(parentName))
            {
                var parentFolder = ContentFolderController.GetContentFolderByName(parentName, UserSettings.BusinessUnit, UserSettings.UserGuid);

                // The lookup signals "not found" with an empty FolderGuid rather than null, which
                // is what this test relies on.
                if (parentFolder.FolderGuid != Guid.Empty)
                {
                    folder.ParentFolderGuid = parentFolder.FolderGuid;
                }
                else
                {
                    return ErrorHelper.CreateBadArgument(this, "Unable to find parent Folder '" + parentName + "'", "parentFolder");
                }
            }

            if (string.IsNullOrWhiteSpace(folder.Name))
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "name");
            }

            // The name is trimmed before the length check, so "  Reports  " is stored as "Reports"
            // and counts as 7 characters against the limit of 50.
            folder.Name = folder.Name.Trim();

            if (folder.Name.Length > 50)
            {
                return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", "name");
            }

            // The duplicate check is given the new folder's own id together with the trimmed name.
            if (ContentFolderController.IsDuplicate(UserSettings.BusinessUnit, UserSettings.UserGuid, folder.FolderGuid, folder.Name))
            {
                return ErrorHelper.CreateBadArgument(this, "A folder with this name already exists", "name");
            }

            // This stays null when "groups" is absent or not an array, and then no links are
            // written. An empty array gives an empty list, which also writes no links.
            System.Collections.Generic.List<FolderGroup> matchedGroups = null;
            JArray postedGroups = postFolder["groups"] as JArray;
            if (postedGroups != null)
            {
                GroupCollection buGroups = GroupController.GetGroups(UserSettings.BusinessUnit);

                matchedGroups = new System.Collections.Generic.List<FolderGroup>();

                // Each posted name must match a business-unit group, ignoring case, and the first
                // match wins. The error path names the failing index, for example "groups[2]".
                for (int i = 0; i < postedGroups.Count; i++)
                {
                    var postedGroup = (string)postedGroups[i];
                    bool found = false;
                    foreach (var groupModel in buGroups)
                    {
                        if (string.Equals(postedGroup, groupModel.Name, StringComparison.OrdinalIgnoreCase))
                        {
                            matchedGroups.Add(new FolderGroup() { FolderGuid = folder.FolderGuid, GroupGuid = groupModel.GroupGuid });
                            found = true;
                            break;
                        }
                    }

                    if (!found)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Group not found", $"groups[{i.ToString()}]");
                    }
                }
            }

            // Validation is complete at this point. The folder is saved before the audit entry and
            // before the group links, which need the folder to exist.
            ContentFolderController.Update(folder);

            await AuditController.LogEvent(UserSettings.UserGuid, "Create Content Folder", "Folder Guid: " + folder.FolderGuid.ToString() + " | Folder Name: " + folder.Name, Request.GetClientIpAddress());

            if (matchedGroups != null)
            {
                foreach (var folderGroup in matchedGroups)
                {
                    FolderGroupController.ContentUpdate(folderGroup);
                }
            }

            // Answers 201 with a Location built from the GetAdminContentFolderById route and an
            // empty body.
            return CreatedAtRoute("GetAdminContentFolderById", new { id = folder.FolderGuid.ToString() }, "");
        }

        /// <summary>
        /// Updates the folder with the given id, or creates it under that id when it does not
        /// exist.
        /// </summary>
        [Route("{id}")]
        public async Task<IHttpActionResult> Patch(Guid id, [FromBody]JObject patchFolder)
        {
            Access access = Access.Update;

            var folder = ContentFolderController.GetContentFolder(id, UserSettings.UserGuid);

            if (folder == null)
            {
                // If-Match "*" means the client only accepts an existing folder, so a missing one
                // gets 412 instead of being created.
                if (Request.Headers.IfMatch.Any(head => head.Tag == "*"))
                {
                    return StatusCode(HttpStatusCode.PreconditionFailed);
                }

                folder = new ContentFolder();
                folder.BusinessUnitGuid = UserSettings.BusinessUnit;
                folder.FolderGuid = id;

                // The parent is read only when the folder is being created. On an update, any
                // "parentFolder" in the body is ignored.
                var parentName = (string)patchFolder["parentFolder"];

                if (!string.IsNullOrEmpty(parentName))
                {
                    var parentfolder = ContentFolderController.GetContentFolderByName(parentName, UserSettings.BusinessUnit, UserSettings.UserGuid);

                    if (parentfolder.FolderGuid != Guid.Empty)
                    {
                        folder.ParentFolderGuid = parentfolder.FolderGuid;
                    }
                    else
                    {
                        return ErrorHelper.CreateBadArgument(this, "Unable to find parent Folder '" + parentName + "'", "parentFolder");
                    }
                }

                // The rest of the method uses this switch to require a name, to audit, and to pick
                // 201 over 204.
                access = Access.Create;
            }

            CheckAccess(access, folder);

            var name = (string)patchFolder["name"];
            // The old name is captured before any rename for the audit entry. On create it is
            // null, and string concatenation writes it as empty.
            string oldName = folder.Name;

            // A blank or missing name keeps the current name on update but is rejected on create.
            if (!string.IsNullOrWhiteSpace(name))
            {
                var n = name.Trim();
                if (n.Length > 50)
                {
                    return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", "name");
                }

                // The duplicate check passes the folder's own id, as Post does.
                if (ContentFolderController.IsDuplicate(UserSettings.BusinessUnit, UserSettings.UserGuid, id, n))
                {
                    return ErrorHelper.CreateBadArgument(this, "A folder with this name already exists", "name");
                }

                folder.Name = n;

            }
            else
            {
                if (access == Access.Create)
                    return ErrorHelper.CreateBadArgument(this, "Null value", "name");
            }

            // Posted group names are validated before the folder and the audit entry are saved,
            // so an unknown group returns 400 with nothing stored.
            JArray postedGroups = patchFolder["groups"] as JArray;
            if (postedGroups != null)
            {
                GroupCollection buGroups = GroupController.GetGroups(UserSettings.BusinessUnit);
                for (int i = 0; i < postedGroups.Count; i++)
                {
                    var postedGroup = (string)postedGroups[i];
                    if (!buGroups.Any(g => g.Name.Equals(postedGroup, StringComparison.OrdinalIgnoreCase)))
                    {
                        return ErrorHelper.CreateBadArgument(this, "Group not found", "groups[" + i.ToString() + "]");
                    }
                }
            }

            ContentFolderController.Update(folder);
            // The audit entry is written after the save and before the group links are changed.
            await AuditController.LogEvent(UserSettings.UserGuid, "Edit Content Folder", "Folder Guid: " + folder.FolderGuid.ToString() + " | Folder Name: " + folder.Name + " | Old Folder Name: " + oldName, Request.GetClientIpAddress());


            // A posted "groups" array replaces the folder's whole set of links, while an absent
            // one leaves the links untouched. For example, existing links {A, B} with posted ["b",
            // "C"] keep B, delete A and add C, and an empty array removes every link.
            if (postedGroups != null)
            {
                var foldersToAdd = new System.Collections.Generic.List<Guid>();
                var existingFolders = new System.Collections.Generic.List<FolderGroup>();

                GroupCollection buGroupMap = GroupController.GetGroups(UserSettings.BusinessUnit);
                // These are the current links, read after the folder was saved.
                FolderGroupCollection cfGroupMap = FolderGroupController.GetContentFolderGroups(folder.FolderGuid);
                for (int i = 0; i < postedGroups.Count; i++)
                {
                    var postedGroup = (string)postedGroups[i];
                    var groupModel = buGroupMap.FirstOrDefault(g => g.Name.Equals(postedGroup, StringComparison.OrdinalIgnoreCase));
                    if (groupModel == null)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Group not found", "groups[" + i.ToString() + "]");
                    }

                    // Existing links are kept by identity, and only group ids that have no link
                    // are queued for adding.
                    var matchedGroup = cfGroupMap.FirstOrDefault(fg => fg.GroupGuid == groupModel.GroupGuid);
                    if (matchedGroup != null)
                    {
                        existingFolders.Add(matchedGroup);
                    }
                    else
                    {
                        foldersToAdd.Add(groupModel.GroupGuid);
                    }
                }

                // existingFolders holds the same instances taken from cfGroupMap, so Except leaves
                // exactly the links that were not re-posted. Those links are the ones deleted.
                foreach (var folderGroup in cfGroupMap.Except(existingFolders))
                {
                    FolderGroupController.ContentDelete(folderGroup.FolderGuid, folderGroup.GroupGuid);
                }

                foreach (var groupGuid in foldersToAdd)
                {
                    FolderGroupController.ContentUpdate(new FolderGroup() { FolderGuid = folder.FolderGuid, GroupGuid = groupGuid });
                }
            }

            // Create answers 201 with a Location pointing at the folder, and update answers 204
            // with no body.
            if (access == Access.Create)
            {
                return CreatedAtRoute("GetAdminContentFolderById", new { id = folder.FolderGuid.ToString() }, "");
            }
            else
            {
                return StatusCode(HttpStatusCode.NoContent);
            }
        }

        [Route("{id}")]
        public async Task<IHttpActionResult> Delete(Guid id)
        {
            // The folder is read before deletion so that its name is still available for the audit
            // entry.
            var folder = ContentFolderController.GetContentFolder(id, UserSettings.UserGuid);

            CheckAccess(Access.Delete, folder);

            ContentFolderController.Delete(id);

            // The audit entry reuses the name from the record read before deletion.
            await AuditController.LogEvent(UserSettings.UserGuid, "Delete Content Folder", "Folder Guid: " + folder.FolderGuid.ToString() + " | Folder Name: " + folder.Name, Request.GetClientIpAddress());

            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// This check accepts Publish, User or Design. The permission argument does not change its
        /// outcome.
        /// </summary>
        private static void CheckAccess(Access permission, ContentFolder folder)
        {
            // Permissions are checked first, so a caller without them gets 403 even for a folder
            // that does not exist.
            if (!UserSettings.HasAccess(Permissions.Publish) && !UserSettings.HasAccess(Permissions.User) && !UserSettings.HasAccess(Permissions.Design))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            // A folder in another business unit is reported as 404, just like a missing one.
            if (folder == null || folder.BusinessUnitGuid != UserSettings.BusinessUnit)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }
        }

    }
}

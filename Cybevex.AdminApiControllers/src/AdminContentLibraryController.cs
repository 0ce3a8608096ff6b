/*
 * Provides admin create, read, update, delete and version-export endpoints for content library
 * items. Each action loads or builds a ContentItem and passes it to CheckAccess before it reads or
 * changes anything. Post and Patch both go through PostPatchApply, and the Access value decides
 * what the body must hold: Write for a new item makes name, type and content required, while Edit
 * for an existing one changes only the fields present. PostPatchApply validates and copies fields
 * onto the item, saves it, then stores text or binary content and may refresh project versions.
 * Reads, writes and deletes are written to the audit log.
 */
using Cybevex.ApiControllers.Common;
using Cybevex.Controller;
using Cybevex.Library;
using Cybevex.Model;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using System.Web;
using System.Web.Http;
using System.Web.Http.Results;

namespace Cybevex.AdminApiControllers
{
    [RoutePrefix("api/v1/admin/contentlibrary")]
    [BearerTokenAuthorize]
    public class AdminContentLibraryController : ApiController
    {
        /// <summary>
        /// "Talrarix" is accepted as a location and is stored the same way as "Cybevex".
        /// </summary>
        private const string TALRARIX_LIBRARY = "Talrarix";

        /// <summary>
        /// Get content item base on id
        /// </summary>
        /// <param name="id">Content Id</param>
        /// <returns>An Http Response message</returns>
        [Route("{id}", Name = "GetAdminContentLibraryById")]
        public async Task<JObject> Get(Guid id)
        {
            // CheckAccess runs before content is dereferenced, so an unknown id, or an item in
            // another business unit, becomes 404 rather than a null reference.
            var content = ContentItemController.GetContentItem(id, UserSettings.UserGuid);

            CheckAccess(Access.Read, content);

            // A missing category or folder is reported as an empty string, not omitted.
            var category = CategoryController.GetCategory(content.CategoryId, UserSettings.BusinessUnit);
            var folder = ContentFolderController.GetContentFolder(content.FolderGuid, UserSettings.UserGuid);

            var result = new JObject
            {
                { "id", content.ContentItemGuid },
                { "name", content.Name },
                { "description", content.Description },
                { "category", category?.Name ?? "" },
                { "type", content.ContentTypeId.ToString() },
                { "folderName", folder?.Name ?? "" },
                { "modifiedDateTime", content.ModifiedDateUtc },
                { "modifiedBy", content.ModifiedBy }
            };

            if (content.ContentTypeId == ContentType.Image)
            {
                result["scale"] = content.SizeScale;
            }

            // "location" is emitted only for items stored outside the "Cybevex" provider.
            if (content.ProviderName != "Cybevex")
            {
                result["location"] = content.ProviderName;
            }

            // Image, Attachment, DocumentFragment and Audio items return either the provider
            // reference as "link" or the stored bytes with their extension. Unformatted text
            // returns base64 text. Any other type gets no content field.
            switch (content.ContentTypeId)
            {
                case ContentType.Image:
                case ContentType.Attachment:
                case ContentType.DocumentFragment:
                case ContentType.Audio:

                    if (LibraryService.IsLink(content.ProviderName))
                    {
                        result["link"] = content.ReferenceId;
                    }
                    else
                    {
                        // Uses DateTime.MaxValue as the version point, as the text branch does,
                        // which the audit entry below records as the latest version.
                        var binary = LibraryService.GetData(content.ProviderName, id.ToString(), content.ReferenceId, DateTime.MaxValue);
                        result["binary"] = binary;
                        result["extension"] = content.Extension;
                    }
                    break;
                case ContentType.UnformattedText:
                    {
                        // Text is read from the "Cybevex" provider, UTF-8 encoded and
                        // base64-encoded, which is the same form PostPatchApply decodes from
                        // "binary".
                        result["binary"] = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(LibraryService.GetText("Cybevex", id.ToString(), DateTime.MaxValue)));
                        break;
                    }
            }

            // The audit entry is written only after the response body has been built, so a lookup
            // that throws leaves no export record.
            await AuditController.LogEvent(UserSettings.UserGuid, "Export Content Item", "Content Item Guid: " + id.ToString() + " | Content Item Name: " + content.Name + " | Content Item Version: latest version", Request.GetClientIpAddress());

            return result;
        }

        /// <summary>
        /// Creates the content item
        /// </summary>
        /// <param name="postContent">Request json</param>
        /// <returns>An Http Response message</returns>
        [Route("")]
        public IHttpActionResult Post([FromBody] JObject postContent)
        {
            // The business unit comes from the caller, so CheckAccess's business unit test passes.
            // The folder test runs on the item's initial folder, before any "folderName" in the
            // body is applied.
            var content = new ContentItem
            {
                ContentItemGuid = Guid.NewGuid(),
                BusinessUnitGuid = UserSettings.BusinessUnit
            };

            CheckAccess(Access.Write, content);
            return PostPatchApply(Access.Write, content, postContent);
        }

        /// <summary>
        /// Updates the content item
        /// </summary>
        /// <param name="id">Content Id</param>
        /// <param name="postContent">Json containing updated info</param>
        /// <returns>An Http Response message</returns>
        [Route("{id}")]
        public IHttpActionResult Patch(Guid id, [FromBody] JObject postContent)
        {
            // A missing item makes Patch act as an upsert under the requested id.
            var content = ContentItemController.GetContentItem(id, true);

            var permission = Access.Edit;
            if (content == null)
            {
                // If-Match: * demands an existing item, so it answers 412 instead of creating one.
                if (Request.Headers.IfMatch.Any(head => head.Tag == "*"))
                {
                    return StatusCode(HttpStatusCode.PreconditionFailed);
                }
                content = new ContentItem
                {
                    ContentItemGuid = id,
                    BusinessUnitGuid = UserSettings.BusinessUnit
                };
                // Switching to Write makes PostPatchApply apply the create rules, and the response
                // becomes 201.
                permission = Access.Write;
            }

            CheckAccess(permission, content);

            return PostPatchApply(permission, content, postContent);
        }

        /// <summary>
        /// Validation edits the item in memory and returns 400 before ContentItemController.Update
        /// for any bad field, so a rejected request does not save the item. Field order matters:
        /// type and location are settled before the link, scale and content checks that depend on
        /// them.
        /// </summary>
        private IHttpActionResult PostPatchApply(Access permission, ContentItem content, JObject postContent)
        {
            if (postContent == null)
            {
                return ErrorHelper.CreateBadArgument(this, "Missing content", "");
            }

            // Audit suffix. It stays empty unless an existing name is replaced by a different one.
            string updateLog = "";
            var newName = (string)postContent["name"];
            // A blank name is an error only on create. On edit it leaves the current name.
            if (string.IsNullOrWhiteSpace(newName))
            {
                if (permission == Access.Write)
                {
                    return ErrorHelper.CreateBadArgument(this, "Null value", "name");
                }
            }
            else
            {
                newName = newName.Trim();
                // The 255-character limit is checked after trimming, so surrounding spaces do not
                // count.
                if (newName.Length > 255)
                {
                    return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", "name");

                }

                // Uniqueness is checked within the item's business unit, and the call is given the
                // item's own id.
                if (!ContentItemController.ConfirmUniqueName(content.BusinessUnitGuid, content.ContentItemGuid, newName))
                {
                    return ErrorHelper.CreateBadArgument(this, "Name \"" + newName + "\" is already in use.", "name");
                }

                updateLog = content.Name;
                content.Name = newName;
                // Example: renaming "Logo" to "Logo2" gives " | Old Content Item Name: Logo". A
                // new item (empty old name) or an unchanged name gives "".
                updateLog = String.IsNullOrEmpty(updateLog) || String.Equals(updateLog, content.Name) ? "" : " | Old Content Item Name: " + updateLog;
            }

            // Only a JSON string changes the description. A missing key or any other token type
            // leaves it as it is.
            if (postContent["description"]?.Type == JTokenType.String)
            {
                content.Description = (string)postContent["description"];
            }

            if (postContent["category"]?.Type == JTokenType.String)
            {
                var categoryName = (string)postContent["category"];
                // An empty category string clears the category by setting id 0.
                if (string.IsNullOrEmpty(categoryName))
                {
                    content.CategoryId = 0;
                }
                else
                {
                    // Names match case-insensitively. An unknown name creates the category, then
                    // looks it up again to get its assigned id, and audits the creation.
                    var category = CategoryController.GetCategories(content.BusinessUnitGuid).FirstOrDefault(c => string.Equals(categoryName, c.Name, System.StringComparison.OrdinalIgnoreCase));
                    if (category == null)
                    {
                        category = new Category { Name = categoryName, BusinessUnitGuid = content.BusinessUnitGuid };
                        CategoryController.Update(category);
                        category = CategoryController.GetCategories(content.BusinessUnitGuid).FirstOrDefault(c => string.Equals(categoryName, c.Name, System.StringComparison.OrdinalIgnoreCase));

                        AuditController.LogEvent(UserSettings.UserGuid, "Create Category", "Category ID: " + category.CategoryId + " | Category Name: " + categoryName, Request.GetClientIpAddress());
                    }

                    content.CategoryId = category.CategoryId;
                }
            }

            ContentType type;
            // On edit the type may only be repeated, never changed. The checks below read the
            // item's own type, so they also apply to an edit that leaves "type" out.
            if (Enum.TryParse((string)postContent["type"], out type))
            {
                if (permission == Access.Edit && content.ContentTypeId != type)
                {
                    return ErrorHelper.CreateBadArgument(this, "Invalid value", "type");
                }
                content.ContentTypeId = type;
            }
            else
            {
                // A missing or unparsable type is rejected only on create.
                if (permission == Access.Write)
                {
                    return ErrorHelper.CreateBadArgument(this, "Invalid value", "type");
                }
            }

            if (postContent["folderName"]?.Type == JTokenType.String)
            {
                var folderName = (string)postContent["folderName"];
                if (string.IsNullOrEmpty(folderName))
                {
                    content.FolderGuid = Guid.Empty;

                }
                else
                {
                    // The folder must be one of the caller's own folders in the caller's business
                    // unit, matched case-insensitively; otherwise the answer is 400.
                    var folder = ContentFolderController.GetContentFoldersByUser(UserSettings.BusinessUnit, UserSettings.UserGuid).FirstOrDefault(f => string.Equals(folderName, f.Name, System.StringComparison.OrdinalIgnoreCase));
                    if (folder == null)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Folder not found", "folderName");
                    }
                    content.FolderGuid = folder.FolderGuid;
                }
            }

            // Text items and an empty location always mean the "Cybevex" provider. On edit, the
            // existing provider is left as it is.
            if (content.ContentTypeId == ContentType.UnformattedText || string.IsNullOrEmpty((string)postContent["location"]))
            {
                if (permission == Access.Write)
                {
                    content.ProviderName = "Cybevex";
                    content.ReferenceId = "";
                }
            }
            else
            {
                string location = (string)postContent["location"];
                // Both accepted names store the "Cybevex" provider with an empty reference.
                if (location == TALRARIX_LIBRARY || location == "Cybevex")
                {
                    content.ProviderName = "Cybevex";
                    content.ReferenceId = "";
                }
                else
                {
                    bool found = false;
                    // Any other location must match a registered provider case-insensitively and
                    // is stored with the provider's own spelling. An unmatched name gives 400.
                    foreach (LibraryProvider provider in LibraryService.Providers)
                    {
                        if (System.String.Equals(provider.Name, location, System.StringComparison.OrdinalIgnoreCase))
                        {
                            content.ProviderName = provider.Name;
                            found = true;
                            break;
                        }

                    }

                    if (!found)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Location not found", "location");
                    }
                }
            }

            // A string "link" becomes the reference for any provider. On create, a provider other
            // than "Cybevex" cannot work without one.
            if (postContent["link"]?.Type == JTokenType.String)
            {
                content.ReferenceId = (string)postContent["link"];
            }
            else
            {
                if (permission == Access.Write && content.ProviderName != "Cybevex")
                {
                    return ErrorHelper.CreateBadArgument(this, "Null value", "link");
                }
            }

            // Scale applies only to images and must be a positive JSON integer; 0 or less gives
            // 400. On create, a missing scale defaults to 100. On edit, it leaves the current
            // value.
            if (content.ContentTypeId == ContentType.Image)
            {
                if (postContent["scale"]?.Type == JTokenType.Integer)
                {
                    int scale = (int)postContent["scale"];
                    if (scale > 0)
                    {
                        content.SizeScale = scale;
                    }
                    else
                    {
                        return ErrorHelper.CreateBadArgument(this, "Invalid value", "scale");
                    }
                }
                else
                {
                    if (permission == Access.Write)
                    {
                        content.SizeScale = 100;
                    }
                }
            }

            // Content to store once the item is saved. commitVersion records whether new content
            // was actually written.
            string binary = null;
            byte[] data = null;
            string ext = null;
            bool commitVersion = false;
            string comment = (string)postContent["comment"] ?? "";

            if (content.ContentTypeId == ContentType.UnformattedText)
            {
                if (postContent["binary"]?.Type == JTokenType.String)
                {
                    // The text arrives as base64 of UTF-8 bytes. A malformed base64 string makes
                    // Convert.FromBase64String throw.
                    binary = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String((string)postContent["binary"]));
                }
                else if (permission == Access.Write)
                {
                    return ErrorHelper.CreateBadArgument(this, "Null value", "binary");
                }
            }
            else if (!LibraryService.IsLink(content.ProviderName))
            {
                // Providers that are not links need binary and extension together. On edit, a
                // binary without an extension is ignored, because data stays null.
                if (postContent["binary"]?.Type == JTokenType.String)
                {
                    if (postContent["extension"]?.Type == JTokenType.String)
                    {
                        data = Convert.FromBase64String((string)postContent["binary"]);
                        ext = (string)postContent["extension"];

                        // Extensions include the leading dot and are compared case-insensitively.
                        // Only Image and DocumentFragment have allowed lists, so Attachment and
                        // Audio accept any extension.
                        if ((content.ContentTypeId == ContentType.Image && !(new string[] { ".bmp", ".emf", ".gif", ".jpeg", ".jpg", ".png", ".rle", ".tiff", ".wmf" }.Contains(ext, StringComparer.OrdinalIgnoreCase))) ||
                            (content.ContentTypeId == ContentType.DocumentFragment && !(new string[] { ".doc", ".docx" }.Contains(ext, StringComparer.OrdinalIgnoreCase))))
                        {
                            return ErrorHelper.CreateBadArgument(this, "Invalid value", "extension");
                        }
                    }
                    else if (permission == Access.Write)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Null value", "extension");
                    }
                }
                else
                {
                    // On create, a missing binary for a provider that is not a link is rejected.
                    if (permission == Access.Write)
                    {
                        if (postContent["binary"]?.Type != JTokenType.String)
                        {
                            return ErrorHelper.CreateBadArgument(this, "Null value", "binary");
                        }
                        else
                        {
                            return ErrorHelper.CreateBadArgument(this, "Null value", "extension");
                        }
                    }
                }
            }

            // The item is saved before its content, so the storage calls below always write to an
            // item that exists.
            ContentItemController.Update(content);

            if (content.ContentTypeId == ContentType.UnformattedText)
            {
                if (binary != null)
                {
                    // The request's "comment", or "" if absent, goes with the stored text, and the
                    // write counts as a new version.
                    LibraryService.UpdateText(content.ProviderName, content.ContentItemGuid.ToString(), binary, UserSettings.UserGuid, comment);
                    commitVersion = true;
                }
            }
            else if (!LibraryService.IsLink(content.ProviderName))
            {
                if (data != null)
                {
                    LibraryService.UpdateData(content.ProviderName, content.ContentItemGuid.ToString(), data, ext, UserSettings.UserGuid, comment);
                    commitVersion = true;
                }
            }

            string ip = Request.GetClientIpAddress();
            AuditController.LogEvent(UserSettings.UserGuid, (permission == Access.Edit ? "Edit Content Item" : "Create Content Item"), "Content Item Guid: " + content.ContentItemGuid.ToString() + " | Content Item Name: " + content.Name + updateLog, ip);

            // Project versions are updated only when new content was stored and the business
            // unit's content approval option reads false.
            if (commitVersion)
            {
                if (!GlobalOptionsController.GetContentApproval(UserSettings.BusinessUnit, false))
                {
                    ProjectController.UpdateProjectVersionsByContentItem(content.ContentItemGuid, UserSettings.BusinessUnit, UserSettings.UserGuid, string.Format(Resources.Strings.ContentUpdateComment, content.Name));
                }
            }

            // An edit answers 204. A create answers 201 with a Location pointing at the
            // GetAdminContentLibraryById route.
            if (permission == Access.Edit)
            {
                return StatusCode(HttpStatusCode.NoContent);
            }
            else
            {
                return CreatedAtRoute("GetAdminContentLibraryById", new { id = content.ContentItemGuid.ToString() }, "");

            }
        }

        /// <summary>
        /// Deletes a content item
        /// </summary>
        /// <param name="id">Content Id</param>
        /// <returns>An Http Response message</returns>
        [Route("{id}")]
        public async Task<IHttpActionResult> Delete(Guid id)
        {
            // CheckAccess turns a missing item into 404 before the delete and before content.Name
            // is read for the audit.
            var content = ContentItemController.GetContentItem(id, UserSettings.UserGuid);

            CheckAccess(Access.Delete, content);

            ContentItemController.Delete(id);
            await AuditController.LogEvent(UserSettings.UserGuid, "Delete Content Item", "Content Item Guid: " + id.ToString() + " | Content Item Name: " + content.Name, Request.GetClientIpAddress());

            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Checks in a fixed order: the ContentLibrary permission (403), then existence and
        /// business unit (404, so other units' items look absent), then edit rights on the item's
        /// folder (403).
        /// </summary>
        private static void CheckAccess(Access permission, ContentItem content)
        {
            if (!UserSettings.HasAccess(Permissions.ContentLibrary))
            {
                throw new System.Web.Http.HttpResponseException(new System.Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.Forbidden));
            }

            if (content == null || content.BusinessUnitGuid != UserSettings.BusinessUnit)
            {
                throw new System.Web.Http.HttpResponseException(new System.Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.NotFound));
            }

            if (!ContentFolderController.UserCanEdit(content.FolderGuid, UserSettings.UserGuid))
            {
                throw new System.Web.Http.HttpResponseException(new System.Net.Http.HttpResponseMessage(System.Net.HttpStatusCode.Forbidden));
            }
        }


        /// <summary>
        /// Returns null for Guid.Empty or for a folder id not found in the given collection.
        /// </summary>
        private string GetFolderName(ContentFolderCollection folders, Guid folderGuid)
        {
            if (folderGuid != Guid.Empty)
            {
                return folders.Where(f => f.FolderGuid == folderGuid).FirstOrDefault()?.Name;
            }

            return null;
        }

        /// <summary>
        /// Gets and content item history binary for a particular version and id
        /// </summary>
        /// <param name="id">Content Id</param>
        /// <param name="version">Content item version</param>
        /// <returns>An Http Response message</returns>
        [Route("{id}/history/{version}/export")]
        public async Task<IHttpActionResult> GetHistoryExport(Guid id, string version)
        {
            return await ExportContentItem(id, version);
        }

        private async Task<IHttpActionResult> ExportContentItem(Guid id, string version)
        {
            // CheckAccess applies here too, so exporting a history version needs the same rights
            // as editing the item.
            var content = ContentItemController.GetContentItem(id);
            CheckAccess(Access.Read, content);

            var result = new HttpResponseMessage(HttpStatusCode.OK);
            if (content.ContentTypeId == ContentType.UnformattedText)
            {
                // The version string is passed through unchanged, and the item's own provider is
                // used for both text and binary.
                var txt = LibraryService.GetText(content.ProviderName, id.ToString(), version);
                result.Content = new ByteArrayContent(System.Text.Encoding.UTF8.GetBytes(txt));
            }
            else
            {
                byte[] data = LibraryService.GetData(content.ProviderName, id.ToString(), content.ReferenceId, version);
                result.Content = new ByteArrayContent(data);
            }
            // Example: version "3" is logged as "#3". An empty version is logged as "latest
            // version".
            await AuditController.LogEvent(UserSettings.UserGuid, "Export Content Item", "Content Item Guid: " + id.ToString() + " | Content Item Name: " + content.Name + " | Content Item Version: " + (string.IsNullOrEmpty(version) ? "latest version" : "#" + version), Request.GetClientIpAddress());
            // Both text and binary are sent as application/octet-stream, with the text as raw
            // UTF-8 bytes and not base64.
            result.Content.Headers.ContentType = new MediaTypeHeaderValue("application/octet-stream");
            return new ResponseMessageResult(result);
        }
    }
}

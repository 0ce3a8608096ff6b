/*
 * Exposes admin endpoints that publish projects into folders as project groups: listing the
 * caller's folders with their published forms, reading one group, creating, updating or upserting
 * one, and deleting one. POST and PATCH both first load or build a ProjectGroup, pass it through
 * CheckAccess, and hand it to PostPatchApply, which validates the JSON body, checks the folder,
 * project and layout against the caller's business unit and license, copies the accepted fields
 * onto the group, persists the group, then its output formats, and logs an audit entry. The
 * single-group GET builds JSON with the same key names that PostPatchApply reads, so a fetched
 * group can be edited and sent back.
 */
namespace Cybevex.AdminApiControllers
{
    using System;
    using System.Linq;
    using Cybevex.ApiControllers.Common;
    using Cybevex.Model;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using System.Data;
    using System.Net;
    using System.Net.Http;
    using System.Threading.Tasks;
    using System.Web.Http;
    using System.Web.OData.Query;

    /// <summary>
    /// Every action needs a bearer token. The actions themselves also require the Publish
    /// permission.
    /// </summary>
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/admin/publishedprojects")]
    public class AdminPublishedProjectsController : ApiController
    {
        /// <summary>
        /// Project type ids compared with ProjectTypeId in PostPatchApply: only content and
        /// dashboard projects can be published, and a layoutId must point at a layout-type project.
        /// </summary>
        private const int ContentProjectTypeId = 1;
        private const int LayoutProjectTypeId = 2;
        private const int DashboardProjectTypeId = 6;
        /// <summary>
        /// Compared with the business unit's global DOCX format option to choose Docx2010 over Docx
        /// when a request gives no docx version.
        /// </summary>
        private const int Docx2010FormatOption = 1;
        /// <summary>
        /// Compared with the global PDF format option, not the DOCX one, to choose a PDF/A variant
        /// when a request gives no PDF version; sharing the value 1 with the DOCX constant does not
        /// tie the two together.
        /// </summary>
        private const int PdfA1BFormatOption = 1;

        /// <summary>
        /// Lists every folder of the caller's business unit, each with the forms published into it;
        /// the Publish check is done inline because there is no single group to pass to
        /// CheckAccess.
        /// </summary>
        [Route("")]
        public JObject Get(ODataQueryOptions<JObject> queryOptions)
        {
            // Throwing HttpResponseException ends the request with 403 at once, so no folder data
            // is read for a caller without Publish.
            if (!UserSettings.HasAccess(Permissions.Publish))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            // Folders are scoped by the caller's business unit, so folders of other units never
            // appear.
            var folders = Controller.FolderController.GetFolders(UserSettings.BusinessUnit);

            var result = new JArray();
            foreach (var folder in folders)
            {
                var jFolder = new JObject
                {
                    { "id", folder.FolderGuid },
                    { "name", folder.Name }
                };

                var forms = new JArray();
                // Each published group in the folder becomes one form entry carrying its group id,
                // name and content project id.
                foreach (var f in Controller.ProjectGroupController.GetProjectGroupsByFolder(folder.FolderGuid, true))
                {
                    var form = new JObject
                    {
                        { "id", f.ProjectGroupGuid },
                        { "name", f.Name },
                        { "projectId", f.ContentGuid }
                    };

                    // layoutId is left out both when the layout is null and when it is Guid.Empty,
                    // the value PostPatchApply stores when a request clears the layout with an
                    // explicit null.
                    if (f.LayoutGuid != null && f.LayoutGuid != Guid.Empty)
                    {
                        form.Add("layoutId", f.LayoutGuid);
                    }

                    forms.Add(form);
                }

                jFolder.Add("forms", forms);

                result.Add(jFolder);
            }

            // Response shape is { folders: [ { id, name, forms: [ { id, name, projectId, layoutId?
            // } ] } ] }; a folder with no published groups still appears with an empty forms
            // array.
            return new JObject
            {
                { "folders", result }
            };
        }

        /// <summary>
        /// The route name is used by CreatedAtRoute in PostPatchApply to build the Location header
        /// of a new group.
        /// </summary>
        [Route("{id}", Name = "GetAdminPublishedProjectById")]
        public JObject Get(Guid id)
        {
            // The group is loaded before CheckAccess because the access check needs its
            // ContentGuid; a missing id makes CheckAccess throw 404, so the code below can
            // dereference group without a null check.
            var group = Controller.ProjectGroupController.GetProjectGroup(id, true);
            CheckAccess(Access.Read, group);
            // The group's stored output rows, each turned into one entry under document,
            // presentation or spreadsheet.
            var groupOutput = Controller.GroupOutputController.GetGroupOutput(id);

            var documentResult = new JArray();
            var presentationResult = new JArray();
            var spreadsheetResult = new JArray();

            // Several enum values report the same extension, for example Pdf, PresPdf and
            // SpreadPdf all as "pdf"; the array an entry sits in is what tells them apart, and
            // PostPatchApply reads the same arrays to map them back.
            foreach (var item in groupOutput)
            {
                switch (item.OutputType)
                {
                    case OutputType.Doc:
                        documentResult.Add(new JObject
                        {
                            { "extension", "doc" },
                            { "lock", item.Lock },
                        });
                        break;
                    case OutputType.Docx:
                    // Both DOCX variants share one entry and differ only in version, "2010" for
                    // Docx2010 and "2007" otherwise, the exact strings PostPatchApply accepts.
                    case OutputType.Docx2010:
                        documentResult.Add(new JObject
                        {
                            { "extension", "docx" },
                            { "version", item.OutputType == OutputType.Docx2010 ? "2010" : "2007" },
                            { "lock", item.Lock },
                        });
                        break;
                    case OutputType.Pdf:
                    // PDF and PDF/A become one "pdf" entry whose version is "PDF/A-1b" or
                    // "PDF1.5"; only document PDFs also carry embedFullFonts and createOutline.
                    case OutputType.PdfA:
                        documentResult.Add(new JObject
                        {
                            { "extension", "pdf" },
                            { "version", item.OutputType == OutputType.PdfA ? "PDF/A-1b" : "PDF1.5" },
                            { "lock", item.Lock },
                            { "embedFullFonts", item.EmbedFullFonts },
                            { "createOutline", item.CreateOutline },
                        });
                        break;
                    // Rtf carries only its extension; PostPatchApply likewise reads no other field
                    // for this format.
                    case OutputType.Rtf:
                        documentResult.Add(new JObject
                        {
                            { "extension", "rtf" }
                        });
                        break;
                    case OutputType.Odt:
                        documentResult.Add(new JObject
                        {
                            { "extension", "odt" }
                        });
                        break;
                    case OutputType.Xps:
                        documentResult.Add(new JObject
                        {
                            { "extension", "xps" },
                            { "lock", item.Lock },
                        });
                        break;
                    case OutputType.Mht:
                        documentResult.Add(new JObject
                        {
                            { "extension", "mht" }
                        });
                        break;
                    // Ps is reported as "ps", and PostPatchApply maps "ps" back to
                    // Ps, so the round trip stays consistent.
                    case OutputType.Ps:
                        documentResult.Add(new JObject
                        {
                            { "extension", "ps" }
                        });
                        break;
                    // Presentation formats go into their own array; the PDF and XPS cases use the
                    // presentation-specific enum values.
                    case OutputType.Pptx:
                        presentationResult.Add(new JObject
                        {
                            { "extension", "pptx" },
                            { "lock", item.Lock },
                        });
                        break;
                    case OutputType.PresPdf:
                    case OutputType.PresPdfA:
                        presentationResult.Add(new JObject
                        {
                            { "extension", "pdf" },
                            { "version", item.OutputType == OutputType.PresPdfA ? "PDF/A-1b" : "PDF1.5" },
                            { "lock", item.Lock },
                        });
                        break;
                    case OutputType.PresXps:
                        presentationResult.Add(new JObject
                        {
                            { "extension", "xps" },
                            { "lock", item.Lock },
                        });
                        break;
                    case OutputType.Odp:
                        presentationResult.Add(new JObject
                        {
                            { "extension", "odp" }
                        });
                        break;
                    // Spreadsheet formats go into the third array, again with spreadsheet-specific
                    // PDF and XPS values.
                    case OutputType.Xlsx:
                        spreadsheetResult.Add(new JObject
                        {
                            { "extension", "xlsx" },
                            { "lock", item.Lock },
                        });
                        break;
                    case OutputType.Xls:
                        spreadsheetResult.Add(new JObject
                        {
                            { "extension", "xls" },
                            { "lock", item.Lock },
                        });
                        break;
                    case OutputType.SpreadPdf:
                    case OutputType.SpreadPdfA:
                        spreadsheetResult.Add(new JObject
                        {
                            { "extension", "pdf" },
                            { "version", item.OutputType == OutputType.SpreadPdfA ? "PDF/A-1b" : "PDF1.5" },
                            { "lock", item.Lock },
                        });
                        break;
                    case OutputType.SpreadXps:
                        spreadsheetResult.Add(new JObject
                        {
                            { "extension", "xps" },
                            { "lock", item.Lock },
                        });
                        break;
                    case OutputType.Ods:
                        spreadsheetResult.Add(new JObject
                        {
                            { "extension", "ods" }
                        });
                        break;
                    // Any output type not listed above is left out of the response entirely.
                    default:
                        break;
                }
            }

            // Model names are renamed for the API; PostPatchApply reads these same three keys
            // under messages.
            var messages = new JObject
            {
                { "helpText", group.HelpText },
                { "wizardFinishPageMessage", group.FinishText },
                { "completionPageMessage", group.PostGenerateText },
            };

            // troubleshootingMode is written as an int because PostPatchApply only accepts an
            // Integer token there and casts it back to TroubleshootingType.
            var options = new JObject
            {
                { "allowPreview", group.AllowPreview },
                { "allowRestartAfterSubmission", group.AllowRestart },
                { "allowSave", group.AllowSave },
                { "autoCreateInProgressForms", group.AutoCreateInProgressForms },
                { "formInteractionLog", group.LogPageTransition },
                { "enforceValidation", group.EnforceValidation },
                { "updateDocumentFields", group.UpdateDocumentFields },
                { "hideNavigationPane", group.HideNavigationPane },
                { "showFormActivity", group.ShowFormActivity },
                { "matchProjectVersionLoadingInProgress", group.MatchProjectVersion },
                { "restrictAvailabilityDates", group.EnforceAvailabilityPeriod },
                { "allowOfflineLaunch", group.OfflineDataSources },
                { "troubleshootingMode", (int) group.TroubleshootingMode },
                { "isHomePage", group.IsHomePage }
            };

            // availabilityDates is emitted only while the period is enforced, and each end appears
            // only when it has a value, so a one-sided window shows just from or just until.
            if (group.EnforceAvailabilityPeriod)
            {
                var availabilityDates = new JObject();

                if (group.PublishStartDate.HasValue)
                {
                    availabilityDates["from"] = group.PublishStartDate.Value;
                }

                if (group.PublishFinishDate.HasValue)
                {
                    availabilityDates["until"] = group.PublishFinishDate.Value;
                }

                options["availabilityDates"] = availabilityDates;
            }

            var outputFormats = new JObject
            {
                { "document", documentResult },
                { "presentation", presentationResult },
                { "spreadsheet", spreadsheetResult }
            };

            // Unlike the folder listing, layoutId is always present here, even when it is null or
            // Guid.Empty.
            var result = new JObject
            {
                { "id", group.ProjectGroupGuid },
                { "folderId", group.FolderGuid },
                { "projectId", group.ContentGuid },
                { "layoutId", group.LayoutGuid },
                { "messages", messages },
                { "options", options },
                { "outputFormats", outputFormats }
            };

            // Versions are omitted when null or empty; the empty string is what PostPatchApply
            // stores when it wipes a version.
            if (!string.IsNullOrEmpty(group.ContentVersion))
            {
                result["projectVersion"] = group.ContentVersion;
            }

            if (!string.IsNullOrEmpty(group.LayoutVersion))
            {
                result["layoutVersion"] = group.LayoutVersion;
            }

            // The skin is serialized with camel-case property names and parsed back into a JObject
            // so it can be nested in the result as theme; a skin without settings is left out.
            if (group.Skin != null && group.Skin.HasSkinSettings)
            {
                result["theme"] = JObject.Parse(JsonConvert.SerializeObject(group.Skin, new JsonSerializerSettings
                { 
                    ContractResolver = new Newtonsoft.Json.Serialization.CamelCasePropertyNamesContractResolver()
                }));
            }

            return result;
        }

        /// <summary>
        /// Reports the Publish permission as a boolean instead of throwing 403, so a client can
        /// test it before calling the other actions.
        /// </summary>
        [Route("CanPublish"), HttpGet]
        public JObject CanPublish()
        {
            return new JObject  
            {
                { "canPublish", UserSettings.HasAccess(Permissions.Publish) }
            };
        }

        /// <summary>
        /// Creates a group from a fresh ProjectGroup; with Access.Create, CheckAccess only tests
        /// the Publish permission, and PostPatchApply then requires folderId and projectId and
        /// assigns an id when ProjectGroupGuid is Guid.Empty.
        /// </summary>
        [Route("")]
        public IHttpActionResult Post([FromBody] JObject postProjectGroup)
        {
            var projGroup = new ProjectGroup();
            CheckAccess(Access.Create, projGroup);

            return PostPatchApply(Access.Create, projGroup, postProjectGroup);
        }

        [Route("{id}")]
        public IHttpActionResult Patch(Guid id, [FromBody] JObject postProjectGroup)
        {
            // Patch is an upsert: an existing group is edited, and a missing one is created under
            // the id from the URL unless the client demands an existing resource.
            var permission = Access.Edit;

            var projGroup = Controller.ProjectGroupController.GetProjectGroup(id, true);
            if (projGroup == null)
            {
                // If-Match: * means the client only wants to change an existing group, so a
                // missing group answers 412 instead of being created.
                if (Request.Headers.IfMatch.Any(head => head.Tag == "*"))
                {
                    return StatusCode(HttpStatusCode.PreconditionFailed);
                }
                else
                {
                    // The URL id is kept on the new group, so PostPatchApply's id assignment for
                    // Guid.Empty is skipped; switching to Access.Create makes folderId and
                    // projectId required and applies the creation defaults.
                    projGroup = new ProjectGroup();
                    projGroup.ProjectGroupGuid = id;
                    permission = Access.Create;
                }
            }

            // CheckAccess runs with the chosen permission; for a new group it only checks Publish,
            // because the group has no content project yet to test folder rights against.
            CheckAccess(permission, projGroup);

            return PostPatchApply(permission, projGroup, postProjectGroup);
        }

        [Route("{id}")]
        public async Task<IHttpActionResult> Delete(Guid id)
        {
            // Loading the group first lets CheckAccess answer 404 for an unknown id and supplies
            // the ContentGuid and FolderGuid that the audit entry still uses after the delete.
            var group = Controller.ProjectGroupController.GetProjectGroup(id, true);

            CheckAccess(Access.Delete, group);

            // The group is deleted before the audit event is written, and the audit call is
            // awaited, so the 204 is sent only after logging completes.
            Controller.ProjectGroupController.Delete(id);
            
            await Controller.AuditController.LogEvent(UserSettings.UserGuid, "UnPublish Project", "Project Guid: " + group.ContentGuid.ToString() + " | Project Group Guid: " + id.ToString() + " | UnPublished Folder Guid: " + group.FolderGuid.ToString(), Request.GetClientIpAddress());

            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Shared body of Post and Patch: parses and checks the request in a fixed order, folder
        /// and project fields, layout, ownership and type of each referenced item, requested
        /// versions, duplicate publish, license, and only then edits the group; every validation
        /// failure returns a bad-argument result before anything is persisted, though the group
        /// object may already be changed in memory. The persisting steps run last: removal of stale
        /// output rows, the group update, the output updates, then the audit entry.
        /// </summary>
        private IHttpActionResult PostPatchApply(Access permission, ProjectGroup group, JObject postProjectGroup)
        {
            // Both ids are always assigned before use: each branch below either sets them from the
            // body or the stored group, or returns.
            Guid folderGuid;
            Guid projectGuid;

            // These three carry a third state: null means the request did not mention the field
            // and the stored value stays; for layouts, Guid.Empty with an empty version means the
            // layout is being cleared.
            Guid? layoutGuid = null;
            string projectVersion = null;
            string layoutVersion = null;

            // Collects the requested output rows; each has-format flag records whether the request
            // gave at least one entry for that family, which decides below whether defaults are
            // added and stale rows removed.
            var groupOutputList = new System.Collections.Generic.List<GroupOutput>();
            bool hasDocumentFormat = false;
            bool hasPresentationFormat = false;
            bool hasSpreadsheetFormat = false;

            // A missing, null or empty folderId is an error when creating; when editing it keeps
            // the group's current folder.
            if (string.IsNullOrEmpty((string)postProjectGroup["folderId"]))
            {
                if (permission == Access.Create)
                {
                    return ErrorHelper.CreateBadArgument(this, "Null value", "folderId");
                }

                folderGuid = group.FolderGuid;
            }
            else if (!Guid.TryParse((string)postProjectGroup["folderId"], out folderGuid))
            {
                return ErrorHelper.CreateBadArgument(this, "Invalid value", "folderId");
            }

            // projectId follows the same rule as folderId, and projectVersion is only read when
            // projectId is given, so on an edit a bare projectVersion is ignored.
            if (string.IsNullOrEmpty((string)postProjectGroup["projectId"]))
            {
                if (permission == Access.Create)
                {
                    return ErrorHelper.CreateBadArgument(this, "Null value", "projectId");
                }

                projectGuid = group.ContentGuid;
            }
            else
            {
                if (!Guid.TryParse((string)postProjectGroup["projectId"], out projectGuid))
                {
                    return ErrorHelper.CreateBadArgument(this, "Invalid value", "projectId");
                }

                // Only a string token counts as a version; a number or other type leaves
                // projectVersion null, meaning no change.
                if (postProjectGroup["projectVersion"]?.Type == JTokenType.String)
                {
                    projectVersion = (string)postProjectGroup["projectVersion"];
                }
            }

            // Three cases for layoutId: absent keeps the stored layout, JSON null clears it by
            // storing Guid.Empty and an empty version, and a string must parse as a Guid;
            // layoutVersion is read only in that last case.
            if (postProjectGroup["layoutId"] != null)
            {
                if (postProjectGroup["layoutId"].Type == JTokenType.Null)
                {
                    layoutGuid = Guid.Empty;
                    layoutVersion = "";
                }
                else
                {
                    Guid parsedLayoutGuid;
                    if (!Guid.TryParse((string)postProjectGroup["layoutId"], out parsedLayoutGuid))
                    {
                        return ErrorHelper.CreateBadArgument(this, "Invalid value", "layoutId");
                    }

                    layoutGuid = parsedLayoutGuid;

                    if (postProjectGroup["layoutVersion"]?.Type == JTokenType.String)
                    {
                        layoutVersion = (string)postProjectGroup["layoutVersion"];
                    }
                }                
            }

            // The folder must exist and belong to the caller's business unit; both failures give
            // the same message.
            var folder = Controller.FolderController.GetFolder(folderGuid);
            if (folder == null || folder.BusinessUnitGuid != UserSettings.BusinessUnit)
            {
                return ErrorHelper.CreateBadArgument(this, "Folder not found", "folderId");
            }

            // The project must exist in the caller's business unit; a project from another unit
            // gets the same not-found result as a missing one.
            var project = Controller.ProjectController.GetProject(projectGuid);
            if (project == null || project.BusinessUnitGuid != UserSettings.BusinessUnit)
            {
                return ErrorHelper.CreateBadArgument(this, "Project not found", "contentId");
            }

            // Layout-type and other project types are rejected here; only content and dashboard
            // projects can be published.
            if (project.ProjectTypeId != ContentProjectTypeId && project.ProjectTypeId != DashboardProjectTypeId)
            {
                return ErrorHelper.CreateBadArgument(this, "Project must be a content or dashboard project", "contentId");
            }

            // A requested version must equal, as an exact case-sensitive string, the
            // Template_Version of one of the project's version rows; an empty or absent version
            // skips the check.
            if (!string.IsNullOrEmpty(projectVersion))
            {
                var projects = Controller.ProjectController.GetProjectVersions(projectGuid);
                bool foundVersion = false;
                foreach (DataRow p in projects.Rows)
                {
                    if (p["Template_Version"].ToString() == projectVersion)
                    {
                        foundVersion = true;
                        break;
                    }
                }

                if (!foundVersion)
                {
                    return ErrorHelper.CreateBadArgument(this, "Version not found", "contentVersion");
                }
            }

            // The layout is checked only when a real id was given; null (keep) and Guid.Empty
            // (clear) need no lookup.
            if (layoutGuid != null && layoutGuid != Guid.Empty)
            {
                var layout = Controller.ProjectController.GetProject((Guid)layoutGuid);
                if (layout == null || layout.BusinessUnitGuid != UserSettings.BusinessUnit)
                {
                    return ErrorHelper.CreateBadArgument(this, "Project not found", "layoutId");
                }

                if (layout.ProjectTypeId != LayoutProjectTypeId)
                {
                    return ErrorHelper.CreateBadArgument(this, "Project is not a layout type", "layoutId");
                }

                // Same version rule as for the project: the requested layoutVersion must match a
                // Template_Version row of the layout exactly.
                if (!string.IsNullOrEmpty(layoutVersion))
                {
                    var layouts = Controller.ProjectController.GetProjectVersions((Guid)layoutGuid);
                    bool foundVersion = false;
                    foreach (DataRow l in layouts.Rows)
                    {
                        if (l["Template_Version"].ToString() == layoutVersion)
                        {
                            foundVersion = true;
                            break;
                        }
                    }

                    if (!foundVersion)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Version not found", "layoutVersion");
                    }
                }
            }

            // Check not published to same folder already (except for itself)
            foreach (var pubForm in Controller.ProjectGroupController.GetProjectGroupsByFolder(folderGuid))
            {
                // A project may be published only once per folder; the group's own row is skipped,
                // so an edit that keeps the same folder and project passes this check.
                if (pubForm.ContentGuid == projectGuid && group.ProjectGroupGuid != pubForm.ProjectGroupGuid)
                {
                    return ErrorHelper.CreateBadArgument(this, "This project has already been published to this folder.", "projectId", "exists", "");
                }
            }

            // The license controller reports why a publish is refused through the ref argument,
            // and each known reason is turned into its own message suffix.
            var projLicenseError = LicenseCheckError.None;
            if (!Controller.LicenseController.CheckForProjectLicense(UserSettings.BusinessUnit, folderGuid, projectGuid, false, 1, ref projLicenseError))
            {
                string errorMessageSuffix;
                switch (projLicenseError)
                {
                    case LicenseCheckError.LicenseExpired:
                        errorMessageSuffix = "Product License Key has expired or is no longer valid.";
                        break;
                    case LicenseCheckError.AnonymousProjectLicensesExceedsLimit:
                        errorMessageSuffix = "Anonymous project license count exceeds the maximum number of available licenses.";
                        break;
                    case LicenseCheckError.InternalProjectLicensesExceedsLimit:
                        errorMessageSuffix = "Authenticated User project license count exceeds the maximum number of available licenses.";
                        break;
                    default:
                        errorMessageSuffix = "License restriction.";
                        break;
                }
                return ErrorHelper.CreateBadArgument(this, "Project cannot be published to this folder. " + errorMessageSuffix, "projectId", "licensing", "");
            }

            // Only groups without an id reach here, which is the POST path; PATCH creation already
            // carries the URL id.
            if (group.ProjectGroupGuid == Guid.Empty)
            {
                if (Controller.ProjectGroupController.GetProjectGroup(projectGuid) == null)
                {
                    // API version 1.0 used project Id, could still be using this - but only for new publishes.
                    group.ProjectGroupGuid = projectGuid;
                }
                else
                {
                    // A group already uses the project's id, so the new group gets a random id
                    // instead.
                    group.ProjectGroupGuid = Guid.NewGuid();
                }
            }

            // Validation is complete; from here the group object is changed.
            group.FolderGuid = folderGuid;
            // Switching to a different project without naming a version wipes the old pin, since
            // it belonged to another project; for example, stored project A with version "2" and a
            // request for project B with no projectVersion leaves ContentVersion as "", while a
            // request that keeps project A leaves "2" untouched.
            if (projectVersion == null && projectGuid != group.ContentGuid)
            {
                projectVersion = "";
            }

            // The same wipe applies to a layout that is given and differs from the stored one; an
            // unchanged layout keeps its version, and a cleared layout already set layoutVersion
            // to "".
            if (layoutVersion == null && layoutGuid != null && layoutGuid != group.LayoutGuid)
            {
                layoutVersion = "";
            }

            group.ContentGuid = projectGuid;
            // A null layoutGuid means layoutId was absent, so the stored layout stays; Guid.Empty
            // from an explicit null is stored as is.
            group.LayoutGuid = layoutGuid == null ? group.LayoutGuid : layoutGuid;

            // A null version means no change. The empty string set when a layout is cleared, or
            // when the project or layout changes without a version, is stored and wipes the old
            // version.
            if (projectVersion != null)
            {
                group.ContentVersion = projectVersion;
            }

            if (layoutVersion != null)
            {
                group.LayoutVersion = layoutVersion;
            }

            // Messages are merged field by field: only string values are applied, and missing or
            // non-string fields keep their stored text.
            var messages = postProjectGroup["messages"];
            if (messages != null && messages.Type == JTokenType.Object)
            {
                if (messages["helpText"]?.Type == JTokenType.String)
                {
                    group.HelpText = (string)messages["helpText"];
                }

                if (messages["wizardFinishPageMessage"]?.Type == JTokenType.String)
                {
                    group.FinishText = (string)messages["wizardFinishPageMessage"];
                }

                if (messages["completionPageMessage"]?.Type == JTokenType.String)
                {
                    group.PostGenerateText = (string)messages["completionPageMessage"];
                }

            }

            var options = postProjectGroup["options"];
            // When creating with the InteractionLog module licensed, logging starts from the
            // business unit's global setting; an explicit formInteractionLog in options, applied
            // below, overrides it.
            if (permission == Access.Create && Controller.LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.InteractionLog))
            {
                group.LogPageTransition = Controller.GlobalOptionsController.GetLogInteraction(UserSettings.BusinessUnit, false);
            }

            // Options are merged the same way as messages: each key is applied only when its token
            // has the expected type, and all others keep the group's current values.
            if (options != null && options.Type == JTokenType.Object)
            {
                if (options["allowPreview"]?.Type == JTokenType.Boolean)
                {
                    group.AllowPreview = (bool)options["allowPreview"];
                }

                if (options["allowRestartAfterSubmission"]?.Type == JTokenType.Boolean)
                {
                    group.AllowRestart = (bool)options["allowRestartAfterSubmission"];
                }

                if (options["allowSave"]?.Type == JTokenType.Boolean)
                {
                    group.AllowSave = (bool)options["allowSave"];
                }

                if (options["autoCreateInProgressForms"]?.Type == JTokenType.Boolean)
                {
                    group.AutoCreateInProgressForms = (bool)options["autoCreateInProgressForms"];
                }

                if (options["formInteractionLog"]?.Type == JTokenType.Boolean)
                {
                    // Logging can be switched on only while the InteractionLog module is licensed;
                    // a request for true without it stores false.
                    group.LogPageTransition = (bool)options["formInteractionLog"]
                        && Controller.LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.InteractionLog);
                }

                if (options["enforceValidation"]?.Type == JTokenType.Boolean)
                {
                    group.EnforceValidation = (bool)options["enforceValidation"];
                }

                if (options["updateDocumentFields"]?.Type == JTokenType.Boolean)
                {
                    group.UpdateDocumentFields = (bool)options["updateDocumentFields"];
                }

                if (options["hideNavigationPane"]?.Type == JTokenType.Boolean)
                {
                    group.HideNavigationPane = (bool)options["hideNavigationPane"];
                }

                if (options["showFormActivity"]?.Type == JTokenType.Boolean)
                {
                    group.ShowFormActivity = (bool)options["showFormActivity"];
                }

                if (options["matchProjectVersionLoadingInProgress"]?.Type == JTokenType.Boolean)
                {
                    group.MatchProjectVersion = (bool)options["matchProjectVersionLoadingInProgress"];
                }

                if (options["restrictAvailabilityDates"]?.Type == JTokenType.Boolean)
                {
                    group.EnforceAvailabilityPeriod = (bool)options["restrictAvailabilityDates"];
                }

                if (options["allowOfflineLaunch"]?.Type == JTokenType.Boolean)
                {
                    group.OfflineDataSources = (bool)options["allowOfflineLaunch"];
                }

                // The integer is cast straight to TroubleshootingType, the reverse of the int cast
                // in Get.
                if (options["troubleshootingMode"]?.Type == JTokenType.Integer)
                {
                    group.TroubleshootingMode = (TroubleshootingType)(int)options["troubleshootingMode"];
                }

                if (options["isHomePage"]?.Type == JTokenType.Boolean)
                {
                    group.IsHomePage = (bool)options["isHomePage"];
                }

                // This reads the group's resulting flag, so dates are checked when enforcement was
                // just turned on or was already on and this request left it alone.
                if (group.EnforceAvailabilityPeriod)
                {
                    var dates = options["availabilityDates"];
                    if (dates != null && dates.Type == JTokenType.Object)
                    {
                        // A Date token sets an end, an explicit null clears it, and an absent key
                        // or any other token type keeps the stored value.
                        if (dates["from"]?.Type == JTokenType.Date)
                        {
                            group.PublishStartDate = (DateTime)dates["from"];
                        }
                        else if (dates["from"]?.Type == JTokenType.Null)
                        {
                            group.PublishStartDate = null;
                        }

                        if (dates["until"]?.Type == JTokenType.Date)
                        {
                            group.PublishFinishDate = (DateTime)dates["until"];
                        }
                        else if (dates["until"]?.Type == JTokenType.Null)
                        {
                            group.PublishFinishDate = null;
                        }
                    }

                    // After merging, at least one end must remain; sending from: null while the
                    // stored until is also empty fails here.
                    if (!group.PublishStartDate.HasValue && !group.PublishFinishDate.HasValue)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Either 'from' or 'until' are required fields if 'restrictAvailabilityDates' is true", "availabilityDates.from");
                    }
                }
                else
                {
                    // Turning enforcement off inside options also wipes both stored dates; a
                    // request with no options object leaves them as they were.
                    group.PublishStartDate = null;
                    group.PublishFinishDate = null;
                }
            }

            // Dashboard projects always get these settings, whatever the request or stored values
            // say, so they also override options sent in this same request.
            if (project.ProjectTypeId == DashboardProjectTypeId)
            {
                group.HideNavigationPane = true;
                group.AllowSave = false;
                group.AutoCreateInProgressForms = false;
                group.EnforceValidation = false;
                group.UpdateDocumentFields = false;
                group.ShowFormActivity = false;
            }

            // Output formats are rebuilt only from arrays; a family that is not a JArray is
            // treated as absent.
            var outputFormats = postProjectGroup["outputFormats"];
            if (outputFormats != null && outputFormats.Type == JTokenType.Object)
            {
                var documentFormats = outputFormats["document"] as JArray;
                var presentationFormats = outputFormats["presentation"] as JArray;
                var spreadsheetFormats = outputFormats["spreadsheet"] as JArray;

                if (documentFormats != null)
                {
                    for (int i = 0; i < documentFormats.Count; i++)
                    {
                        var groupOutput = new GroupOutput();
                        groupOutput.GroupGuid = group.ProjectGroupGuid;

                        // Each element is cast to JObject, so an element that is not an object
                        // throws at this cast instead of producing a bad-argument result.
                        var docFormat = (JObject)documentFormats[i];
                        var extension = (string)docFormat["extension"];
                        // The flag is set before the extension is checked; an invalid entry
                        // returns an error anyway, so the flag is only used on success.
                        hasDocumentFormat = true;

                        if (string.IsNullOrEmpty(extension))
                        {
                            return ErrorHelper.CreateBadArgument(this, "Expected string value", string.Format("outputFormats.document[{0}]", i));
                        }

                        // Extensions are matched case-insensitively, while version strings below
                        // must match exactly.
                        switch (extension.ToLower())
                        {
                            case "doc":
                                groupOutput.OutputType = OutputType.Doc;
                                if (docFormat["lock"]?.Type == JTokenType.Boolean)
                                {
                                    groupOutput.Lock = (bool)docFormat["lock"];
                                }
                                groupOutputList.Add(groupOutput);
                                break;
                            case "docx":
                                groupOutput.OutputType = OutputType.Docx;
                                // A string version must be "2007" or "2010"; with no string
                                // version the business unit's global DOCX option decides, and any
                                // other string is rejected.
                                if (docFormat["version"]?.Type == JTokenType.String)
                                {
                                    if ((string)docFormat["version"] == "2007")
                                    {
                                        groupOutput.OutputType = OutputType.Docx;
                                    }
                                    else if ((string)docFormat["version"] == "2010")
                                    {
                                        groupOutput.OutputType = OutputType.Docx2010;
                                    }
                                    else
                                    {
                                        return ErrorHelper.CreateBadArgument(this, "Invalid value", string.Format("outputFormats.document[{0}].version", i));
                                    }
                                }
                                else if (Controller.GlobalOptionsController.GetDocxFormat(UserSettings.BusinessUnit, false) == Docx2010FormatOption)
                                {
                                    groupOutput.OutputType = OutputType.Docx2010;
                                }
                                
                                if (docFormat["lock"]?.Type == JTokenType.Boolean)
                                {
                                    groupOutput.Lock = (bool)docFormat["lock"];
                                }
                                groupOutputList.Add(groupOutput);
                                break;
                            case "pdf":
                                groupOutput.OutputType = OutputType.Pdf;
                                // Same rule as DOCX with "PDF/A-1b" and "PDF1.5", falling back to
                                // the global PDF option when the version is absent.
                                if (docFormat["version"]?.Type == JTokenType.String)
                                {
                                    if ((string)docFormat["version"] == "PDF/A-1b")
                                    {
                                        groupOutput.OutputType = OutputType.PdfA;
                                    }
                                    else if ((string)docFormat["version"] == "PDF1.5")
                                    {
                                        groupOutput.OutputType = OutputType.Pdf;
                                    }
                                    else
                                    {
                                        return ErrorHelper.CreateBadArgument(this, "Invalid value", string.Format("outputFormats.document[{0}].version", i));
                                    }
                                }
                                else if (Controller.GlobalOptionsController.GetPdfFormat(UserSettings.BusinessUnit, false) == PdfA1BFormatOption)
                                {
                                    groupOutput.OutputType = OutputType.PdfA;
                                }
                                
                                if (docFormat["lock"]?.Type == JTokenType.Boolean)
                                {
                                    groupOutput.Lock = (bool)docFormat["lock"];
                                }

                                if (docFormat["embedFullFonts"]?.Type == JTokenType.Boolean)
                                {
                                    groupOutput.EmbedFullFonts = (bool)docFormat["embedFullFonts"];
                                }
                                else
                                {
                                    // When the request does not say, font embedding follows the
                                    // business unit's global setting, while createOutline stays at
                                    // the new GroupOutput's default.
                                    groupOutput.EmbedFullFonts = Controller.GlobalOptionsController.GetEmbedFonts(UserSettings.BusinessUnit, false);
                                }

                                if (docFormat["createOutline"]?.Type == JTokenType.Boolean)
                                {
                                    groupOutput.CreateOutline = (bool)docFormat["createOutline"];
                                }
                                groupOutputList.Add(groupOutput);
                                break;
                            // These formats take no settings; any lock, version or other field
                            // sent with them is ignored.
                            case "rtf":
                                groupOutput.OutputType = OutputType.Rtf;
                                groupOutputList.Add(groupOutput);
                                break;
                            case "odt":
                                groupOutput.OutputType = OutputType.Odt;
                                groupOutputList.Add(groupOutput);
                                break;
                            case "xps":
                                groupOutput.OutputType = OutputType.Xps;
                                groupOutputList.Add(groupOutput);
                                break;
                            case "ps":
                                groupOutput.OutputType = OutputType.Ps;
                                groupOutputList.Add(groupOutput);
                                break;
                            case "mht":
                                groupOutput.OutputType = OutputType.Mht;
                                groupOutputList.Add(groupOutput);
                                break;
                            default:
                                return ErrorHelper.CreateBadArgument(this, "Invalid value", string.Format("outputFormats.document[{0}].extension", i));
                        }
                    }
                }

                // Presentation entries follow the document rules but map to the
                // presentation-specific enum values, and only pptx and pdf read lock.
                if (presentationFormats != null)
                {
                    for (int i = 0; i < presentationFormats.Count; i++)
                    {
                        var groupOutput = new GroupOutput();
                        groupOutput.GroupGuid = group.ProjectGroupGuid;

                        var docFormat = (JObject)presentationFormats[i];
                        var extension = (string)docFormat["extension"];
                        hasPresentationFormat = true;

                        if (string.IsNullOrEmpty(extension))
                        {
                            return ErrorHelper.CreateBadArgument(this, "Expected string value", string.Format("outputFormats.presentation[{0}]", i));
                        }

                        switch (extension.ToLower())
                        {
                            case "pptx":
                                groupOutput.OutputType = OutputType.Pptx;
                                if (docFormat["lock"]?.Type == JTokenType.Boolean)
                                {
                                    groupOutput.Lock = (bool)docFormat["lock"];
                                }
                                groupOutputList.Add(groupOutput);
                                break;
                            // Presentation PDFs use the same version strings and global PDF
                            // fallback as document PDFs, but read no font or outline settings.
                            case "pdf":
                                groupOutput.OutputType = OutputType.PresPdf;
                                if (docFormat["version"]?.Type == JTokenType.String)
                                {
                                    if ((string)docFormat["version"] == "PDF/A-1b")
                                    {
                                        groupOutput.OutputType = OutputType.PresPdfA;
                                    }
                                    else if ((string)docFormat["version"] == "PDF1.5")
                                    {
                                        groupOutput.OutputType = OutputType.PresPdf;
                                    }
                                    else
                                    {
                                        return ErrorHelper.CreateBadArgument(this, "Invalid value", string.Format("outputFormats.presentation[{0}].version", i));
                                    }
                                }
                                else if (Controller.GlobalOptionsController.GetPdfFormat(UserSettings.BusinessUnit, false) == PdfA1BFormatOption)
                                {
                                    groupOutput.OutputType = OutputType.PresPdfA;
                                }

                                if (docFormat["lock"]?.Type == JTokenType.Boolean)
                                {
                                    groupOutput.Lock = (bool)docFormat["lock"];
                                }
                                groupOutputList.Add(groupOutput);
                                break;
                            case "xps":
                                groupOutput.OutputType = OutputType.PresXps;
                                groupOutputList.Add(groupOutput);
                                break;
                            case "odp":
                                groupOutput.OutputType = OutputType.Odp;
                                groupOutputList.Add(groupOutput);
                                break;
                            default:
                                return ErrorHelper.CreateBadArgument(this, "Invalid value", string.Format("outputFormats.presentation[{0}].extension", i));
                        }
                    }
                }

                // Spreadsheet entries follow the same pattern; xlsx, xls and pdf read lock, and
                // xps and ods take no settings.
                if (spreadsheetFormats != null)
                {
                    for (int i = 0; i < spreadsheetFormats.Count; i++)
                    {
                        var groupOutput = new GroupOutput();
                        groupOutput.GroupGuid = group.ProjectGroupGuid;

                        var docFormat = (JObject)spreadsheetFormats[i];
                        var extension = (string)docFormat["extension"];
                        hasSpreadsheetFormat = true;

                        if (string.IsNullOrEmpty(extension))
                        {
                            return ErrorHelper.CreateBadArgument(this, "Expected string value", string.Format("outputFormats.spreadsheet[{0}]", i));
                        }

                        switch (extension.ToLower())
                        {
                            case "xlsx":
                                groupOutput.OutputType = OutputType.Xlsx;
                                if (docFormat["lock"]?.Type == JTokenType.Boolean)
                                {
                                    groupOutput.Lock = (bool)docFormat["lock"];
                                }
                                groupOutputList.Add(groupOutput);
                                break;
                            case "xls":
                                groupOutput.OutputType = OutputType.Xls;
                                if (docFormat["lock"]?.Type == JTokenType.Boolean)
                                {
                                    groupOutput.Lock = (bool)docFormat["lock"];
                                }
                                groupOutputList.Add(groupOutput);
                                break;
                            case "pdf":
                                groupOutput.OutputType = OutputType.SpreadPdf;
                                if (docFormat["version"]?.Type == JTokenType.String)
                                {
                                    if ((string)docFormat["version"] == "PDF/A-1b")
                                    {
                                        groupOutput.OutputType = OutputType.SpreadPdfA;
                                    }
                                    else if ((string)docFormat["version"] == "PDF1.5")
                                    {
                                        groupOutput.OutputType = OutputType.SpreadPdf;
                                    }
                                    else
                                    {
                                        return ErrorHelper.CreateBadArgument(this, "Invalid value", string.Format("outputFormats.spreadsheet[{0}].version", i));
                                    }
                                }
                                else if (Controller.GlobalOptionsController.GetPdfFormat(UserSettings.BusinessUnit, false) == PdfA1BFormatOption)
                                {
                                    groupOutput.OutputType = OutputType.SpreadPdfA;
                                }

                                if (docFormat["lock"]?.Type == JTokenType.Boolean)
                                {
                                    groupOutput.Lock = (bool)docFormat["lock"];
                                }
                                groupOutputList.Add(groupOutput);
                                break;
                            case "xps":
                                groupOutput.OutputType = OutputType.SpreadXps;
                                groupOutputList.Add(groupOutput);
                                break;
                            case "ods":
                                groupOutput.OutputType = OutputType.Ods;
                                groupOutputList.Add(groupOutput);
                                break;
                            default:
                                return ErrorHelper.CreateBadArgument(this, "Invalid value", string.Format("outputFormats.spreadsheet[{0}].extension", i));
                        }
                    }
                }
            }

            // Stored rows are read before any change, so they can be compared with the new list
            // below.
            var existingFormats = Controller.GroupOutputController.GetGroupOutput(group.ProjectGroupGuid);

            // Output rows are rebuilt when creating or when the request gave at least one format
            // family; an edit with no formats at all leaves the stored rows untouched. For
            // example, an edit sending only document [pdf] yields pdf plus default pptx and xlsx,
            // and any stored xls row is then deleted.
            if (permission == Access.Create || hasDocumentFormat || hasPresentationFormat || hasSpreadsheetFormat)
            {
                // A family with no entries gets one default row: DOCX in the variant the global
                // option selects, PPTX, or XLSX.
                if (!hasDocumentFormat)
                {
                    groupOutputList.Add(new GroupOutput()
                    {
                        GroupGuid = group.ProjectGroupGuid,
                        OutputType = Controller.GlobalOptionsController.GetDocxFormat(UserSettings.BusinessUnit, false) == Docx2010FormatOption ? OutputType.Docx2010 : OutputType.Docx
                    });
                }

                if (!hasPresentationFormat)
                {
                    groupOutputList.Add(new GroupOutput()
                    {
                        GroupGuid = group.ProjectGroupGuid,
                        OutputType = OutputType.Pptx
                    });
                }

                if (!hasSpreadsheetFormat)
                {
                    groupOutputList.Add(new GroupOutput()
                    {
                        GroupGuid = group.ProjectGroupGuid,
                        OutputType = OutputType.Xlsx
                    });
                }

                // Remove any existing output formats that aren't in the updates list
                if (permission == Access.Edit)
                {
                    // A stored row survives only if the new list has a row with the same
                    // OutputType; lock and other settings do not count in this match.
                    foreach (var existingFormat in existingFormats)
                    {
                        if (groupOutputList.FirstOrDefault(f => f.OutputType == existingFormat.OutputType) == null)
                        {
                            Controller.GroupOutputController.Delete(group.ProjectGroupGuid, (int)existingFormat.OutputType);
                        }
                    }
                }
            }

            // A theme object replaces the whole stored skin; an absent or non-object theme keeps
            // it.
            var theme = postProjectGroup["theme"];
            if (theme != null && theme.Type == JTokenType.Object)
            {
                group.Skin = JsonConvert.DeserializeObject<Skin>(postProjectGroup["theme"].ToString());
            }

            // The group is saved before its output rows, which refer to it by ProjectGroupGuid.
            Controller.ProjectGroupController.Update(group);

            foreach (var format in groupOutputList)
            {
                Controller.GroupOutputController.Update(format);
            }

            var ip = Request.GetClientIpAddress();
            var userGuid = UserSettings.UserGuid;
            // The audit type follows the permission, so a PATCH that created a group is logged as
            // a publish, not an edit.
            var auditType = permission == Access.Create ? "Publish Project" : "Edit Published Project";
            var auditEntry = "Project Guid: " + group.ContentGuid.ToString() + " | Project Group Guid: " + group.ProjectGroupGuid.ToString() + " | Published Folder Guid: " + group.FolderGuid.ToString();
            Controller.AuditController.LogEvent(userGuid, auditType, auditEntry, ip);

            if (permission == Access.Create)
            {
                // A created group answers 201 with a Location built from the named GET route and
                // an empty body.
                return CreatedAtRoute("GetAdminPublishedProjectById", new { id = group.ProjectGroupGuid.ToString() }, "");
            }

            // Edits answer 204 with no body.
            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Gatekeeper for single-group actions: a caller without Publish gets 403, a null group
        /// gets 404, and for every permission except Create the caller must be able to edit the
        /// folder that holds the group's content project, else 404.
        /// </summary>
        private static void CheckAccess(Access permission, ProjectGroup projectGroup)
        {
            var hasAccess = UserSettings.HasAccess(Permissions.Publish);

            if (!hasAccess)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            // A lack of folder rights gives 404 rather than 403, the same answer as for a missing
            // group; the project is fetched by the group's ContentGuid and its FolderGuid used
            // directly.
            if (projectGroup == null || (permission != Access.Create && !Controller.ContentFolderController.UserCanEdit(Controller.ProjectController.GetProject(projectGroup.ContentGuid).FolderGuid, UserSettings.UserGuid)))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }
        }
    }
}

/*
 * Exposes admin REST endpoints for listing, reading, creating, patching and deleting the data
 * objects under one datasource, returning hand-built JSON. Each action first rejects callers
 * without the Design permission, and then rejects any datasource that is not found for the
 * caller's tenant or that belongs to another business unit. Post and Patch both end in
 * PostPatchApply. That method checks and copies the JSON body onto the model, works out which
 * filters, schema fields and display fields to add, change or remove, saves the object, writes an
 * audit entry and then saves those child records. Get by id reads the same three child collections
 * back through the Load helpers.
 */
namespace Cybevex.AdminApiControllers
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Net;
    using System.Net.Http;
    using System.Web.Http;
    using Cybevex.ApiControllers.Common;
    using Cybevex.Controller;
    using Cybevex.Model;

    /// <summary>
    /// API for Administrative functions
    /// </summary>
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/admin/datasources/{datasourceId}/dataobjects")]
    public class AdminDataObjectsController : ApiController
    {
        /// <summary>
        /// Gets all data objects for datasource.
        /// </summary>
        /// <param name="datasourceId">datasource GUID</param>
        /// <returns>List of data objects</returns>
        [Route("")]
        public Newtonsoft.Json.Linq.JObject Get(Guid datasourceId)
        {
            // The list action checks only the permission and the datasource, because it reads no
            // single data object that could be missing.
            if (!UserSettings.HasAccess(Permissions.Design))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            var dataService = DataServiceController.GetDataService(datasourceId, UserSettings.TenantKey);
            // A datasource in another business unit gets 404, like an unknown one, so callers
            // cannot tell the two apart.
            if (dataService == null || dataService.BusinessUnitGuid != UserSettings.BusinessUnit)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }

            var data = DataObjectController.GetDataObjects(datasourceId);

            // Each list entry holds only the id, display name and object type. The full record,
            // with its child collections, comes from Get by id.
            return new Newtonsoft.Json.Linq.JObject
            {
                {
                    "value", new Newtonsoft.Json.Linq.JArray(
                        data.Select(ds => new Newtonsoft.Json.Linq.JObject
                        {
                        { "id", ds.DataObjectGuid },
                        { "displayName", ds.DisplayName },
                        { "objectType", ds.ObjectType }
                        }))
                }
            };
        }

        /// <summary>
        /// Gets a data object.
        /// </summary>
        /// <param name="datasourceId">Datasource GUID</param>
        /// <param name="id">Data object GUID</param>
        /// <returns>Data Object record</returns>
        [Route("{id}", Name = "GetAdminDataObjectById")]
        public Newtonsoft.Json.Linq.JObject Get(Guid datasourceId, Guid id)
        {
            // The object is fetched before any check so CheckAccess can turn a missing object, or
            // one under a different datasource than the route, into 404.
            var dataObject = DataObjectController.GetDataObject(id);
            CheckAccess(Access.Read, datasourceId, dataObject);

            Newtonsoft.Json.Linq.JArray filters = new Newtonsoft.Json.Linq.JArray();
            Newtonsoft.Json.Linq.JArray schemaFields = new Newtonsoft.Json.Linq.JArray();
            Newtonsoft.Json.Linq.JArray displayFields = new Newtonsoft.Json.Linq.JArray();

            // All three arrays are filled from stored child records keyed by this object's GUID.
            // Each Load helper leaves its array empty when nothing is stored.
            LoadFilters(id, filters);
            LoadSchemaFields(id, schemaFields);
            LoadDisplayFields(id, displayFields);

            var jDataObject = new Newtonsoft.Json.Linq.JObject
            {
                { "id", dataObject.DataObjectGuid },
                { "dataSourceId", dataObject.DataServiceGuid },
                { "displayName", dataObject.DisplayName },
                { "dataObjectName", dataObject.Name },
                { "objectType", dataObject.ObjectType },
                { "useAnswerFileData", dataObject.UseAnswerFileData },
                { "filters", filters },
                { "schemaFields", schemaFields },
                { "displayFields", displayFields },
            };

            // The mobileCache block appears only when caching is enabled. If a Patch sets cache to
            // false, the block disappears from this output, while the stored refresh, warning and
            // expiry values stay as they were.
            if (dataObject.AllowCache)
            {
                var jDataObjectMobileCache = new Newtonsoft.Json.Linq.JObject
                {
                    { "cache", true },
                    { "refreshRate", dataObject.RefreshRate },
                    { "expiryWarning", dataObject.CacheWarning },
                    { "expiryWarningMessage", dataObject.CacheWarningMessage },
                    { "expiry", dataObject.CacheExpiry }
                };

                jDataObject["mobileCache"] = jDataObjectMobileCache;
            }

            return jDataObject;
        }

        /// <summary>
        /// Creates a data object.
        /// </summary>
        /// <param name="datasourceId">Datasource GUID</param>
        /// <param name="postDataObject">JSON Object</param>
        /// <returns>201 Created at route</returns>
        [Route("")]
        public IHttpActionResult Post(Guid datasourceId, [FromBody]Newtonsoft.Json.Linq.JObject postDataObject)
        {
            // A fresh GUID is made for every Post, so Post always creates and never overwrites an
            // existing record.
            DataObject data = new DataObject();
            data.DataObjectGuid = Guid.NewGuid();
            data.DataServiceGuid = datasourceId;
            // The new model already carries the route datasource, so the null and mismatch test in
            // CheckAccess passes. What is left is the permission check and the datasource
            // ownership check.
            CheckAccess(Access.Create, datasourceId, data);

            return PostPatchApply(Access.Create, data, datasourceId, postDataObject);
        }

        /// <summary>
        /// Modifies a data object or creates a data object matching id
        /// </summary>
        /// <param name="datasourceId">Datasource GUID</param>
        /// <param name="id">Data Object GUID</param>
        /// <param name="postDataObject">JSON object</param>
        /// <returns>204 No Content or 201 Created at route</returns>
        [Route("{id}")]
        public IHttpActionResult Patch(Guid datasourceId, Guid id, [FromBody] Newtonsoft.Json.Linq.JObject postDataObject)
        {
            // Patch doubles as an upsert. If no object has this id, it is created under the id
            // given in the route.
            var data = DataObjectController.GetDataObject(id);
            var access = Access.Write;

            if (data == null)
            {
                // When the object is missing, an If-Match of "*" fails with 412, following HTTP
                // semantics where "*" means "only if the resource exists". Without that header the
                // request falls through to create.
                if (Request.Headers.IfMatch.Any(head => head.Tag == "*"))
                {
                    return StatusCode(HttpStatusCode.PreconditionFailed);
                }

                data = new DataObject();
                data.DataServiceGuid = datasourceId;
                data.DataObjectGuid = id;
                // Switching to Create makes PostPatchApply demand the required fields and answer
                // 201 rather than 204.
                access = Access.Create;
            }

            CheckAccess(access, datasourceId, data);

            return PostPatchApply(access, data, datasourceId, postDataObject);
        }

        /// <summary>
        /// Helper method for updating data object
        /// </summary>
        /// <param name="permission">Required permission</param>
        /// <param name="data">Data Object to update</param>
        /// <param name="datasourceId">Datasource GUID</param>
        /// <param name="postDataObject">JSON body</param>
        /// <returns>Action result</returns>
        private IHttpActionResult PostPatchApply(Access permission, DataObject data, Guid datasourceId, Newtonsoft.Json.Linq.JObject postDataObject)
        {
            // A null list means the matching JSON array was absent, so those child records are
            // left untouched. An empty list means the array was sent and had nothing to delete or
            // merge.
            List<string> filtersDelete = null;
            List<KeyField> filtersMerge = null;

            List<string> schemaFieldsDelete = null;
            List<SchemaField> schemaFieldsMerge = null;

            List<string> displayFieldsDelete = null;
            List<DisplayField> displayFieldsMerge = null;

            // Stays empty unless a rename really happens, so the audit detail gains a suffix only
            // on a name change.
            string auditOldValues = "";

            string dataObjectName = (string)postDataObject["dataObjectName"];

            // Required only on create. On a patch, a missing or whitespace-only value leaves the
            // stored name unchanged.
            if (string.IsNullOrWhiteSpace(dataObjectName))
            {
                if (permission == Access.Create)
                {
                    return ErrorHelper.CreateBadArgument(this, "Null value", nameof(dataObjectName));
                }
            }
            else
            {
                dataObjectName = dataObjectName.Trim();
                // The 500-character limit applies after trimming, so leading and trailing spaces
                // do not count against it.
                if (dataObjectName.Length > 500)
                {
                    return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", nameof(dataObjectName));
                }

                auditOldValues = data.Name;
                data.Name = dataObjectName;

                // Example: the old name "Orders" renamed to "OrderList" gives " | Old Data Object
                // Name: Orders". A new object (old name null or empty) or an unchanged name gives
                // "".
                auditOldValues = string.IsNullOrEmpty(auditOldValues) || string.Equals(auditOldValues, data.Name) ? "" : $" | Old Data Object Name: {auditOldValues}";
            }

            string displayName = (string)postDataObject["displayName"];
            // Follows the same required-on-create rule as the data object name.
            if (string.IsNullOrWhiteSpace(displayName))
            {
                if (permission == Access.Create)
                {
                    return ErrorHelper.CreateBadArgument(this, "Null value", nameof(displayName));
                }
            }
            else
            {
                displayName = displayName.Trim();
                if (displayName.Length > 500)
                {
                    return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", nameof(displayName));
                }

                // Uniqueness is checked against the display name, with the object's own GUID and
                // datasource passed along. The data object name has no such check.
                if (!DataObjectController.ConfirmUniqueName(displayName, data.DataObjectGuid, datasourceId))
                {
                    return ErrorHelper.CreateBadArgument(this, $"Name \"{displayName}\" is already in use.", nameof(displayName));
                }

                data.DisplayName = displayName;
            }
            // Each cache setting is applied only when its key is present and has the expected JSON
            // type. A wrong type, or a string TimeSpan.TryParse rejects, is skipped silently
            // rather than reported.
            if (postDataObject["mobileCache"] != null && postDataObject["mobileCache"] is Newtonsoft.Json.Linq.JObject)
            {
                var mobileCacheJObject = (Newtonsoft.Json.Linq.JObject)postDataObject["mobileCache"];

                if (mobileCacheJObject["cache"] != null && mobileCacheJObject["cache"].Type == Newtonsoft.Json.Linq.JTokenType.Boolean)
                {
                    data.AllowCache = (bool)mobileCacheJObject["cache"];
                }

                TimeSpan refreshRate;
                // TimeSpan strings use the .NET format, e.g. "01:30:00" parses to 90 minutes and
                // "1.02:00:00" to 26 hours.
                if (mobileCacheJObject["refreshRate"] != null && mobileCacheJObject["refreshRate"].Type == Newtonsoft.Json.Linq.JTokenType.String && TimeSpan.TryParse((string)mobileCacheJObject["refreshRate"], out refreshRate))
                {
                    data.RefreshRate = refreshRate;
                }

                TimeSpan expiryWarning;
                if (mobileCacheJObject["expiryWarning"] != null && mobileCacheJObject["expiryWarning"].Type == Newtonsoft.Json.Linq.JTokenType.String && TimeSpan.TryParse((string)mobileCacheJObject["expiryWarning"], out expiryWarning))
                {
                    data.CacheWarning = expiryWarning;
                }

                if (mobileCacheJObject["expiryWarningMessage"] != null && mobileCacheJObject["expiryWarningMessage"].Type == Newtonsoft.Json.Linq.JTokenType.String)
                {
                    data.CacheWarningMessage = (string)mobileCacheJObject["expiryWarningMessage"];
                }

                TimeSpan expiry;
                if (mobileCacheJObject["expiry"] != null && mobileCacheJObject["expiry"].Type == Newtonsoft.Json.Linq.JTokenType.String && TimeSpan.TryParse((string)mobileCacheJObject["expiry"], out expiry))
                {
                    data.CacheExpiry = expiry;
                }
            }


            string newType = (string)postDataObject["objectType"];
            // This uses IsNullOrEmpty, not IsNullOrWhiteSpace, so a whitespace-only value reaches
            // Guid.TryParse and is reported as "Invalid value" rather than "Null value".
            if (string.IsNullOrEmpty(newType))
            {
                if (permission == Access.Create)
                {
                    return ErrorHelper.CreateBadArgument(this, "Null value", "objectType");
                }
            }
            else
            {
                Guid newTypeGuid;
                if (!Guid.TryParse(newType, out newTypeGuid))
                {
                    return ErrorHelper.CreateBadArgument(this, "Invalid value", "objectType");
                }

                data.ObjectType = newTypeGuid;
            }

            if (postDataObject["useAnswerFileData"] != null && postDataObject["useAnswerFileData"].Type == Newtonsoft.Json.Linq.JTokenType.Boolean)
            {
                data.UseAnswerFileData = (bool)postDataObject["useAnswerFileData"];
            }

            // The array is a full replacement list matched by name. For example, with stored
            // filters A and B and a posted list of B and C, B is updated in place, C is created
            // and A is queued for deletion.
            if (postDataObject["filters"] != null && postDataObject["filters"] is Newtonsoft.Json.Linq.JArray)
            {
                filtersDelete = new List<string>();
                filtersMerge = new List<KeyField>();

                var filters = (Newtonsoft.Json.Linq.JArray)postDataObject["filters"];
                // Stored filters are looked up by the object's GUID. For a newly created object
                // this is expected to find none, so every posted entry becomes a new KeyField.
                var existingFilters = KeyFieldController.GetKeyFields(data.DataObjectGuid);

                for (int index = 0; index < filters.Count; index++)
                {
                    // One element that is not an object rejects the whole request, naming its
                    // index, e.g. "filters[2]". Nothing has been saved yet at this point, because
                    // saving starts after all parsing.
                    if (filters[index].Type != Newtonsoft.Json.Linq.JTokenType.Object)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Expected object value", $"filters[{index}]");
                    }

                    var filter = (Newtonsoft.Json.Linq.JObject)filters[index];

                    var filterName = (string)filter["name"];
                    KeyField filterModel = existingFilters.FirstOrDefault(field => field.Name == filterName);

                    if (filterModel == null)
                    {
                        filterModel = new KeyField();
                        filterModel.DataObjectGuid = data.DataObjectGuid;
                        filterModel.Name = filterName;
                    }

                    if (filter["isDisplay"] != null && filter["isDisplay"].Type == Newtonsoft.Json.Linq.JTokenType.Boolean)
                    {
                        filterModel.IsDisplay = (bool)filter["isDisplay"];
                    }

                    if (filter["isRequired"] != null && filter["isRequired"].Type == Newtonsoft.Json.Linq.JTokenType.Boolean)
                    {
                        filterModel.IsRequiredInFilter = (bool)filter["isRequired"];
                    }

                    if (filter["displayName"] != null && filter["displayName"].Type == Newtonsoft.Json.Linq.JTokenType.String)
                    {
                        filterModel.DisplayName = (string)filter["displayName"];
                    }

                    // Without an explicit display name, a filter shows its own name. LoadFilters
                    // pairs with this by emitting displayName only when it differs from the name.
                    if (string.IsNullOrEmpty(filterModel.DisplayName))
                    {
                        filterModel.DisplayName = filterModel.Name;
                    }

                    filtersMerge.Add(filterModel);
                }

                // Delete fields not in new list
                foreach (KeyField filterModel in existingFilters)
                {
                    if (filtersMerge.FirstOrDefault(k => k.Name == filterModel.Name) != null)
                    {
                        continue;
                    }

                    filtersDelete.Add(filterModel.Name);
                }
            }

            if (postDataObject["schemaFields"] != null && postDataObject["schemaFields"] is Newtonsoft.Json.Linq.JArray)
            {
                schemaFieldsDelete = new List<string>();
                schemaFieldsMerge = new List<SchemaField>();

                var schemaFields = (Newtonsoft.Json.Linq.JArray)postDataObject["schemaFields"];
                // Schema fields follow the same name-matched replace as filters, but they carry
                // only a display name and have no fallback to the name.
                var existingSchemaFields = SchemaFieldController.GetSchemaFields(data.DataObjectGuid);

                for (int index = 0; index < schemaFields.Count; index++)
                {
                    if (schemaFields[index].Type != Newtonsoft.Json.Linq.JTokenType.Object)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Expected object value", $"schemaFields[{index}]");
                    }

                    var schemaField = (Newtonsoft.Json.Linq.JObject)schemaFields[index];

                    var schemaFieldName = (string)schemaField["name"];
                    SchemaField schemaModel = existingSchemaFields.FirstOrDefault(field => field.Name == schemaFieldName);

                    if (schemaModel == null)
                    {
                        schemaModel = new SchemaField();
                        schemaModel.DataObjectGuid = data.DataObjectGuid;
                        schemaModel.Name = schemaFieldName;
                    }

                    if (schemaField["displayName"] != null && schemaField["displayName"].Type == Newtonsoft.Json.Linq.JTokenType.String)
                    {
                        schemaModel.DisplayName = (string)schemaField["displayName"];
                    }

                    schemaFieldsMerge.Add(schemaModel);
                }

                // Delete fields not in new list
                foreach (SchemaField schemaModel in existingSchemaFields)
                {
                    if (schemaFieldsMerge.FirstOrDefault(k => k.Name == schemaModel.Name) != null)
                    {
                        continue;
                    }

                    schemaFieldsDelete.Add(schemaModel.Name);
                }
            }

            if (postDataObject["displayFields"] != null && postDataObject["displayFields"] is Newtonsoft.Json.Linq.JArray)
            {
                displayFieldsDelete = new List<string>();
                displayFieldsMerge = new List<DisplayField>();

                var displayFields = (Newtonsoft.Json.Linq.JArray)postDataObject["displayFields"];
                // Display fields follow the same replace-by-name pattern, and like filters they
                // fall back to the field name when no display name is given.
                var existingDisplayFields = DisplayFieldController.GetDisplayFields(data.DataObjectGuid);

                for (int index = 0; index < displayFields.Count; index++)
                {
                    if (displayFields[index].Type != Newtonsoft.Json.Linq.JTokenType.Object)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Expected object value", $"displayFields[{index}]");
                    }

                    var displayField = (Newtonsoft.Json.Linq.JObject)displayFields[index];

                    var displayFieldName = (string)displayField["name"];
                    DisplayField displayModel = existingDisplayFields.FirstOrDefault(field => field.Name == displayFieldName);

                    if (displayModel == null)
                    {
                        displayModel = new DisplayField();
                        displayModel.DataObjectGuid = data.DataObjectGuid;
                        displayModel.Name = displayFieldName;
                    }

                    if (displayField["displayName"] != null && displayField["displayName"].Type == Newtonsoft.Json.Linq.JTokenType.String)
                    {
                        displayModel.DisplayName = (string)displayField["displayName"];
                    }

                    // For example, a new entry {"name":"City"} with no displayName is stored with
                    // DisplayName "City".
                    if (string.IsNullOrEmpty(displayModel.DisplayName))
                    {
                        displayModel.DisplayName = displayModel.Name;
                    }

                    displayFieldsMerge.Add(displayModel);
                }

                // Delete fields not in new list
                foreach (DisplayField displayModel in existingDisplayFields)
                {
                    if (displayFieldsMerge.FirstOrDefault(k => k.Name == displayModel.Name) != null)
                    {
                        continue;
                    }

                    displayFieldsDelete.Add(displayModel.Name);
                }
            }

            // The parent record is saved before any child changes, so the new child records can
            // refer to an object that already exists.
            DataObjectController.Update(data);

            var ipAddress = Request.GetClientIpAddress();
            var adminId = UserSettings.UserGuid;

            // The audit entry is written right after the parent is saved and before the child
            // collections change. Its action text tells a create from an edit.
            Cybevex.Controller.AuditController.LogEvent(adminId,
                permission == Access.Create ? "Create Data Object" : "Edit Data Object",
                $"Data Object Guid: {data.DataObjectGuid} | Data Object Name: {data.Name}{auditOldValues} | Data Source Guid: {data.DataServiceGuid}",
                ipAddress);

            // Deletions run before merges within each collection, and the collections are handled
            // in this order: filters, schema fields, display fields.
            if (filtersDelete != null)
            {
                foreach (string value in filtersDelete)
                {
                    KeyFieldController.Delete(data.DataObjectGuid, value);
                }
            }

            if (filtersMerge != null)
            {
                foreach (KeyField value in filtersMerge)
                {
                    KeyFieldController.Update(value);
                }
            }

            if (schemaFieldsDelete != null)
            {
                foreach (string value in schemaFieldsDelete)
                {
                    SchemaFieldController.Delete(data.DataObjectGuid, value);
                }
            }

            if (schemaFieldsMerge != null)
            {
                foreach (SchemaField value in schemaFieldsMerge)
                {
                    SchemaFieldController.Update(value);
                }
            }

            if (displayFieldsDelete != null)
            {
                foreach (string value in displayFieldsDelete)
                {
                    DisplayFieldController.Delete(data.DataObjectGuid, value);
                }
            }

            if (displayFieldsMerge != null)
            {
                foreach (DisplayField value in displayFieldsMerge)
                {
                    DisplayFieldController.Update(value);
                }
            }

            // On create, the 201 Location header points at the named Get-by-id route for the new
            // GUID, with an empty body.
            if (permission == Access.Create)
            {
                return CreatedAtRoute("GetAdminDataObjectById", new { id = data.DataObjectGuid.ToString() }, "");
            }
            else
            {
                return StatusCode(HttpStatusCode.NoContent);
            }
        }

        /// <summary>
        /// Deletes a data object.
        /// </summary>
        /// <param name="datasourceId">Datasource GUID</param>
        /// <param name="id">Data Object GUID</param>
        /// <returns>NoResult success</returns>
        [Route("{id}")]
        public IHttpActionResult Delete(Guid datasourceId, Guid id)
        {
            // The record is read before deleting so its name is still on hand for the audit
            // message afterwards.
            var data = DataObjectController.GetDataObject(id);
            CheckAccess(Access.Delete, datasourceId, data);

            DataObjectController.Delete(id);

            var ipAddress = Request.GetClientIpAddress();
            var adminId = UserSettings.UserGuid;

            Cybevex.Controller.AuditController.LogEvent(adminId, "Delete Data Object",
                $"Data Object Guid: {id.ToString()} | Data Object Name: {data.Name}", ipAddress);

            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Checks run in a fixed order: 403 for a missing Design permission, then 404 if the object
        /// is null or belongs to another datasource than the route, then 404 if the datasource is
        /// not found for the tenant or sits in another business unit. A failed check throws, ending
        /// the request.
        /// </summary>
        private static void CheckAccess(Access permission, Guid datasourceId, DataObject dataObject)
        {
            if (!UserSettings.HasAccess(Permissions.Design))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            if (dataObject == null || dataObject.DataServiceGuid != datasourceId)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }

            var dataService = DataServiceController.GetDataService(datasourceId, UserSettings.TenantKey);
            if (dataService == null || dataService.BusinessUnitGuid != UserSettings.BusinessUnit)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }
        }

        /// <summary>
        /// Load filter into data object format
        /// </summary>
        /// <param name="dataObjectId">Data Object Source</param>
        /// <param name="filters">JSON object to update</param>
        private static void LoadFilters(Guid dataObjectId, Newtonsoft.Json.Linq.JArray filters)
        {
            // A flag key is written only when its flag is true, so a false IsDisplay or
            // IsRequiredInFilter leaves the key out.
            foreach (var filter in KeyFieldController.GetKeyFields(dataObjectId))
            {
                var jFilter = new Newtonsoft.Json.Linq.JObject();

                jFilter["name"] = filter.Name;

                if (filter.IsDisplay)
                {
                    jFilter["isDisplay"] = true;
                }

                if (filter.IsRequiredInFilter)
                {
                    // The output key for IsRequiredInFilter is "isFilter", while PostPatchApply
                    // reads that value from "isRequired".
                    jFilter["isFilter"] = true;
                }

                if (filter.DisplayName != filter.Name)
                {
                    jFilter["displayName"] = filter.DisplayName;
                }

                filters.Add(jFilter);
            }
        }

        /// <summary>
        /// Load schema fields into data object format
        /// </summary>
        /// <param name="dataObjectId">Data Object Source</param>
        /// <param name="schemaFields">JSON object to update</param>
        private static void LoadSchemaFields(Guid dataObjectId, Newtonsoft.Json.Linq.JArray schemaFields)
        {
            var fieldsList = SchemaFieldController.GetSchemaFields(dataObjectId);
            // With no stored fields this returns at once and the array stays empty.
            if (fieldsList.Count == 0)
            {
                return;
            }

            foreach (var schemaField in fieldsList)
            {
                var jSchemaField = new Newtonsoft.Json.Linq.JObject();

                jSchemaField["name"] = schemaField.Name;
                schemaFields.Add(jSchemaField);
            }
        }

        /// <summary>
        /// Load display fields
        /// </summary>
        /// <param name="dataObjectId">Data Object Source</param>
        /// <param name="displayFields">JSON object to update</param>
        private static void LoadDisplayFields(Guid dataObjectId, Newtonsoft.Json.Linq.JArray displayFields)
        {
            var fieldsList = DisplayFieldController.GetDisplayFields(dataObjectId);
            if (fieldsList.Count == 0)
            {
                return;
            }

            foreach (var displayField in fieldsList)
            {
                var jDisplayField = new Newtonsoft.Json.Linq.JObject();

                jDisplayField["name"] = displayField.Name;

                // The display name is left out when it equals the field name, matching the
                // fallback PostPatchApply applies on input.
                if (displayField.DisplayName != displayField.Name)
                {
                    jDisplayField["displayName"] = displayField.DisplayName;
                }

                displayFields.Add(jDisplayField);
            }
        }
    }
}

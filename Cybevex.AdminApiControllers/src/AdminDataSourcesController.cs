/*
 * Serves admin REST endpoints for data service connections in the caller's business unit: list,
 * read one, create, upsert-style update, and delete. The single read builds its JSON in layers.
 * Connection string and credentials appear only when export is allowed, and schema and default
 * data only when the provider's extension supports them. Create and update build or load a
 * DataService, pass it through CheckAccess, and hand it to PostPatchApply with Create or Update
 * access. CheckAccess requires the Datasources permission and a matching business unit, giving 403
 * or 404.
 */
using Cybevex.ApiControllers.Common;
using Cybevex.Controller;
using Cybevex.ExtensionService;
using Cybevex.Model;
using Newtonsoft.Json.Linq;
using System;
using System.Data;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web.Http;

namespace Cybevex.AdminApiControllers
{
    [RoutePrefix("api/v1/admin/datasources")]

    [BearerTokenAuthorize]
    public partial class AdminDataSourcesController : ApiController
    {
        [Route("")]
        public JObject Get()
        {
            if (!UserSettings.HasAccess(Permissions.Datasources))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            // The list shows only id, name and provider name, never connection details.
            var dataSources = Cybevex.Controller.DataServiceController.GetDataServices(UserSettings.BusinessUnit);

            return new JObject
            {
                { "value", new JArray(dataSources.Select(ds => new JObject
                    {
                        { "id", ds.DataServiceGuid},
                        { "name", ds.Name },
                        { "connectionType", ds.ProviderName }
                    })) }
            };
        }

        [Route("{id}", Name = "GetAdminDataSourceById")]
        public JObject Get(Guid id)
        {
            // The record is fetched by tenant key, and CheckAccess then rejects it with 404 if its
            // business unit differs from the caller's.
            var datasource = Cybevex.Controller.DataServiceController.GetDataService(id, UserSettings.TenantKey);

            CheckAccess(Access.Read, datasource);

            // First needs a registered extension whose key equals the provider name. With none
            // registered, it throws InvalidOperationException.
            var connectionType = ExtensionService.ExtensionService.GetDatasources().First(d => d.Key == datasource.ProviderName).Value;

            var json = new JObject
                {
                    { "id", datasource.DataServiceGuid},
                    { "name", datasource.Name },
                    { "connectionType", datasource.ProviderName }
                };

            // The credential method is always reported, even when the user name and password are
            // withheld.
            var credentials = new JObject
                {
                    {"method", datasource.CredentialMethod.ToString()}
                };

            // Connection details and credentials are only returned when export is allowed and the
            // provider is not the built-in "Talrarix" one; otherwise the flag is reported as false
            // and nothing sensitive is added.
            if (datasource.AllowConnectionExport && !IsTalrarixDatasource(datasource.ProviderName))
            {
                // A user name and password exist to return only when the credential method is
                // Provided.
                if (datasource.CredentialMethod == CredentialMethodType.Provided)
                {
                    credentials["userName"] = datasource.Username;
                    credentials["password"] = datasource.Password;
                }
                // A null connection string is sent as an empty string, so the key is always
                // present when export is allowed.
                json.Add("connectionString", datasource.ConnectionString ?? "");
                json.Add("allowConnectionExport", true);
            }
            else
            {
                json.Add("allowConnectionExport", false);
            }
            // A schema is added only when the extension supports schemas and this data source
            // actually has one.
            if (connectionType.AllowSchema() && datasource.HasSchema)
            {
                json.Add("schema", Cybevex.Controller.DataServiceController.GetDataServiceSchema(datasource, true));
            }

            // Default data needs three things: extension support, the export flag, and stored
            // default data. The exportDefaultData flag itself is reported whenever the extension
            // supports default data.
            if (connectionType.AllowDefaultData())
            {
                if (datasource.ExportDefaultData && datasource.HasDefaultData)
                {
                    json.Add("defaultData", Cybevex.Controller.DataServiceController.GetDataServiceDefaultData(datasource, UserSettings.TenantKey, true));
                }

                json.Add("exportDefaultData", datasource.ExportDefaultData);
            }

            json.Add("credentials", credentials);

            return json;
        }

        [Route("")]
        public IHttpActionResult Post([FromBody]JObject postDatasource)
        {
            var datasource = new DataService();
            datasource.DataServiceGuid = Guid.NewGuid();
            datasource.BusinessUnitGuid = UserSettings.BusinessUnit;

            // The new record already carries the caller's business unit, so only the permission
            // part of CheckAccess can fail.
            CheckAccess(Access.Create, datasource);

            return PostPatchApply(Access.Create, datasource, postDatasource);
        }

        /// <summary>
        /// Updates the data source with this id, or creates it under that id when none exists.
        /// </summary>
        [Route("{id}")]
        public IHttpActionResult Patch(Guid id, [FromBody]JObject postDatasource)
        {
            var datasource = Cybevex.Controller.DataServiceController.GetDataService(id, UserSettings.TenantKey);
            Access access = Access.Update;
            if (datasource == null)
            {
                // If-Match "*" asks for an existing record only, so a missing one gets 412 instead
                // of being created.
                if (Request.Headers.IfMatch.Any(head => head.Tag == "*"))
                {
                    return StatusCode(HttpStatusCode.PreconditionFailed);
                }

                // The new record is created under the id from the URL, and access becomes Create
                // for PostPatchApply.
                datasource = new DataService();
                datasource.DataServiceGuid = id;
                datasource.BusinessUnitGuid = UserSettings.BusinessUnit;
                access = Access.Create;
            }

            CheckAccess(access, datasource);

            return PostPatchApply(access, datasource, postDatasource);
        }

        [Route("{id}")]
        public IHttpActionResult Delete(Guid id)
        {
            var datasource = Cybevex.Controller.DataServiceController.GetDataService(id, UserSettings.TenantKey);

            CheckAccess(Access.Delete, datasource);

            Cybevex.Controller.DataServiceController.Delete(id);

            string ipAddress = Request.GetClientIpAddress();
            // The audit entry uses the name read before deletion.
            AuditController.LogEvent(UserSettings.UserGuid, "Delete Data Source", "Data Source Guid: " + id.ToString() + " | Data Source Name: " + datasource.Name, ipAddress);

            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// The permission argument does not change the outcome. Only the Datasources permission and
        /// the business unit match decide it.
        /// </summary>
        private static void CheckAccess(Access permission, DataService datasource)
        {
            if (!UserSettings.HasAccess(Permissions.Datasources))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            if (datasource == null || datasource.BusinessUnitGuid != UserSettings.BusinessUnit)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }
        }

        /// <summary>
        /// Matches the provider name "Talrarix" ignoring case. A null provider name gives false.
        /// </summary>
        private static bool IsTalrarixDatasource(string providerName)
        {
            return string.Equals(providerName, "Talrarix", StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Returns true only when a registered connector's key equals the name exactly, with case
        /// counted, and that connector is licensed for the caller's business unit.
        /// </summary>
        private static bool ValidateProviderName(string name)
        {
            foreach(var connector in ExtensionService.ExtensionService.GetDatasources())
            {
                if (connector.Key == name && connector.Value.IsLicensed(UserSettings.BusinessUnit)) return true;
            }

            return false;
        }
    }
}

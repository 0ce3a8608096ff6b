/*
 * Validates a data source request, copies its fields onto the given DataService and saves it. It
 * then stores schema and default data, writes an audit entry and answers 201 or 204. The
 * permission argument picks the mode: Access.Create makes name and connectionType required and
 * answers with a route to the new record, and any other value treats the call as an update. Every
 * validation failure returns before DataServiceController.Update runs, so a rejected request saves
 * nothing through this method. Schema and default data are written after the record update, and
 * only when the connector registered for the provider allows them.
 */
using Cybevex.ApiControllers.Common;
using Cybevex.Controller;
using Cybevex.Model;
using Newtonsoft.Json.Linq;
using System;
using System.Linq;
using System.Net;
using System.Web.Http;

namespace Cybevex.AdminApiControllers
{
    public partial class AdminDataSourcesController
    {
        /// <summary>
        /// Applies a request in the shape Get returns. On create, name and connectionType are
        /// required; on update, absent fields keep their values.
        /// </summary>
        private IHttpActionResult PostPatchApply(Access permission, DataService datasource, JObject postDatasource)
        {
            string oldName = string.Empty;
            string name = (string)postDatasource["name"];
            if (!string.IsNullOrWhiteSpace(name))
            {
                oldName = datasource.Name;
                // The trimmed name is the one that is length-checked, checked for uniqueness and
                // stored, so "  Sales  " counts as 5 characters.
                datasource.Name = name.Trim();
                if (datasource.Name.Length > DataService.NameMaxLength)
                {
                    return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", "name");
                }

                if (!DataServiceController.ConfirmUniqueName(datasource.Name, datasource.DataServiceGuid, UserSettings.BusinessUnit))
                {
                    return ErrorHelper.CreateBadArgument(this, "Duplicate value", "name");
                }

                // The audit suffix appears only for a real rename: old "Sales" and new "Sales DB"
                // give " | Old Data Source Name: Sales", while an empty or unchanged old name
                // gives an empty suffix.
                oldName = string.IsNullOrEmpty(oldName) || string.Equals(oldName, datasource.Name) ? string.Empty : " | Old Data Source Name: " + oldName;
            }
            else if (permission == Access.Create)
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "name");
            }

            string connectionType = (string)postDatasource["connectionType"];
            if (!string.IsNullOrEmpty(connectionType))
            {
                if (!ValidateProviderName(connectionType))
                {
                    return ErrorHelper.CreateBadArgument(this, "Invalid value", "connectionType");
                }

                datasource.ProviderName = connectionType;
            }
            else if (permission == Access.Create)
            {
                return ErrorHelper.CreateBadArgument(this, "Null value", "connectionType");
            }

            // An explicit JSON null is a JValue, not a C# null, so it passes this test and sets
            // ConnectionString to null; an absent key leaves it unchanged.
            if (postDatasource["connectionString"] != null)
            {
                datasource.ConnectionString = (string)postDatasource["connectionString"];
            }

            // Only a real JSON boolean is applied; a string such as "true" is ignored without an
            // error.
            if (postDatasource["allowConnectionExport"]?.Type == JTokenType.Boolean)
            {
                datasource.AllowConnectionExport = (bool)postDatasource["allowConnectionExport"];
            }

            if (postDatasource["exportDefaultData"]?.Type == JTokenType.Boolean)
            {
                datasource.ExportDefaultData = (bool)postDatasource["exportDefaultData"];
            }

            if (postDatasource["credentials"] is JObject credentials)
            {
                string method = (string)credentials["method"];
                if (method != null)
                {
                    // Enum.TryParse is case-sensitive here and also accepts numeric strings, even
                    // ones that match no named member.
                    if (!Enum.TryParse(method, out CredentialMethodType credentialMethod))
                    {
                        return ErrorHelper.CreateBadArgument(this, "Invalid value", "credentials.method");
                    }

                    datasource.CredentialMethod = credentialMethod;
                }

                if (credentials["userName"] != null)
                {
                    datasource.Username = (string)credentials["userName"];
                }

                if (credentials["password"] != null)
                {
                    datasource.Password = (string)credentials["password"];
                }
            }

            datasource.UpdatedUTC = DateTime.UtcNow;
            DataServiceController.Update(datasource, UserSettings.TenantKey);

            // The connector is found by the ProviderName just saved; First throws when no
            // installed connector has that key.
            var connector = ExtensionService.ExtensionService.GetDatasources().First(d => d.Key == datasource.ProviderName).Value;
            // Schema and defaultData sent to a connector that doesn't allow them are dropped
            // without an error.
            if (postDatasource["schema"] != null && connector.AllowSchema())
            {
                DataServiceController.UpdateDataServiceSchema(datasource.DataServiceGuid, (string)postDatasource["schema"]);
            }

            if (postDatasource["defaultData"] != null && connector.AllowDefaultData())
            {
                DataServiceController.UpdateDataServiceDefaultData(datasource.DataServiceGuid, UserSettings.TenantKey, (string)postDatasource["defaultData"]);
            }

            string ipAddress = Request.GetClientIpAddress();
            // The audit action follows the mode, and the detail holds the guid, the new name and
            // any old-name suffix.
            AuditController.LogEvent(UserSettings.UserGuid, permission == Access.Create ? "Create Data Source" : "Edit Data Source", "Data Source Guid: " + datasource.DataServiceGuid.ToString() + " | Data Source Name: " + datasource.Name + oldName, ipAddress);

            if (permission == Access.Create)
            {
                return CreatedAtRoute("GetAdminDataSourceById", new { id = datasource.DataServiceGuid.ToString() }, string.Empty);
            }

            return StatusCode(HttpStatusCode.NoContent);
        }
    }
}

/*
 * Exposes admin HTTP endpoints that list, read and update connector settings element values for
 * the caller's business unit and tenant. Every action first requires the Settings permission and
 * answers 403 without it. The list action walks each connector settings type, collects that type's
 * element types, and shapes each one through CreateConnectorSettingsType. The single-item read
 * uses the same shape. Patch reads a "value" string and either updates an existing element or
 * creates one under the requested id. An If-Match: * header makes Patch refuse to create.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using Cybevex.ApiControllers.Common;
using Newtonsoft.Json.Linq;
using Cybevex.Controller;
using System.Linq;

namespace Cybevex.AdminApiControllers
{
    [RoutePrefix("api/v1/admin/connectorSettings")]
    [BearerTokenAuthorize]
    public class AdminConnectorSettingsController : ApiController
    {
        /// <summary>
        /// Gets all Connector get elements
        /// </summary>
        /// <returns>Http response message</returns>
        [Route("", Name = "GetConnectorSettingsTypesElements")]
        public JObject Get()
        {
            // The permission check runs before any lookup, so a caller without Settings gets 403
            // and learns nothing about which ids exist.
            if (!UserSettings.HasAccess(Model.Permissions.Settings))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            var resultValue = new JArray();
            // The result is one flat list across all types, ordered by type and then by element as
            // the two controllers return them.
            foreach (var connectorTypes in ConnectorSettingsTypeController.GetConnectorSettingsTypes())
            {
                foreach (var connectorSetting in ConnectorSettingsElementTypeController.GetConnectorSettingsElementTypes(UserSettings.BusinessUnit, connectorTypes.ConnectorSettingsTypeId, UserSettings.TenantKey))
                {
                    resultValue.Add(CreateConnectorSettingsType(connectorSetting));
                }
            }

            // For example, two types with one element each give {"value": [{id, value, metadata},
            // {id, value, metadata}]}.
            return new JObject
            {
                { "value", resultValue }
            };
        }

        /// <summary>
        /// Gets the connector setting type element
        /// </summary>
        /// <param name="id">Connector setting type id</param>
        /// <returns>Http response message</returns>
        [Route("{id}", Name = "GetAdminConnectorSettingsTypeElementById")]
        public JObject Get(Guid id)
        {
            if (!UserSettings.HasAccess(Model.Permissions.Settings))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            var connectorSettingsType = ConnectorSettingsElementTypeController.GetConnectorSettingsElement(UserSettings.BusinessUnit, id, UserSettings.TenantKey);
            // An element that is not found for this business unit and tenant produces 404.
            if (connectorSettingsType != null)
            {
                return CreateConnectorSettingsType(connectorSettingsType);
            }

            throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
        }

        /// <summary>
        /// Each element becomes {"id", "value", "metadata": {"typeId", "description"}}, the same
        /// shape in the list and single-item responses.
        /// </summary>
        private JObject CreateConnectorSettingsType(Model.ConnectorSettingsElementType connectorSettingsType)
        {
            return new JObject
            {
                { "id", connectorSettingsType.ConnectorSettingsElementTypeId },
                { "value", connectorSettingsType.ElementValue },
                { "metadata", new JObject {
                    {"typeId", connectorSettingsType.ConnectorSettingsTypeId },
                    {"description", connectorSettingsType.Description }
                } }
            };
        }

        /// <summary>
        /// Updates the connector settings 
        /// </summary>
        /// <param name="id">Connector Setting Id</param>
        /// <param name="patchRequest">Request json</param>
        /// <returns>Http response message</returns>
        [Route("{id}")]
        public IHttpActionResult Patch(Guid id, [FromBody] JObject patchRequest)
        {
            if (!UserSettings.HasAccess(Model.Permissions.Settings))
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
            }

            // A body without "value" stores an empty string rather than leaving the current value
            // unchanged.
            var value = patchRequest["value"] == null ? string.Empty : (string)patchRequest["value"];
            var connectorSetting = ConnectorSettingsElementTypeController.GetConnectorSettingsElement(UserSettings.BusinessUnit, id, UserSettings.TenantKey);

            if (connectorSetting == null)
            {
                // If-Match: * means the client will only update an existing element, so a missing
                // element gives 412 instead of being created.
                if (Request.Headers.IfMatch.Any(head => head.Tag == "*"))
                {
                    return StatusCode(HttpStatusCode.PreconditionFailed);
                }

                // Creates the element under the client's id and passes true where updates of
                // existing elements pass their Encrypt flag, then answers 201.
                ConnectorSettingsElementTypeController.UpdateGlobalElementTypeValue(UserSettings.BusinessUnit, id, value, UserSettings.TenantKey, true);
                return StatusCode(HttpStatusCode.Created);
            }

            // Uses the stored id and keeps the element's own Encrypt flag, so a patch changes only
            // the value; answers 204.
            ConnectorSettingsElementTypeController.UpdateGlobalElementTypeValue(UserSettings.BusinessUnit, connectorSetting.ConnectorSettingsElementTypeId, value, UserSettings.TenantKey, connectorSetting.Encrypt);
            return StatusCode(HttpStatusCode.NoContent);
        }
    }
}

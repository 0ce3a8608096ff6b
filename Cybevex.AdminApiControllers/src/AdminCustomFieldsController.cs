/*
 * Serves the admin REST resource for custom fields in the caller's business unit, merging two
 * stores into one id space. Response metadata fields are keyed by Guid and always reported with
 * Text validation, and the other custom fields are keyed by integer. Every action first requires
 * the Design permission. Reads and deletes tell the stores apart by whether the id parses as a
 * Guid, while Post and Patch go by the body's location. Post and Patch both validate through
 * PostPatchChecks, build or load the matching entity, and hand it to PostPatchApply, which checks
 * that the name is unique, saves, and picks 201 or 204.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web;
using System.Web.Http;
using System.Web.Http.Results;
using Cybevex.ApiControllers.Common;
using Cybevex.Controller;
using Cybevex.Model;
using Newtonsoft.Json.Linq;

namespace Cybevex.AdminApiControllers
{
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/admin/customFields")]
	public class AdminCustomFieldsController : ApiController
	{
        /// <summary>
        /// Lists response metadata fields first, then the custom fields from
        /// CustomFieldLocation.All, wrapped as {"value": [...]}; when neither store has fields the
        /// result is {"value": []} rather than an error.
        /// </summary>
        [Route("", Name = "GetCustomFields")]
		public JObject Get()
		{
			if (!UserSettings.HasAccess(Permissions.Design))
				throw new HttpResponseException(new HttpResponseMessage(System.Net.HttpStatusCode.Forbidden));

			var jarray = new JArray();

			var responseMetadataFields = ResponseMetadataController.GetResponseMetadataFields(UserSettings.BusinessUnit);

			foreach (var rfield in responseMetadataFields)
			{
				// Response metadata has no validation type of its own, so Text is reported and the
				// field's Guid becomes the id.
				jarray.Add(CreateCustomField(rfield.Name, ValidationType.Text, Model.CustomFieldLocation.ResponseMetadata, rfield.ResponseMetadataFieldGuid));
			}

			var customFields = CustomFieldController.GetCustomFields(CustomFieldLocation.All, UserSettings.BusinessUnit);

			foreach (var field in customFields)
			{
				// The stored integer Location is cast straight to the enum, so its numbering has
				// to line up with CustomFieldLocation.
				jarray.Add(CreateCustomField(field.Title, field.ValidationType, (Model.CustomFieldLocation)field.Location, field.Id));
			}

			return new JObject
			{
				{ "value", jarray }
			};
        }

        /// <summary>
        /// Resolves one field: a Guid id is looked up only among response metadata fields, any
        /// other id is converted to an integer custom field id, and a miss in either store ends in
        /// 404.
        /// </summary>
        [Route("{id}", Name = "GetAdminCustomFieldById")]
        public JObject Get(string id)
        {
            if (!UserSettings.HasAccess(Permissions.Design))
                throw new HttpResponseException(new HttpResponseMessage(System.Net.HttpStatusCode.Forbidden));

            Guid mid;
            if (Guid.TryParse(id, out mid))
            {
                var field = ResponseMetadataController.GetResponseMetadataField(mid);
                if (field != null)
                    return CreateCustomField(field.Name, ValidationType.Text, Model.CustomFieldLocation.ResponseMetadata, field.ResponseMetadataFieldGuid);
            }
            else
            {
                var field = CustomFieldController.GetCustomField(Convert.ToInt32(id), UserSettings.BusinessUnit);
                if (field != null)
                    return CreateCustomField(field.Title, field.ValidationType, (Model.CustomFieldLocation)field.Location, field.Id);
            }
            // Also reached when the id parses but nothing is stored under it, e.g. a well-formed
            // Guid with no matching field.
            throw new HttpResponseException(System.Net.HttpStatusCode.NotFound);
        }

        /// <summary>
        /// Creates a field; the body's location picks the store, so ResponseMetadata gets a fresh
        /// random Guid and any other location gets an integer-keyed CustomField.
        /// </summary>
        [Route("")]
        public IHttpActionResult Post([FromBody] JObject postCustomField)
        {
            var (location, name, validationType) = PostPatchChecks(postCustomField);

            object customField;

            if (location == Model.CustomFieldLocation.ResponseMetadata)
            {
                customField = new ResponseMetadataField
                {
                    ResponseMetadataFieldGuid = Guid.NewGuid(),
                    BusinessUnitGuid = UserSettings.BusinessUnit,
                    Name = name
                };
            }
            else
            {
                // Id starts at 0; the real id is read back in PostPatchApply by looking the title
                // up after the save.
                customField = new CustomField
                {
                    Id = 0,
                    Location = Convert.ToInt32(location),
                    BusinessUnitGuid = UserSettings.BusinessUnit,
                    ValidationType = validationType,
                    Title = name
                };
            }

            // Post always applies with Create, so success returns 201 with a link to the new
            // field.
            return PostPatchApply(Access.Create, customField, postCustomField);
        }

        /// <summary>
        /// Updates a field or creates it at the given id: the body's location, not the id, chooses
        /// the store, and the id must parse as that store's key type or the answer is 400.
        /// </summary>
        [Route("{id}")]
        public IHttpActionResult Patch(string id, [FromBody] JObject patchCustomField)
        {
            // Starts as Change and becomes Create when no field exists, which later makes
            // PostPatchApply answer 201 instead of 204.
            var permissionToCheck = Access.Change;

            var (location, name, validationType) = PostPatchChecks(patchCustomField);

            object customField;

            if (location == Model.CustomFieldLocation.ResponseMetadata)
            {
                if (!Guid.TryParse(id, out var mguid))
                {
                    return ErrorHelper.CreateBadArgument(this, "Unable to parse guid", "id");
                }

                customField = ResponseMetadataController.GetResponseMetadataField(mguid);
                // A field owned by another business unit is answered with 404, so it looks absent
                // to this caller.
                if (customField != null && ((ResponseMetadataField)customField).BusinessUnitGuid != UserSettings.BusinessUnit)
                {
                    return NotFound();
                }
                if (customField == null)
                {
                    // If-Match: * asks to act only on an existing resource, so a missing field
                    // with that header gets 412 instead of being created.
                    if (Request.Headers.IfMatch.Any(head => head.Tag == "*"))
                    {
                        return StatusCode(HttpStatusCode.PreconditionFailed);
                    }

                    // The Guid from the URL becomes the new field's key, so the client chooses it.
                    customField = new ResponseMetadataField
                    {
                        ResponseMetadataFieldGuid = mguid,
                        BusinessUnitGuid = UserSettings.BusinessUnit,
                        Name = name
                    };

                    permissionToCheck = Access.Create;
                }
                else
                {
                    ((ResponseMetadataField)customField).Name = name;
                }
            }
            else
            {
                if (!int.TryParse(id, out var iid))
                {
                    return ErrorHelper.CreateBadArgument(this, "Unable to parse integer", "id");
                }

                customField = CustomFieldController.GetCustomField(iid, UserSettings.BusinessUnit);
                // When the field exists, only its Title is changed; the body's location and
                // validationType are validated by PostPatchChecks but not copied onto it.
                if (customField == null)
                {
                    if (Request.Headers.IfMatch.Any(head => head.Tag == "*"))
                    {
                        return StatusCode(HttpStatusCode.PreconditionFailed);
                    }

                    // The integer from the URL is set as the new field's Id.
                    customField = new CustomField
                    {
                        Id = iid,
                        Location = Convert.ToInt32(location),
                        BusinessUnitGuid = UserSettings.BusinessUnit,
                        ValidationType = validationType,
                        Title = name
                    };

                    permissionToCheck = Access.Create;
                }
                else
                {
                    ((CustomField)customField).Title = name;
                }
            }

            return PostPatchApply(permissionToCheck, customField, patchCustomField);
        }

        /// <summary>
        /// A Guid id targets response metadata and must belong to the caller's business unit, an
        /// integer id targets a custom field, and anything else is a 400 that echoes the id.
        /// </summary>
        [Route("{id}")]
        public IHttpActionResult Delete(string id)
        {
            if (!UserSettings.HasAccess(Permissions.Design))
                throw new HttpResponseException(new HttpResponseMessage(System.Net.HttpStatusCode.Forbidden));

            Guid mid;
            if (Guid.TryParse(id, out mid))
            {
                var field = ResponseMetadataController.GetResponseMetadataField(mid);
                if (field == null || field.BusinessUnitGuid != UserSettings.BusinessUnit)
                {
                    throw new HttpResponseException(System.Net.HttpStatusCode.NotFound);
                }

                ResponseMetadataController.DeleteField(mid, UserSettings.BusinessUnit);
            }
            else if (int.TryParse(id, out int iid))
            {
                var field = CustomFieldController.GetCustomField(iid, UserSettings.BusinessUnit);
                if (field == null)
                {
                    throw new HttpResponseException(System.Net.HttpStatusCode.NotFound);
                }

                // Only custom fields whose Location equals 3 are deleted; every other location
                // answers 501 Not Implemented.
                if (field.Location != 3)
                    throw new HttpResponseException(System.Net.HttpStatusCode.NotImplemented);

                CustomFieldController.Delete(iid);
            }
            else
            {
                return ErrorHelper.CreateBadArgument(this, "Unable to parse id '" + id + "'. Must be Guid for ResponseMetadata or int for all other types", "id");
            }

            // Success in either store answers 204 with no body.
            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Checks Design access and validates the body shared by Post and Patch, throwing a 400 for
        /// the first bad value, then returns the parsed location, name and validation type.
        /// </summary>
        private (Model.CustomFieldLocation location, string name, Model.ValidationType validationType) PostPatchChecks(JObject request)
        {
            if (!UserSettings.HasAccess(Permissions.Design))
                throw new HttpResponseException(new HttpResponseMessage(System.Net.HttpStatusCode.Forbidden));

            string name = (string)request["name"];
            // A missing or JSON-null name is rejected; an empty string passes this check.
            if (name == null)
            {
                throw ErrorHelper.CreateBadArgumentException(this, "Null Value", "name");
            }

            Model.CustomFieldLocation location;
            string locationString = (string)request["location"];
            if (string.IsNullOrEmpty(locationString))
            {
                throw ErrorHelper.CreateBadArgumentException(this, "Null Value", "location");
            }
            else if (!Enum.TryParse(locationString, out location))
            {
                throw ErrorHelper.CreateBadArgumentException(this, "Invalid Value", "location");
            }

            // Stays Text when validationType is absent or empty.
            Model.ValidationType validationType = ValidationType.Text;
            string validationTypeString = (string)request["validationType"];
            // Three tests fail the request: a value that doesn't parse, a non-Text type on
            // ResponseMetadata, or any type other than Text, DateType or Numeric. For example,
            // location ResponseMetadata with validationType Numeric fails the second test.
            if ((!string.IsNullOrEmpty(validationTypeString) && !Enum.TryParse(validationTypeString, out validationType))
                || (location == Model.CustomFieldLocation.ResponseMetadata && validationType != ValidationType.Text)
                || (validationType != ValidationType.Text && validationType != ValidationType.DateType && validationType != ValidationType.Numeric))
            {
                throw ErrorHelper.CreateBadArgumentException(this, "Invalid Value", "validationType");
            }

            return (location, name, validationType);
        }

        /// <summary>
        /// Saves the prepared entity after a per-store unique-name check and turns the permission
        /// into the response: Create gives 201 pointing at route GetAdminCustomFieldById, anything
        /// else gives 204. A name clash returns 400 before anything is saved.
        /// </summary>
        private IHttpActionResult PostPatchApply(Access permission, object customField, JObject request)
        {
            if (customField is CustomField cField)
            {
                var location = (Model.CustomFieldLocation)cField.Location;
                if (!CustomFieldController.ConfirmUniqueTitle(cField.Title, cField.Id, location, UserSettings.BusinessUnit))
                {
                    return ErrorHelper.CreateBadArgument(this, "Duplicate value", "name");
                }

                if (permission == Access.Create)
                {
                    // On create the validation type is read again from the raw body: null gives
                    // Text, otherwise the string is parsed as the enum.
                    string validationTypeString = (string)request["validationType"];
                    if (validationTypeString == null)
                    {
                        cField.ValidationType = ValidationType.Text;
                    }
                    else
                    {
                        cField.ValidationType = (ValidationType)Enum.Parse(typeof(ValidationType), validationTypeString);
                    }
                }

                CustomFieldController.Update(cField);

                if (permission == Access.Create)
                {
                    // The stored integer id is found by taking the first field at this location
                    // with the same title, which depends on that title being unique there.
                    var newField = CustomFieldController.GetCustomFields(location, UserSettings.BusinessUnit)
                        .First(f => f.Title == cField.Title);

                    return CreatedAtRoute("GetAdminCustomFieldById", new { id = newField.Id.ToString() }, "");
                }
            }
            else
            {
                // Anything that isn't a CustomField is cast to ResponseMetadataField; any other
                // type would make the cast throw.
                var rField = (ResponseMetadataField)customField;

                if (!ResponseMetadataController.ConfirmUniqueTitle(rField.Name, rField.ResponseMetadataFieldGuid, UserSettings.BusinessUnit))
                {
                    return ErrorHelper.CreateBadArgument(this, "Duplicate value", "name");
                }

                ResponseMetadataController.UpdateField(rField);

                // The Guid is already known before saving, so no read-back is needed for the 201
                // link.
                if (permission == Access.Create)
                    return CreatedAtRoute("GetAdminCustomFieldById", new { id = rField.ResponseMetadataFieldGuid.ToString() }, "");
            }

            // Reached for a Change on either store.
            return StatusCode(System.Net.HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Builds the JSON shape shared by all reads: id as a string, whether Guid or integer, and
        /// validationType and location as enum names, e.g.
        /// {"id":"42","name":"Region","validationType":"Numeric",...}.
        /// </summary>
        private JObject CreateCustomField(string name, Cybevex.Model.ValidationType validationType, Cybevex.Model.CustomFieldLocation customFieldLocation, object id)
        {
            return new JObject
            {
                {"id",  id.ToString() },
                {"name",  name },
                {"validationType", validationType.ToString()},
                {"location", customFieldLocation.ToString()}
            };
        }
    }
}

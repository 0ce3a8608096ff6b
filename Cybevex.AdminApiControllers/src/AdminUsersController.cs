/*
 * Manages the user accounts of the caller's business unit over REST: list, read one, create,
 * update and delete, all gated by the user-management permission. Reads load the user record and
 * its address-book entry separately and merge them into one JSON object, with custom fields keyed
 * by title and image fields sent as base64. Post and Patch both hand the body to PostPatchApply,
 * which checks and applies the supplied properties in memory, then saves the address, then the
 * user, writes an audit entry and finally reconciles roles, groups and lock state. Only keys
 * present with the expected JSON type are changed, so a partial body leaves other values as they
 * were. Every action aimed at one user goes through CheckAccess, which turns a missing or foreign
 * user into 404 and forbidden deletions into 403.
 */
using Cybevex.ApiControllers.Common;
using Cybevex.DataObjects;
using Cybevex.Controller;
using Cybevex.Library;
using Cybevex.Model;
using Microsoft.Practices.ServiceLocation;
using Microsoft.Extensions.Configuration;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Web.Http;
using System.Web.OData.Query;

namespace Cybevex.AdminApiControllers
{
    /// <summary>
    /// Every action needs a bearer token; the list action checks the user permission itself, and
    /// the others get that check through CheckAccess.
    /// </summary>
    [BearerTokenAuthorize]
    [RoutePrefix("api/v1/admin/users")]
    public class AdminUsersController : ApiController
    {
        [Route("", Name = "GetAdminUsers")]
        public JObject Get(ODataQueryOptions<JObject> queryOptions)
        {
            // The list has no single target user, so it checks the permission directly instead of
            // calling CheckAccess.
            if (!UserSettings.HasAccess(Permissions.User))
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));

            // With no $top the page is unbounded, so one request returns every user from $skip
            // onward.
            int skip = 0;
            int top = int.MaxValue;

            if (queryOptions.Skip != null)
            {
                skip = queryOptions.Skip.Value;
            }

            if (queryOptions.Top != null)
            {
                top = queryOptions.Top.Value;
            }

            // Filters are passed as zeros and empty strings; only the business unit, skip and top
            // narrow the result.
            var users = UserController.GetUsers(UserSettings.BusinessUnit, 0, "", "", "", 0, skip, top);
            var response = new JObject
            {
                {"value", new JArray(users.Select(user => new JObject
                    { 
                        {"id", user.UserGuid },
                        {"username", user.Username },
                        {"firstName", user.AddressDetails.FirstName },
                        {"lastName", user.AddressDetails.LastName },
                        {"disabled", user.IsDisabled }
                    }))
                }
            };

            // The total is fetched separately and only decides whether a next-page link is added.
            var userCount = UserController.GetUsersCount(UserSettings.BusinessUnit, 0, "", "", "", 0, skip, top);
            // With $skip=20, $top=10 and 45 users, 30 is below 45, so the link asks for
            // $skip=30&$top=10; at $skip=40 the sum 50 is not below 45 and no link is added.
            if (skip + top < userCount)
            {
                skip = skip + top;
                // The route URL is resolved against the request URI to get an absolute address,
                // and the paging parameters are appended by hand because no route values are
                // given.
                var newUri = Url.Link("GetAdminUsers", null);
                string nextLink = new Uri(this.Request.RequestUri, newUri).AbsoluteUri;
                nextLink += "?$skip=" + skip + "&$top=" + top;
                response["@nextLink"] = nextLink;
            }


            return response;
        }

        /// <summary>
        /// Returns one user with profile, address, custom fields and, when present, role and group
        /// names. A Guid that does not map to a numeric id leaves user null, so CheckAccess replies
        /// 404.
        /// </summary>
        [Route("{id}", Name = "GetAdminUserById")]
        public JObject Get(Guid id)
        {
            int userId = 0;
            DataObjects.User user = null;
            if (UserController.TryGuidToId(id, ref userId))
            {
                user = new DataObjects.User(String.Empty, String.Empty);
                user.Load(userId, DataObjects.User.IDTypeEnum.typeUserID);
            }

            // Must run before the groups load below, since it is what stops a null user from being
            // used.
            CheckAccess(Access.Read, user);
            // Groups are loaded by the numeric id so that the count checked further down reflects
            // the stored memberships.
            user.UserGroups.Load(Guid.Empty, DataMemberBase.IDTypeEnum.typeUserID, userId);


            // Names, email, phone and both addresses come from the address-book entry, not from
            // the user record.
            var useraddress = AddressController.GetUserAddress(userId);
            JObject streetAddress = new JObject
            {
                {"line1", useraddress.StreetAddress.Address1 },
                {"line2", useraddress.StreetAddress.Address2 },
                {"city", useraddress.StreetAddress.Suburb },
                {"state", useraddress.StreetAddress.State },
                {"zipcode", useraddress.StreetAddress.Postcode },
                {"country", useraddress.StreetAddress.Country },
            };

            JObject postalAddress = new JObject
            {
                {"line1", useraddress.PostalAddress.Address1 },
                {"line2", useraddress.PostalAddress.Address2 },
                {"city", useraddress.PostalAddress.Suburb },
                {"state", useraddress.PostalAddress.State },
                {"zipcode", useraddress.PostalAddress.Postcode },
                {"country", useraddress.PostalAddress.Country },
            };

            JObject customFields = new JObject();
            // Fields are defined per business unit; every defined field appears in the output, as
            // null when the user has no value for it.
            var fields = CustomFieldController.GetCustomFields(CustomFieldLocation.User, user.BusinessUnitGuid);

            var library = new CybevexLibraryProvider();
            // The connection string is read once and reused for each image lookup in the loop.
            var connectionString = ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection");

            foreach (var field in fields)
            {
                string val = useraddress.CustomFields.Where(cf => cf.CustomFieldId == field.Id).Select(cf => cf.Value).FirstOrDefault();

                if (field.ValidationType == ValidationType.Image)
                {
                    // An empty or all-zero key counts as no stored image, so the field is reported
                    // as null without a lookup.
                    if (string.IsNullOrEmpty(val) || val == "00000000-0000-0000-0000-000000000000")
                    {
                        val = null;
                    }
                    else
                    {
                        // Image values hold a Guid key into binary storage; the stored bytes go
                        // out as base64, and a key with no stored binary becomes null.
                        var attachment = library.GetBinary(connectionString, new Guid(val));
                        if (attachment != null)
                        {
                            val = Convert.ToBase64String(attachment);
                        }
                        else
                        {
                            val = null;
                        }
                    }
                }

                // Output is keyed by field title, so two fields sharing a title leave only the
                // later value.
                customFields[field.Title] = val;
            }

            // passwordNeverExpires is the inverse of the expiry check on the set time, lockedOut
            // is looked up by Guid, and twoFactorAuth is true whenever a secret is stored.
            var response = new JObject
            {
                {"id", user.UserGuid },
                {"username", user.Username },
                {"firstName", useraddress.FirstName },
                {"lastName", useraddress.LastName },
                {"disabled", user.IsDisabled },
                {"changePasswordAtNextLogin", user.ChangePassword },
                {"passwordNeverExpires", !UserController.DoesPasswordExpire(user.PasswordSetUtc) },
                {"lockedOut", UserController.IsLockedOut(user.UserGuid) },
                {"twoFactorAuth", !string.IsNullOrEmpty(user.TwoFactorSecret) },
                {"email", useraddress.EmailAddress },
                {"culture", user.Culture },
                {"language", user.Language },
                {"timezone", user.Timezone },
                {"prefix", useraddress.Prefix },
                {"jobTitle", useraddress.Title },
                {"organization", useraddress.Organisation },
                {"phone", useraddress.PhoneNumber },
                {"fax", useraddress.FaxNumber },
                {"streetAddress", streetAddress },
                {"postalAddress", postalAddress },
                {"customFields", customFields }
            };
                

            // The roles key exists only when the user has roles. Each held role Guid is joined
            // with the business unit's role list to output its description, and a role absent from
            // that list is dropped by the inner join.
            if (user.Roles().Count > 0)
            {
                var roles = user.Roles().Cast<DataObjects.Role>();
                var roleList = RoleController.GetRoles(UserSettings.BusinessUnit).Cast<Model.Role>();

                response["roles"] = new JArray(roles.Join(roleList,
                    userRole => userRole.RoleGuid,
                    role => role.RoleGuid,
                    (userRole, role) => role.Description
                ));
            }

            // Same pattern for groups: held group Guids are joined with the business unit's groups
            // to output names, and the key is left out when there are none.
            if (user.UserGroups.Count > 0)
            {
                var userGroups = user.UserGroups.Cast<DataObjects.UserGroup>();
                var groupList = GroupController.GetGroups(UserSettings.BusinessUnit).Cast<Model.Group>();

                response["groups"] = new JArray(userGroups.Join(groupList,
                    userGroup => userGroup.GroupGuid,
                    group => group.GroupGuid,
                    (userGroup, group) => group.Name
                ));
            }

            return response;
        }

        /// <summary>
        /// Creates a user with a fresh Guid in the caller's business unit; the address-book entry
        /// starts empty and is saved inside PostPatchApply.
        /// </summary>
        [Route("")]
        public IHttpActionResult Post([FromBody] JObject postUser)
        {
            DataObjects.User user = new DataObjects.User(String.Empty, String.Empty);
            AddressBookItem userAddress = new AddressBookItem();
            // The Guid is fixed here, so the username uniqueness check and the 201 Location both
            // use it.
            user.UserGuid = Guid.NewGuid();
            user.BusinessUnitGuid = UserSettings.BusinessUnit;

            // For a new user CheckAccess only checks the permission and the business unit, which
            // here is always the caller's.
            CheckAccess(Access.Create, user);

            return PostPatchApply(Access.Create, user, userAddress, postUser);
        }

        /// <summary>
        /// Works as an upsert: an id with no user creates one under that Guid, with create
        /// permission, unless the client sent If-Match: * to require an existing resource.
        /// </summary>
        [Route("{id}")]
        public IHttpActionResult Patch(Guid id, [FromBody] JObject patchUser)
        {
            int userId = 0;
            DataObjects.User user = null;
            Access permission = Access.Update;

            if (UserController.TryGuidToId(id, ref userId))
            {
                user = new DataObjects.User(String.Empty, String.Empty);
                user.Load(userId, DataObjects.User.IDTypeEnum.typeUserID);
            }
            else
            {
                // user doesnt exist but method is Patch not Post, return 412
                if (Request.Headers.IfMatch.Any(head => head.Tag == "*"))
                    return StatusCode(HttpStatusCode.PreconditionFailed);
                
                user = new DataObjects.User(String.Empty, String.Empty);
                user.UserGuid = id;
                user.BusinessUnitGuid = UserSettings.BusinessUnit;
                // Creating through Patch needs the create permission, and PostPatchApply then
                // requires a username and answers 201 as Post does.
                permission = Access.Create;
            }
            
            CheckAccess(permission, user);
            // On the create path userId is still zero, so both loads are called with zero; for an
            // existing user they load the stored groups and address so properties left out of the
            // body survive the save.
            user.UserGroups.Load(Guid.Empty, DataMemberBase.IDTypeEnum.typeUserID, userId);
            var userAddress = AddressController.GetUserAddress(userId); 
            return PostPatchApply(permission, user, userAddress, patchUser);
        }

        /// <summary>
        /// Applies the JSON body to the user and address in memory, then saves address and user,
        /// logs an audit entry and reconciles roles, groups and lock state. Every bad-argument
        /// reply except the license limit comes before the address save, so apart from image
        /// attachments nothing is stored for a rejected request. Keys that are absent or of another
        /// JSON type are ignored.
        /// </summary>
        IHttpActionResult PostPatchApply(Access permission, DataObjects.User user, AddressBookItem userAddress, JObject postUser)
        {
            // These stay null unless a roles or groups array is sent; null leaves memberships as
            // they are, while an empty array removes all of them.
            List<DataObjects.Role> userRoles = null;
            List<DataObjects.UserGroup> userGroups = null;
            // Roles are queued by Guid but groups by numeric GroupId, matching what the role-link
            // and subscribe calls below take.
            List<Guid> addRoles = new List<Guid>();
            List<int> addGroups = new List<int>();
            // auditChanges goes into the event details and auditEditPassword is appended to the
            // event name.
            string auditChanges = "";
            string auditEditPassword = "";
            string addedRoles = "";
            string removedRoles = "";
            string addedGroups = "";
            string removedGroups = "";
            // Set when a groups array is sent; on create it triggers clearing whatever groups the
            // saved user already has.
            bool groupSearch = false;
            
            string username = (string)postUser["username"];
            // Username is required only on create; on update a missing or blank value keeps the
            // current name.
            if (string.IsNullOrWhiteSpace(username) && permission == Access.Create)
                return ErrorHelper.CreateBadArgument(this, "Null value", "username");

            if (!string.IsNullOrWhiteSpace(username))
            {
                // Trimmed before the 256-character limit and the uniqueness check, so surrounding
                // spaces neither count toward the limit nor make a name distinct.
                username = username.Trim();
                if (username.Length > 256)
                    return ErrorHelper.CreateBadArgument(this, "Value exceeds limits", "username");

                // Uniqueness is checked within the business unit, passing this user's Guid so a
                // user may keep their own name.
                if (!UserController.ConfirmUniqueUsername(UserSettings.BusinessUnit, username, user.UserGuid))
                    return ErrorHelper.CreateBadArgument(this, "Duplicate value", "username");

                auditChanges = user.Username;
                user.Username = username;
                // The old name is logged only when there was one and it changed: renaming a to b
                // adds " | Old User Name: a", while re-sending a adds nothing.
                auditChanges = string.IsNullOrEmpty(auditChanges) || string.Equals(auditChanges, user.Username) ? "" : " | Old User Name: " + auditChanges;
            }

            // A blank or missing password leaves the current password untouched.
            if (!string.IsNullOrWhiteSpace((string)postUser["password"]))
            {
                PasswordValidationError err = PasswordValidationError.None;
                bool valid = true;
                user.Password = (string)postUser["password"];

                if (!UserController.DoesPasswordExpire(user.PasswordSetUtc))
                {
                    user.PasswordSetUtc = DateTime.UtcNow;
                }

                // Only an update marks the event name with the reset note; a password set on
                // create is not marked.
                if (permission == Access.Update)
                    auditEditPassword = " (Reset Password)";

                // The posted text is passed together with the value just assigned to
                // user.Password, and err carries the reason when validation fails.
                valid = user.ValidatePasswordAgainstSecuritySettings((string)postUser["password"], user.Password, ref err);
                
                if (!valid)
                {
                    // Each known error gets its own code and a message that reads the current
                    // limit from the business unit's settings; any other error gets a plain
                    // bad-argument reply.
                    switch (err)
                    {
                        case PasswordValidationError.PasswordHistory:
                            return ErrorHelper.CreateBadArgument(this, "Invalid password", "password", "PasswordHistory", string.Format("Password cannot match the last {0} passwords.", GlobalOptionsController.GetPasswordHistoryCount(UserSettings.BusinessUnit, false)));
                        case PasswordValidationError.MinimumLength:
                            return ErrorHelper.CreateBadArgument(this, "Invalid password", "password", "MinimumLength", string.Format("Password must be at least {0} characters long.", GlobalOptionsController.GetMinimumPasswordLength(UserSettings.BusinessUnit, false)));
                        case PasswordValidationError.ComplexPassword:
                            return ErrorHelper.CreateBadArgument(this, "Invalid password", "password", "PasswordComplexity", "Password does not meet complexity requirements. Must contain an upper case, lower case, digit and special character. Must not contain the username.");
                        default:
                            return ErrorHelper.CreateBadArgument(this, "Invalid password", "password");
                    }
                }
            }

            // The flags need real JSON booleans: a string such as "true" fails the type test and
            // is ignored.
            if (postUser["changePasswordAtNextLogin"]?.Type == JTokenType.Boolean)
                user.ChangePassword = (bool)postUser["changePasswordAtNextLogin"];

            // Only an actual change of state is applied and audited, adding to both the event name
            // and the details.
            if (postUser["disabled"]?.Type == JTokenType.Boolean && user.IsDisabled != (bool)postUser["disabled"])
            {
                user.IsDisabled = (bool)postUser["disabled"];
                auditEditPassword += " (Change Account Status)";
                auditChanges += " | User Account Status: " + (user.IsDisabled ? "Disabled" : "Enabled");
            }

            // Two-factor can only be switched off here: false clears the secret, true changes
            // nothing.
            if (postUser["twoFactorAuth"]?.Type == JTokenType.Boolean && !(bool)postUser["twoFactorAuth"])
                user.TwoFactorSecret = string.Empty;

            // Never-expires is stored as a set time one day short of DateTime.MaxValue; sending
            // false leaves the set time as it is.
            if (postUser["passwordNeverExpires"]?.Type == JTokenType.Boolean && (bool)postUser["passwordNeverExpires"])
                user.PasswordSetUtc = DateTime.MaxValue.AddDays(-1);

            // Culture, language and timezone each accept an empty string to clear the value and
            // otherwise store the canonical casing of a supported name; an unknown name rejects
            // the whole request.
            if (postUser["culture"]?.Type == JTokenType.String)
            {
                if (IsSupportedCulture((string)postUser["culture"], out string cultureWithCasing))
                    user.Culture = cultureWithCasing;
                else
                    return ErrorHelper.CreateBadArgument(this, "Unsupported culture", "culture");
            }

            if (postUser["language"]?.Type == JTokenType.String)
            {
                if (IsSupportedLanguage((string)postUser["language"], out string languageWithCasing))
                    user.Language = languageWithCasing;
                else
                    return ErrorHelper.CreateBadArgument(this, "Unsupported language", "language");
            }
            
            if (postUser["timezone"]?.Type == JTokenType.String)
            {
                if (IsSupportedTimezone((string)postUser["timezone"], out string timeZoneWithCasing))
                    user.Timezone = timeZoneWithCasing;
                else
                    return ErrorHelper.CreateBadArgument(this, "Unsupported timezone", "timezone");
            }

            // Profile fields are written only for string tokens, so an explicit JSON null is
            // ignored rather than clearing the field.
            if (postUser["firstName"]?.Type == JTokenType.String)
                userAddress.FirstName = (string)postUser["firstName"];

            if (postUser["lastName"]?.Type == JTokenType.String)
                userAddress.LastName = (string)postUser["lastName"];

            if (postUser["email"]?.Type == JTokenType.String)
                userAddress.EmailAddress = (string)postUser["email"];

            if (postUser["prefix"]?.Type == JTokenType.String)
                userAddress.Prefix = (string)postUser["prefix"];

            if (postUser["jobTitle"]?.Type == JTokenType.String)
                userAddress.Title = (string)postUser["jobTitle"];

            if (postUser["organization"]?.Type == JTokenType.String)
                userAddress.Organisation = (string)postUser["organization"];

            if (postUser["phone"]?.Type == JTokenType.String)
                userAddress.PhoneNumber = (string)postUser["phone"];

            if (postUser["fax"]?.Type == JTokenType.String)
                userAddress.FaxNumber = (string)postUser["fax"];

            // Each part of an address object is optional; a value for the whole address that is
            // not an object is ignored.
            if (postUser["streetAddress"] is JObject)
            {
                var streetAddress = (JObject)postUser["streetAddress"];
                if (streetAddress["line1"]?.Type == JTokenType.String)
                    userAddress.StreetAddress.Address1 = (string)streetAddress["line1"];

                if (streetAddress["line2"]?.Type == JTokenType.String)
                    userAddress.StreetAddress.Address2 = (string)streetAddress["line2"];

                if (streetAddress["city"]?.Type == JTokenType.String)
                    userAddress.StreetAddress.Suburb = (string)streetAddress["city"];

                if (streetAddress["state"]?.Type == JTokenType.String)
                    userAddress.StreetAddress.State = (string)streetAddress["state"];

                if (streetAddress["zipcode"]?.Type == JTokenType.String)
                    userAddress.StreetAddress.Postcode = (string)streetAddress["zipcode"];

                if (streetAddress["country"]?.Type == JTokenType.String)
                    userAddress.StreetAddress.Country = (string)streetAddress["country"];
            }

            if (postUser["postalAddress"] is JObject)
            {
                var postalAddress = (JObject)postUser["postalAddress"];
                if (postalAddress["line1"]?.Type == JTokenType.String)
                    userAddress.PostalAddress.Address1 = (string)postalAddress["line1"];

                if (postalAddress["line2"]?.Type == JTokenType.String)
                    userAddress.PostalAddress.Address2 = (string)postalAddress["line2"];

                if (postalAddress["city"]?.Type == JTokenType.String)
                    userAddress.PostalAddress.Suburb = (string)postalAddress["city"];

                if (postalAddress["state"]?.Type == JTokenType.String)
                    userAddress.PostalAddress.State = (string)postalAddress["state"];

                if (postalAddress["zipcode"]?.Type == JTokenType.String)
                    userAddress.PostalAddress.Postcode = (string)postalAddress["zipcode"];

                if (postalAddress["country"]?.Type == JTokenType.String)
                    userAddress.PostalAddress.Country = (string)postalAddress["country"];
            }
            
            // Posted names are matched to the business unit's definitions by exact, case-sensitive
            // title; names with no definition are skipped without error.
            if (postUser["customFields"] is JObject)
            {
                var cfs = (JObject)postUser["customFields"];
                var fields = CustomFieldController.GetCustomFields(CustomFieldLocation.User, user.BusinessUnitGuid);
                var library = new CybevexLibraryProvider();
                var connectionString = ServiceLocator.Current.GetInstance<IConfigurationRoot>().GetConnectionString("DefaultConnection");
                // New rows take ids -1, -2 and so on, so every unsaved row created in one request
                // has its own negative id.
                int newCustomFieldId = -1;
                // Image bytes are held here and written only after the loop, so a bad value later
                // in the same object returns before any attachment is stored.
                var pendingBinaries = new List<KeyValuePair<string, byte[]>>();

                foreach (var postCustomField in cfs.Properties())
                {
                    var field = fields.FirstOrDefault(cf => cf.Title == postCustomField.Name);
                    if (field != null)
                    {
                        // An existing value row for this field is reused; otherwise a row is
                        // created for the user's address and added to its collection.
                        var fieldValue = userAddress.CustomFields.FirstOrDefault(cf => cf.CustomFieldId == field.Id);
                        if (fieldValue == null)
                        {
                            fieldValue = new AddressCustomField();
                            fieldValue.AddressCustomFieldId = newCustomFieldId;
                            fieldValue.AddressId = userAddress.AddressId;
                            fieldValue.CustomFieldId = field.Id;
                            userAddress.CustomFields.Add(fieldValue);
                            newCustomFieldId--;
                        }

                        if (field.ValidationType == ValidationType.Image)
                        {
                            // Casting a non-string token such as a number succeeds as its text; an
                            // invalid base64 string is turned into a bad-argument reply.
                            string base64 = (string)postCustomField.Value;
                            // An empty string or JSON null clears the field's key.
                            if (string.IsNullOrEmpty(base64))
                            {
                                fieldValue.Value = "";
                            }
                            else
                            {
                                byte[] toByteArray;
                                try
                                {
                                    toByteArray = Convert.FromBase64String(base64);
                                }
                                catch (FormatException)
                                {
                                    return ErrorHelper.CreateBadArgument(this, "Invalid base64 value", "Custom Field: " + field.Title);
                                }
                                // The current key is reused so the new bytes are written under the
                                // same key; an empty or all-zero key gets a fresh Guid first.
                                var fieldKey = fieldValue.Value;
                                if (string.IsNullOrEmpty(fieldKey) || fieldKey == "00000000-0000-0000-0000-000000000000")
                                {
                                    Guid newGuid = Guid.NewGuid();
                                    fieldKey = newGuid.ToString();
                                    fieldValue.Value = fieldKey;
                                }
                                // The binary is written once every custom field has been read; a
                                // failure in roles or groups further down returns an error with
                                // this attachment already saved.
                                pendingBinaries.Add(new KeyValuePair<string, byte[]>(fieldKey, toByteArray));
                            }
                        }
                        else if (field.ValidationType == ValidationType.DateType)
                        {
                            // Dates are parsed with the server's current culture and stored as
                            // yyyy-MM-dd in the invariant culture, dropping any time part; blank
                            // input clears the value.
                            string dateVal = (string)postCustomField.Value;
                            if(!string.IsNullOrWhiteSpace(dateVal))
                            {
                                DateTime dateTimeval = new DateTime();
                                if (!DateTime.TryParse(dateVal, out dateTimeval))
                                {
                                    return ErrorHelper.CreateBadArgument(this, "Invalid Date '" + dateVal + "'", "Custom Field: " + field.Title);
                                }
                                fieldValue.Value = dateTimeval.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture);
                            }
                            else
                            {
                                fieldValue.Value = string.Empty;
                            }
                        }
                        else
                        {
                            // Other field types store the token's text without checks; a JSON null
                            // is stored as null.
                            fieldValue.Value = (string)postCustomField.Value;
                        }
                    }
                }

                foreach (var pending in pendingBinaries)
                {
                    library.UpdateDataBinary(connectionString, pending.Key, pending.Value, "");
                }
            }
            

            // Roles are matched by description, ignoring case. Roles the user already holds go
            // into userRoles as the keep list; the others are queued in addRoles and linked only
            // after the user is saved.
            if (postUser["roles"] is JArray)
            {
                userRoles = new List<DataObjects.Role>();
                var roleList = RoleController.GetRoles(UserSettings.BusinessUnit);
                var postRoles = (JArray)postUser["roles"];

                // Any entry that is not a string or names no role rejects the whole request,
                // naming its index, such as roles[2].
                for (int i = 0; i < postRoles.Count;i++)
                {
                    var pr = postRoles[i];

                    if (pr.Type != JTokenType.String)
                        return ErrorHelper.CreateBadArgument(this, "Expected string value", "roles["+i.ToString()+"]");

                    var role = (string)pr;
                    var roleModel = roleList.FirstOrDefault(r => r.Description.Equals(role, StringComparison.OrdinalIgnoreCase));
                    if (roleModel == null)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Role not found", "roles[" + i.ToString() + "]");
                    }

                    // Add to userRole collection
                    var roleDo = user.Roles().Cast<DataObjects.Role>().FirstOrDefault(r => r.RoleGuid == roleModel.RoleGuid);
                    if (roleDo != null)
                    {
                        userRoles.Add(roleDo);
                    }
                    else
                    {
                        if (string.IsNullOrEmpty(addedRoles))
                            addedRoles = " | Added Roles(s): ";
                        else
                            addedRoles += ", ";

                        addedRoles += roleModel.RoleGuid + "(" + roleModel.Description + ")";
                        addRoles.Add(roleModel.RoleGuid);
                    }
                }
            }

            // Groups are looked up in the user's business unit, which CheckAccess has already tied
            // to the caller's.
            if (postUser["groups"] is JArray)
            {
                groupSearch = true;
                userGroups = new List<DataObjects.UserGroup>();
                var groupList = GroupController.GetGroups(user.BusinessUnitGuid);
                var postGroups = (JArray)postUser["groups"];

                for (int i = 0; i < postGroups.Count; i++)
                {
                    var pr = postGroups[i];

                    if (pr.Type != JTokenType.String)
                        return ErrorHelper.CreateBadArgument(this, "Expected string value", "groups[" + i.ToString() + "]");

                    var group = (string)pr;
                    // Names match ignoring case, as roles do by description.
                    var groupModel = groupList.FirstOrDefault(r => r.Name.Equals(group, StringComparison.OrdinalIgnoreCase));
                    if (groupModel == null)
                    {
                        return ErrorHelper.CreateBadArgument(this, "Group not found", "groups[" + i.ToString() + "]");
                    }

                    string projectResult = "";
                    string projectLicenses = "";
                    string mobileResult = "";

                    // A group must pass both license checks; when a check fails but all three
                    // message strings stay empty, that group is skipped with no error.
                    if (DataObjects.User.IsProjectLicenseAvailable(user.BusinessUnitGuid,
                        user.UserGuid, groupModel, ref projectResult, ref projectLicenses)
                        && DataObjects.User.IsMobileUserLicenseAvailable(user.BusinessUnitGuid, groupModel, ref mobileResult))
                    {

                        // Add to userGroup collection
                        var groupDo = ((DataObjects.UserGroups)user.UserGroups).Cast<DataObjects.UserGroup>().FirstOrDefault(ug => ug.GroupGuid == groupModel.GroupGuid);
                        if (groupDo != null)
                        {
                            userGroups.Add(groupDo);
                        }
                        else
                        {
                            if (string.IsNullOrEmpty(addedGroups))
                                addedGroups = " | Added Group(s): ";
                            else
                                addedGroups += ", ";

                            addedGroups += groupModel.GroupGuid + "(" + groupModel.Name + ")";
                            // New groups are queued by GroupId, while the audit text records the
                            // Guid and name.
                            addGroups.Add(groupModel.GroupId);
                        }
                    }
                    else
                    {
                        // The checks return lists ending in ", ", so the last two characters are
                        // cut: "Sales, Ops, " becomes "Sales, Ops".
                        if (!string.IsNullOrEmpty(projectResult))
                        {
                            // Remove trailing ', '
                            projectResult = projectResult.Substring(0, projectResult.Length - 2);
                            projectResult = string.Format("The following groups could not be added: {0}. Anonymous project license count exceeds the maximum number of available licenses.", projectResult);

                            return ErrorHelper.CreateBadArgument(this, projectResult, "groups[" + i.ToString() + "]");
                        }

                        if (!string.IsNullOrEmpty(projectLicenses))
                        {
                            // Remove trailing ', '
                            projectLicenses = projectLicenses.Substring(0, projectLicenses.Length - 2);
                            projectLicenses = string.Format("The following groups could not be added: {0}. Authenticated User project license count exceeds the maximum number of available licenses.", projectLicenses);

                            return ErrorHelper.CreateBadArgument(this, projectLicenses, "groups[" + i.ToString() + "]");
                        }

                        if (!string.IsNullOrEmpty(mobileResult))
                        {
                            // Remove trailing ', '
                            mobileResult = mobileResult.Substring(0, mobileResult.Length - 2);
                            mobileResult = string.Format("The following groups could not be added: {0}. Mobile App User project license count exceeds the maximum number of available licenses.", mobileResult);
                            return ErrorHelper.CreateBadArgument(this, mobileResult, "groups[" + i.ToString() + "]");
                        }
                    }
                }
            }

            // Address add/update
            bool limitReached = false;
            if (postUser["lockedOut"]?.Type == JTokenType.Boolean && !(bool)postUser["lockedOut"])
                user.InvalidLogonAttempts = 0;
            // The address is saved first so its id can be stored on the user before the user is
            // saved.
            AddressController.Update(userAddress);
            user.AddressId = userAddress.AddressId;

            // User update
            user.Update(ref limitReached);

            // When the license limit stops the save, the address saved just before is deleted and
            // the request fails.
            if (limitReached)
            {
                AddressController.Delete(userAddress.AddressId);
                return ErrorHelper.CreateBadArgument(this, "You have reached the limit of users allowed by your license. You must remove another user or purchase additional user licenses before you can add a user.", "");
            }

            // Log event
            string ipAddress = ApiControllers.Common.HttpRequestMessageExtensions.GetClientIpAddress(Request); 
            // Written after the user save and before any role or group change, so the event exists
            // even if a later step throws.
            AuditController.LogEvent(UserSettings.UserGuid, (permission == Access.Create? "Create User" : "Edit User") + auditEditPassword,
                "User Guid: " + user.UserGuid + " | User Name: " + user.Username + auditChanges, ipAddress);

            // Groups removal
            if (groupSearch && permission == Access.Create)
            {
                user.UserGroups.Load(Guid.Empty, DataMemberBase.IDTypeEnum.typeUserID, user.ID);
                foreach( DataObjects.UserGroup userGroup in user.UserGroups)
                {
                    user.UnsubscribeUserGroup(userGroup.ID);
                }
            }

            // Roles removal
            if (userRoles != null)
            {
                // Roles held but missing from the posted list are deleted one link at a time; an
                // empty roles array therefore removes every role.
                var removeRolesList = user.Roles().Cast<DataObjects.Role>().Except(userRoles);
                foreach (var role in removeRolesList)
                {
                    (new UserRole(string.Empty, string.Empty) { RoleGuid = role.RoleGuid, UserGuid = user.UserGuid }).Delete();
                    if (string.IsNullOrEmpty(removedRoles))
                        removedRoles = " | Removed Role(s): ";
                    else
                        removedRoles += ", ";

                    removedRoles += role.RoleGuid + "(" + role.Description + ")";
                }
            }

            // Add/update Roles
            foreach (Guid role in addRoles)
            {
                var userRole = new UserRole(string.Empty, string.Empty);
                userRole.RoleGuid = role;
                userRole.UserGuid = user.UserGuid;
                userRole.Update();
            }

            // Groups removal
            if (userGroups != null)
            {
                // Groups held but not posted are unsubscribed; on create the held list is the one
                // loaded by the new numeric id.
                var removeGroupsList = ((DataObjects.UserGroups)user.UserGroups).Cast<DataObjects.UserGroup>().Except(userGroups);
                foreach (var group in removeGroupsList)
                {
                    user.UnsubscribeUserGroup(group.ID);

                    if (string.IsNullOrEmpty(removedGroups))
                        removedGroups = " | Removed Group(s): ";
                    else
                        removedGroups += ", ";

                    removedGroups += group.GroupGuid + "(" + group.Name + ")";
                }
            }

            foreach (int group in addGroups)
            {
                user.SubscribeUserGroup(group, false);
            }

            // Log group changes
            if (!string.IsNullOrEmpty(removedGroups))
            {
                AuditController.LogEvent(UserSettings.UserGuid, "Edit User Roles and Groups",
                    "User Guid: " + user.UserGuid + " | User Name: " + user.Username + removedGroups, ipAddress);
            }

            // true locks the account for five minutes from now; false clears the lock by setting
            // the minimum time.
            if (postUser["lockedOut"]?.Type == JTokenType.Boolean)
            {
                if ((bool)postUser["lockedOut"])
                    UserController.SetLockedOutUtc(user.UserGuid, DateTime.UtcNow.AddMinutes(5));
                else
                {
                    // Unlocking also resets the failed-logon counter so the next wrong password
                    // does not lock the user again straight away. The counter was also reset
                    // before Update ran, so it is saved with the user.
                    user.InvalidLogonAttempts = 0;
                    UserController.SetLockedOutUtc(user.UserGuid, DateTime.MinValue);
                }
            }

            // Create answers 201 with a Location header for the single-user route and an empty
            // body; update answers 204.
            if (permission == Access.Create)
                return CreatedAtRoute("GetAdminUserById", new { id = user.UserGuid.ToString() }, "");
            else
                return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Loads the user before deleting so an unknown or foreign user gives 404 and the username
        /// can go into the audit entry afterwards.
        /// </summary>
        [Route("{id}")]
        public IHttpActionResult Delete(Guid id)
        {
            var obj = UserController.GetUser(id);
            CheckAccess(Access.Delete, obj);
            UserController.Delete(id);
            string ipAddress = ApiControllers.Common.HttpRequestMessageExtensions.GetClientIpAddress(Request);
            AuditController.LogEvent(UserSettings.UserGuid, "Delete User", "User Guid: " + id + " | User Name: " + obj.Username, ipAddress);
            return StatusCode(HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Entry for DataObjects users loaded by id; after the permission check, a null user, as
        /// from an unknown id, becomes 404.
        /// </summary>
        private static void CheckAccess(Access permission, DataObjects.User user)
        {
            if (!UserSettings.HasAccess(Permissions.User))
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));

            if (user == null)
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));

            CheckAccess(permission, user.UserGuid, user.BusinessUnitGuid, user.IsGuest);
        }

        /// <summary>
        /// Same checks for the Model.User that Delete gets from GetUser.
        /// </summary>
        private static void CheckAccess(Access permission, Model.User user)
        {
            if (!UserSettings.HasAccess(Permissions.User))
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));

            if (user == null)
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));

            CheckAccess(permission, user.UserGuid, user.BusinessUnitGuid, user.IsGuest);
        }


        /// <summary>
        /// A user from another business unit is reported as 404, the same as a missing one;
        /// deleting yourself or a guest account is 403. Other actions pass once the unit matches.
        /// </summary>
        private static void CheckAccess(Access permission, Guid userGuid, Guid businessUnitGuid, bool isGuest)
        {
            if (businessUnitGuid != UserSettings.BusinessUnit)
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));

            if (permission == Access.Delete && (userGuid == UserSettings.UserGuid || isGuest))
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
        }

        /// <summary>
        /// Empty input is accepted and clears the value. Otherwise the name must match a specific
        /// culture ignoring case, and that culture's own casing is returned, so en-us is stored as
        /// en-US; neutral names such as en are rejected.
        /// </summary>
        private static bool IsSupportedCulture(string name, out string nameWithCasing)
        {
            if (name == "")
            {
                nameWithCasing = "";
                return true;
            }
            var culture = CultureInfo.GetCultures(CultureTypes.SpecificCultures).FirstOrDefault(ci => ci.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (culture == null)
            {
                nameWithCasing = "";
                return false;
            }

            nameWithCasing = culture.Name;
            return true;
        }

        /// <summary>
        /// Matches against LocalisationHelper.SupportedUICultures ignoring case and returns that
        /// entry's name; empty input is accepted and clears the value.
        /// </summary>
        private static bool IsSupportedLanguage(string name, out string nameWithCasing)
        {
            if (name == "")
            {
                nameWithCasing = "";
                return true;
            }
            var language = LocalisationHelper.SupportedUICultures.FirstOrDefault(lang => lang.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (language == null)
            {
                nameWithCasing = "";
                return false;
            }

            nameWithCasing = language.Name;
            return true;
        }

        /// <summary>
        /// Matches a system time zone Id ignoring case and returns the Id as the system spells it,
        /// so the accepted set depends on the host; empty input is accepted and clears the value.
        /// </summary>
        private static bool IsSupportedTimezone(string name, out string nameWithCasing)
        {
            if (name == "")
            {
                nameWithCasing = "";
                return true;
            }

            var timeZone = TimeZoneInfo.GetSystemTimeZones().FirstOrDefault(tz => tz.Id.Equals(name, StringComparison.OrdinalIgnoreCase));
            if (timeZone == null)
            {
                nameWithCasing = "";
                return false;
            }

            nameWithCasing = timeZone.Id;
            return true;
        }
    }
}

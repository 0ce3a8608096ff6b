/*
 * Creates a user account in the current business unit, or updates an existing one, from the inputs
 * of a workflow action, then fills in the user's address book profile, group memberships, custom
 * fields and password. The descriptor methods publish two settings, the inputs and the outputs,
 * each keyed by a fixed Guid that RunAsync, CreateOutputs and the setting getters match against.
 * RunAsync reads and checks every input, then either loads the existing user or saves a new one
 * through CreateUser, and only after that writes the address book item and saves the user a second
 * time. Passwords come from GeneratePassword, which reads the length and punctuation settings and
 * draws characters from a cryptographic random source through Next. The instance field m_InfoMode
 * is set at the start of each run and decides whether InfoMessage writes anything.
 */
using Cybevex.Common.Extensions;
using Cybevex.Controller;
using Cybevex.Extension.Action;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Threading.Tasks;
using ValueTypes = Cybevex.Extension.Action.ValueTypes;
using AvailableOutput = Cybevex.Extension.Action.AvailableOutput;
using AvailableInput = Cybevex.Extension.Action.AvailableInput;

namespace Cybevex.Extension.ActionBuiltin
{
    /// <summary>
    /// Connector whose descriptor methods return fresh lists on every call and whose real work
    /// happens in RunAsync. The only mutable instance state is m_InfoMode.
    /// </summary>
    internal class UserAction : ActionConnector
    {
        /// <summary>
        /// Declares the two connector-wide settings that GetPasswordLengthSetting and
        /// GetMinNumNonAlphanumCharsSetting read back by the same Guids. Defaults are stored as
        /// text, so the constants appear here as "6" and "0".
        /// </summary>
        public override List<GlobalSetting> GetAvailableGlobalSettings()
        {
            return new List<GlobalSetting>
            {
                new GlobalSetting
                {
                    // This Id links the entry to the read in GetPasswordLengthSetting, which asks
                    // for the same Guid. Changing one without the other makes that getter read a
                    // different setting.
                    Id = m_SettingsElementPasswordLength,
                    Name = DESCRIPTION_SETTING_PASSWORD_LENGTH,
                    SortOrder = 0,
                    DefaultValue = DEFAULT_PASSWORD_LENGTH.ToString(),
                },
                new GlobalSetting
                {
                    Id = m_SettingsElementMinNumNonAlphaNumericChars,
                    Name = DESCRIPTION_SETTING_MIN_NUM_NON_ALPHANUM_CHARS,
                    SortOrder = 1,
                    DefaultValue = DEFAULT_NUM_NON_ALPHANUM_CHARS.ToString(),
                }
            };
        }

        /// <summary>
        /// Lists the inputs a designer can map. Two are marked Required (update existing user and
        /// username), and four are typed Boolean: info, update existing user, reset password and
        /// reset password on next login. RunAsync still checks the username itself and does not
        /// rely on the Required flag.
        /// </summary>
        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput> {
                new AvailableInput {
                    // Every Id here is compared with ElementTypeId inside RunAsync's input loop,
                    // except this info input. Only GetInfoModeSetting reads it.
                    Id=m_ActionAttributeInfo,
                    Name=DESCRIPTION_INPUT_INFO,
                    ValueType=ValueTypes.Boolean
                },
                new AvailableInput {
                    Id=m_ActionAttributeUpdateExistingUser,
                    Name=DESCRIPTION_INPUT_UPDATE_EXISTING_USER,
                    Required=true,
                    ValueType=ValueTypes.Boolean
                },
                new AvailableInput {
                    Id=m_ActionAttributeUsername,
                    Name=DESCRIPTION_INPUT_USERNAME,
                    Required=true
                },
                new AvailableInput {
                    Id=m_ActionAttributeFirstName,
                    Name=DESCRIPTION_INPUT_FIRST_NAME
                },
                new AvailableInput {
                    Id=m_ActionAttributeLastName,
                    Name=DESCRIPTION_INPUT_LAST_NAME
                },
                new AvailableInput {
                    Id=m_ActionAttributeEmail,
                    Name=DESCRIPTION_INPUT_EMAIL
                },
                new AvailableInput {
                    Id=m_ActionAttributeCustom,
                    Name=DESCRIPTION_INPUT_CUSTOM
                },
                new AvailableInput {
                    Id=m_ActionAttributePassword,
                    Name=DESCRIPTION_INPUT_PASSWORD
                },
                new AvailableInput {
                    Id=m_ActionAttributeResetPassword,
                    Name=DESCRIPTION_INPUT_RESET_PASSWORD,
                    ValueType=ValueTypes.Boolean
                },
                new AvailableInput {
                    Id=m_ActionAttributeGroups,
                    Name=DESCRIPTION_INPUT_GROUPS
                },
                new AvailableInput {
                    Id=m_ActionAttributeFaxNumber,
                    Name=DESCRIPTION_INPUT_FAX
                },
                new AvailableInput {
                    Id=m_ActionAttributeOrganisation,
                    Name=DESCRIPTION_INPUT_ORGANISATION
                },
                new AvailableInput {
                    Id=m_ActionAttributePhoneNumber,
                    Name=DESCRIPTION_INPUT_PHONE
                },
                new AvailableInput {
                    Id=m_ActionAttributePrefix,
                    Name=DESCRIPTION_INPUT_PREFIX
                },
                new AvailableInput {
                    Id=m_ActionAttributeTitle,
                    Name=DESCRIPTION_INPUT_TITLE
                },
                new AvailableInput {
                    Id=m_ActionAttributeStreetAddressLine1,
                    Name=DESCRIPTION_INPUT_STREET_ADDRESS_LINE_ONE
                },
                new AvailableInput {
                    Id=m_ActionAttributeStreetAddressLine2,
                    Name=DESCRIPTION_INPUT_STREET_ADDRESS_LINE_TWO
                },
                new AvailableInput {
                    Id=m_ActionAttributeStreetAddressCountry,
                    Name=DESCRIPTION_INPUT_STREET_ADDRESS_COUNTRY
                },
                new AvailableInput {
                    Id=m_ActionAttributeStreetAddressPostCode,
                    Name=DESCRIPTION_INPUT_STREET_ADDRESS_POST_CODE
                },
                new AvailableInput {
                    Id=m_ActionAttributeStreetAddressState,
                    Name=DESCRIPTION_INPUT_STREET_ADDRESS_STATE
                },
                new AvailableInput {
                    Id=m_ActionAttributeStreetAddressSuburb,
                    Name=DESCRIPTION_INPUT_STREET_ADDRESS_SUBURB
                },
                new AvailableInput {
                    Id=m_ActionAttributePostalAddressLine1,
                    Name=DESCRIPTION_INPUT_POSTAL_ADDRESS_LINE_ONE
                },
                new AvailableInput {
                    Id=m_ActionAttributePostalAddressLine2,
                    Name=DESCRIPTION_INPUT_POSTAL_ADDRESS_LINE_TWO
                },
                new AvailableInput {
                    Id=m_ActionAttributePostalAddressCountry,
                    Name=DESCRIPTION_INPUT_POSTAL_ADDRESS_COUNTRY
                },
                new AvailableInput {
                    Id=m_ActionAttributePostalAddressPostCode,
                    Name=DESCRIPTION_INPUT_POSTAL_ADDRESS_POST_CODE
                },
                new AvailableInput {
                    Id=m_ActionAttributePostalAddressState,
                    Name=DESCRIPTION_INPUT_POSTAL_ADDRESS_STATE
                },
                new AvailableInput {
                    Id=m_ActionAttributePostalAddressSuburb,
                    Name=DESCRIPTION_INPUT_POSTAL_ADDRESS_SUBURB
                },
                new AvailableInput {
                    Id=m_ActionAttributeResetPasswordOnNextLogin,
                    Name=DESCRIPTION_RESET_PASSWORD_NEXT_LOGIN,
                    ValueType=ValueTypes.Boolean
                }
            };
        }

        /// <summary>
        /// Declares the five outputs. Their Ids are the same Guids that CreateOutputs fills with
        /// values, so a new output needs an entry in both places.
        /// </summary>
        public override List<AvailableOutput> GetAvailableOutputs()
        {
            return new List<AvailableOutput>
            {
                new AvailableOutput { Id = m_ActionOutputUserId, Name = DESCRIPTION_OUTPUT_USERID },
                new AvailableOutput { Id = m_ActionOutputUserGuid, Name = DESCRIPTION_OUTPUT_USERGUID },
                new AvailableOutput { Id = m_ActionOutputUsername, Name = DESCRIPTION_OUTPUT_USERNAME },
                new AvailableOutput { Id = m_ActionOutputUserExists, Name = DESCRIPTION_OUTPUT_USER_EXISTS },
                new AvailableOutput { Id = m_ActionOutputPassword, Name = DESCRIPTION_OUTPUT_PASSWORD }
            };
        }

        /// <summary>
        /// Returns a fixed false, so this action declares no UI part of its own.
        /// </summary>
        public override Boolean SupportsUI()
        {
            return false;
        }

        /// <summary>
        /// Returns a fixed true, which marks RunAsync as the action's entry point.
        /// </summary>
        public override Boolean SupportsRun()
        {
            return true;
        }

        /// <summary>
        /// Reads all inputs first, recording every validation problem as a message rather than
        /// stopping at the first one. It creates or updates the user only if nothing failed. Any
        /// exception becomes an error message with a Failed result, so the returned task never
        /// faults.
        /// </summary>
        public override Task<ActionResult> RunAsync(ActionProperties properties)
        {
            // Result is only ever compared against Fail below. Whatever value a fresh ActionResult
            // carries therefore lets the run proceed, as long as it is not Fail.
            ActionResult result = new ActionResult();
            String email = null;
            // The update-existing-user flag stays false unless a valid "True" arrives, so a
            // missing input selects create mode.
            Boolean updateExistingUser = false;
            Boolean autoResetPassword = false;
            // password holds the explicit input. autoCreatedPassword is filled only by CreateUser
            // in create mode and is used when no other password source applies.
            String password = null, autoCreatedPassword = null;
            String strGroups = null;
            // The dictionary starts empty, not null, so customAttributes.Any() later is simply
            // false when no custom fields input is given.
            Dictionary<String, String> customAttributes = new Dictionary<String, String>();

            String strUsername = null;
            String firstName = null;
            String lastName = null;
            String faxNumber = null;
            String fullName = null;
            String organisation = null;
            String phoneNumber = null;
            String prefix = null;
            String title = null;
            String streetAddressLine1 = null;
            String streetAddressLine2 = null;
            String streetAddressCountry = null;
            String streetAddressPostCode = null;
            String streetAddressState = null;
            String streetAddressSuburb = null;
            String postalAddressLine1 = null;
            String postalAddressLine2 = null;
            String postalAddressCountry = null;
            String postalAddressPostCode = null;
            String postalAddressState = null;
            String postalAddressSuburb = null;
            // The empty array makes the later group-subscription block skip itself when no groups
            // input is supplied.
            String[] groups = new String[0];
            // Nullable to keep three states apart: not supplied (or invalid), true and false. Only
            // the last two change the user.
            Boolean? resetPasswordOnNextLogin = null;
            // Set only in update mode. It is the value of the existing-user output, so create mode
            // always reports false.
            Boolean existingUserUpdated = false;

            // Both definition collections are loaded lazily inside their own input branches and
            // reused after creation, to avoid a second lookup.
            CustomFieldCollection customFieldDefs = null;
            GroupCollection groupDefs = null;

            try
            {
                // Only show info messages for manage test/routing test - NOT when running for real
                m_InfoMode = GetInfoModeSetting(properties);

                // Written after m_InfoMode is set, so this message respects the run's info
                // setting.
                InfoMessage(properties, String.Format("Begin {0} Action", ACTION_DESCRIPTION));

                // Inputs are dispatched by ElementTypeId. Any id that matches no branch, including
                // the info input, is ignored here. If the same id appears twice, the later value
                // replaces the earlier one for plain fields.
                foreach (RoutingOption actionInput in properties.ActionInputs)
                {
                    if (actionInput.ElementTypeId == m_ActionAttributeUsername)
                    {
                        // Every input value is trimmed before use. An input that is never supplied
                        // stays null, and null fields are left untouched on the address book item
                        // further down.
                        strUsername = actionInput.OutputValue.Trim();
                        // The username is logged as entered, before any replacement by
                        // GenerateUniqueUsername.
                        InfoMessage(properties, String.Format("Input attribute - username:{0}", strUsername));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeEmail)
                    {
                        // A supplied email is written to the address book item and is also the
                        // first candidate when a unique username must be generated.
                        email = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - email:{0}", email));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributePassword)
                    {
                        // Kept as entered after trimming. It wins over both generated passwords in
                        // the precedence chain further down.
                        password = actionInput.OutputValue.Trim();
                        // The password input is always masked here, whether or not info mode is
                        // on.
                        InfoMessage(properties, "Input attribute - password:xxxx"); // don't log a real password
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeGroups)
                    {
                        // The raw multiline text is kept as well, because CreateUser receives it
                        // as an argument.
                        strGroups = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - groups:{0}", strGroups));
                        // Group names are checked against the business unit's groups as soon as
                        // they are read, so an unknown name or a missing admin right fails the run
                        // before any user is created.
                        groups = ParseGroups(strGroups);
                        // The business unit's groups are loaded once here and reused by the
                        // subscription loop after the user is saved.
                        groupDefs = GroupController.GetGroups(properties.Context.BusinessUnitGuid);
                        foreach (String groupName in groups)
                        {
                            // check group titles are ok
                            Group g = groupDefs.FirstOrDefault(x => x.Name.EqualsIgnoreCase(groupName));
                            // The match uses EqualsIgnoreCase, so "Sales" and "sales" find the
                            // same group.
                            if (g == null)
                            {
                                properties.AddMessage(String.Format("No groups with name '{0}'. User will not be added to this group. Check groups in Manage.", groupName), ERROR_MESSAGE_NAME);
                                // Recording Fail here blocks the whole create or update, not just
                                // this one group.
                                result.Result = ActionResultType.Fail;
                                // Unknown groups skip the admin check, because there is no group
                                // to load.
                                continue;
                            }

                            // The group is reloaded by guid so its Roles are populated for the
                            // admin check.
                            g = GroupController.GetGroup(g.GroupGuid);
                            // IsAdminGroup loads every role of the business unit on each call, so
                            // this cost grows with the number of listed groups that exist.
                            if (IsAdminGroup(g, properties.Context.BusinessUnitGuid))
                            {
                                // Assigning a group that carries an admin role requires the
                                // running user to hold a role with CanManageUsers.
                                Boolean hasSecurityManagementPermission = this.CurrentUserHasSecurityPermission(properties.Context.UserGuid);
                                // The permission is checked against the user running the action
                                // (Context.UserGuid), not the user being created.
                                if (!hasSecurityManagementPermission)
                                {
                                    properties.AddMessage(String.Format("Adding admin group '{0}' requires 'Manage Users' security permission. User will not be added to this group.", groupName), ERROR_MESSAGE_NAME);
                                    // As with unknown groups, the run is stopped before any data
                                    // is written, not just for this group.
                                    result.Result = ActionResultType.Fail;
                                }
                            }
                        }
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeUpdateExistingUser)
                    {
                        // This flag is marked Required in GetAvailableInputs. If it is absent,
                        // updateExistingUser keeps its false start value.
                        String strUpdateExistingUser = actionInput.OutputValue.Trim();
                        // Boolean.TryParse accepts "True" or "False" in any letter case. Values
                        // such as "yes" or "1" fail and mark the run Failed.
                        if (!Boolean.TryParse(strUpdateExistingUser, out updateExistingUser))
                        {
                            // A failed TryParse already leaves the out value false. Setting it
                            // again keeps the fallback explicit.
                            updateExistingUser = false;
                            properties.AddMessage(String.Format("Invalid value ({0}) for {1} input attribute. Should be 'True' or 'False'. Check action properties in Design.", strUpdateExistingUser, DESCRIPTION_INPUT_UPDATE_EXISTING_USER), ERROR_MESSAGE_NAME);
                            result.Result = ActionResultType.Fail;
                        }
                        else
                        {
                            // Logged only after a successful parse, so the message shows the
                            // parsed Boolean and not the raw text.
                            InfoMessage(properties, String.Format("Input attribute - update existing user:{0}", updateExistingUser));
                        }
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeResetPassword)
                    {
                        // A valid true asks for a fresh generated password even when the user is
                        // only being updated.
                        String strResetPassword = actionInput.OutputValue.Trim();
                        // Same parsing rule as the update flag. On failure, autoResetPassword ends
                        // up false and the run is marked Failed.
                        if (!Boolean.TryParse(strResetPassword, out autoResetPassword))
                        {
                            autoResetPassword = false;
                            properties.AddMessage(String.Format("Invalid value ({0}) for {1} input attribute. Should be 'True' or 'False'. Check action properties in Design.", strResetPassword, DESCRIPTION_INPUT_RESET_PASSWORD), ERROR_MESSAGE_NAME);
                            result.Result = ActionResultType.Fail;
                        }
                        else
                        {
                            // Logged after parsing, like the other Boolean inputs.
                            InfoMessage(properties, String.Format("Input attribute - reset password:{0}", autoResetPassword));
                        }
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeCustom)
                    {
                        // The value is logged before parsing, so a malformed line still appears in
                        // the info output before the run fails.
                        String custom = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - custom fields:{0}", custom));
                        // Only definitions for the User location of this business unit are valid
                        // targets.
                        customFieldDefs = CustomFieldController.GetCustomFields(CustomFieldLocation.User, properties.Context.BusinessUnitGuid);
                        // A line without '=' or a repeated name makes ParseCustomAttributes throw.
                        // That ends the whole run in the outer catch, unlike an unknown field
                        // name, which only records Fail and keeps checking.
                        customAttributes = ParseCustomAttributes(custom);
                        foreach (KeyValuePair<String, String> keyPair in customAttributes)
                        {
                            String fieldName = keyPair.Key;
                            // Field names match definition titles case-insensitively. The same
                            // lookup is repeated when the values are written.
                            if (customFieldDefs.FirstOrDefault(x => x.Title.EqualsIgnoreCase(fieldName)) == null)
                            {
                                properties.AddMessage(String.Format("'{0}' is not a recognised custom field for location User. Check custom field configuration in Manage.", fieldName), ERROR_MESSAGE_NAME);
                                result.Result = ActionResultType.Fail;
                            }
                        }
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeFirstName)
                    {
                        // First and last name feed the address book item, the derived full name
                        // and the username fallback in GenerateUniqueUsername.
                        firstName = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - first name:{0}", firstName));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeLastName)
                    {
                        lastName = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - last name:{0}", lastName));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeFaxNumber)
                    {
                        // Like most profile fields, the fax number is only stored. It has no
                        // validation here.
                        faxNumber = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - fax:{0}", faxNumber));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeFullName)
                    {
                        // An explicit full name stops the prefix/first/last composition below,
                        // even if those parts are also given.
                        fullName = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - full name:{0}", fullName));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeOrganisation)
                    {
                        // Stored as given. A supplied empty string still overwrites the stored
                        // value later, because only null is skipped.
                        organisation = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - organisation:{0}", organisation));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributePhoneNumber)
                    {
                        phoneNumber = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - phone:{0}", phoneNumber));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributePrefix)
                    {
                        // The prefix also takes part in the derived full name when no full name
                        // input is given.
                        prefix = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - prefix:{0}", prefix));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeTitle)
                    {
                        // This input is described as the job title. It is stored in the item's
                        // Title field.
                        title = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - title:{0}", title));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeStreetAddressLine1)
                    {
                        // The street and postal address fields follow the same pattern: trim, log,
                        // then write later only if not null.
                        streetAddressLine1 = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - street address - line 1:{0}", streetAddressLine1));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeStreetAddressLine2)
                    {
                        streetAddressLine2 = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - street address - line 2:{0}", streetAddressLine2));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeStreetAddressCountry)
                    {
                        streetAddressCountry = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - street address - country:{0}", streetAddressCountry));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeStreetAddressPostCode)
                    {
                        streetAddressPostCode = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - street address - post code:{0}", streetAddressPostCode));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeStreetAddressState)
                    {
                        streetAddressState = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - street address - state:{0}", streetAddressState));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeStreetAddressSuburb)
                    {
                        streetAddressSuburb = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - street address - suburb:{0}", streetAddressSuburb));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributePostalAddressLine1)
                    {
                        // The postal address fields are written to ab.PostalAddress, which is
                        // created if missing before assignment.
                        postalAddressLine1 = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - postal address - line 1:{0}", postalAddressLine1));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributePostalAddressLine2)
                    {
                        postalAddressLine2 = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - postal address - line 2:{0}", postalAddressLine2));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributePostalAddressCountry)
                    {
                        postalAddressCountry = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - postal address - country:{0}", postalAddressCountry));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributePostalAddressPostCode)
                    {
                        postalAddressPostCode = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - postal address - post code:{0}", postalAddressPostCode));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributePostalAddressState)
                    {
                        postalAddressState = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - postal address - state:{0}", postalAddressState));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributePostalAddressSuburb)
                    {
                        postalAddressSuburb = actionInput.OutputValue.Trim();
                        InfoMessage(properties, String.Format("Input attribute - postal address - suburb:{0}", postalAddressSuburb));
                    }
                    else if (actionInput.ElementTypeId == m_ActionAttributeResetPasswordOnNextLogin)
                    {
                        // Parsing uses the same Boolean rules as the other flag inputs.
                        String strResetPasswordOnNextLogin = actionInput.OutputValue.Trim();
                        // A value is stored only after a successful parse. An absent or invalid
                        // input leaves resetPasswordOnNextLogin null, and ChangePassword is then
                        // not touched.
                        bool resetPasswordOnNextLoginValue = true;
                        // The local starts at true, but TryParse overwrites it in either outcome,
                        // so that start value is never stored.
                        if (!Boolean.TryParse(strResetPasswordOnNextLogin, out resetPasswordOnNextLoginValue))
                        {
                            properties.AddMessage(String.Format("Invalid value ({0}) for {1} input attribute. Should be 'True' or 'False'. Check action properties in Design.", strResetPasswordOnNextLogin, DESCRIPTION_RESET_PASSWORD_NEXT_LOGIN), ERROR_MESSAGE_NAME);
                            result.Result = ActionResultType.Fail;
                        }
                        else
                        {
                            InfoMessage(properties, String.Format("Input attribute - reset password on next login:{0}", resetPasswordOnNextLoginValue));
                            // Only this assignment gives the nullable a value, which later makes
                            // ChangePassword get written.
                            resetPasswordOnNextLogin = resetPasswordOnNextLoginValue;
                        }
                    }
                }

                // Without an explicit full name, one is built from the prefix, first name and last
                // name. Missing parts become empty strings, so Trim removes the outer spaces. For
                // example, null, "Jane", "Smith" gives "Jane Smith". If all three are null the
                // result is an empty string, not null, so FullName is still overwritten.
                if (String.IsNullOrEmpty(fullName))
                {
                    // Only the outer spaces are removed. For example, prefix "Dr", a null first
                    // name and "Smith" give "Dr  Smith", with two spaces in the middle.
                    fullName = (prefix + " " + firstName + " " + lastName).Trim();
                }

                // A username made only of whitespace trims to "" and fails here, just like an
                // absent username input.
                if (String.IsNullOrEmpty(strUsername))
                {
                    properties.AddMessage(String.Format("Mandatory attribute {0} not specified. Check action properties in Design.", DESCRIPTION_INPUT_USERNAME), ERROR_MESSAGE_NAME);
                    // Recorded alongside any earlier errors, so the user sees every problem from
                    // one run.
                    result.Result = ActionResultType.Fail;
                }

                // Every check above only records Failed, so this single test decides whether any
                // data is written.
                if (result.Result != ActionResultType.Fail)
                {
                    // The returned URL is used only as a test of whether it is empty.
                    string produceUrl = GlobalOptionsController.GetProduceUrl(properties.Context.BusinessUnitGuid, false, false);
                    Guid businessUnitGuidContainment = Guid.Empty;
                    // The username lookup is scoped to this business unit only when a produce URL
                    // is configured. Otherwise Guid.Empty is passed to FindUserByUsername.
                    if (!string.IsNullOrEmpty(produceUrl))
                    {
                        businessUnitGuidContainment = properties.Context.BusinessUnitGuid;
                    }
                    // With Guid.Empty as the scope, the match may be a user from another business
                    // unit. The update branch below checks for that.
                    var existingUser = UserController.FindUserByUsername(businessUnitGuidContainment, strUsername);
                    Boolean existingUserFound = existingUser != null;

                    // A blank data object that is either loaded with the existing user or filled
                    // and saved by CreateUser. Both paths end with it describing a stored user.
                    Cybevex.DataObjects.User user = new Cybevex.DataObjects.User(string.Empty, string.Empty);
                    if (updateExistingUser)
                    {
                        // An update happens only when the username exists and belongs to the
                        // current business unit. A match in another business unit counts as not
                        // found.
                        existingUserUpdated = existingUserFound && existingUser.BusinessUnitGuid == properties.Context.BusinessUnitGuid;
                        if (existingUserUpdated)
                        {
                            InfoMessage(properties, String.Format("Updating existing user: {0}", strUsername));
                            // Loads the full user by numeric id, so later assignments change the
                            // stored record when user.Update runs.
                            user.Load(existingUser.UserId, Cybevex.DataObjects.DataMemberBase.IDTypeEnum.typeUserID);
                        }
                        else
                        {
                            // This sets Fail, so the block below skips every write and the run
                            // ends with no outputs.
                            properties.AddMessage(String.Format("No existing user found - username:{0}", strUsername), ERROR_MESSAGE_NAME);
                            result.Result = ActionResultType.Fail;
                        }
                    }
                    else
                    {
                        // In create mode, a taken username is replaced with a generated one
                        // instead of failing the run.
                        if (existingUserFound)
                        {
                            InfoMessage(properties, String.Format("Requested username exists. Generating a unique username using other user fields"));
                            // The replacement name is what CreateUser saves. The outputs report
                            // user.Username, so callers see the generated name.
                            strUsername = GenerateUniqueUsername(businessUnitGuidContainment, strUsername, email, firstName, lastName);
                        }

                        // CreateUser saves the user immediately, so user.ID and UserGuid are real
                        // from here on. It throws on a licence limit or a failed save, which lands
                        // in the outer catch.
                        this.CreateUser(user, strUsername, strGroups, properties, out autoCreatedPassword);
                        // If a later step throws, these early outputs stay on the result next to
                        // the Failed status.
                        result.Outputs = CreateOutputs(false, strUsername, user.ID, user.UserGuid, password);
                    }

                    // In create mode this is still not Fail, because CreateUser throws rather than
                    // recording Fail. In update mode it is false when no user was found.
                    if (result.Result != ActionResultType.Fail)
                    {
                        // Password precedence: an explicit input first, then a fresh password when
                        // reset is requested, then the one generated at creation. An updated user
                        // with neither input keeps its stored password, and the output password
                        // stays empty.
                        if (password != null)
                        {
                            // The explicit password is assigned and saved by the second
                            // user.Update. It is also reported as the output password.
                            user.Password = password;
                        }
                        else if (autoResetPassword)
                        {
                            // In create mode this replaces the password CreateUser already saved.
                            // The second Update stores the new one.
                            password = this.GeneratePassword(properties);
                            user.Password = password;
                        }
                        else if (autoCreatedPassword != null)
                        {
                            // No assignment to user.Password is needed, because CreateUser already
                            // saved this password. It is only copied for the output.
                            password = autoCreatedPassword;
                        }

                        // Group names were already validated during input parsing. groupDefs is
                        // non-null here whenever groups is non-empty, because both are set in the
                        // same branch.
                        if (groups.Count() > 0)
                        {
                            // do group addition
                            InfoMessage(properties, String.Format("Adding user {0} to groups: {1}", user.Username, String.Join(", ", groups)));
                            // Every listed name was already confirmed during parsing, because any
                            // miss would have set Fail and skipped this block.
                            foreach (String groupName in groups)
                            {
                                // The lookup is repeated against the groupDefs loaded during
                                // parsing, still matching case-insensitively.
                                Group g = groupDefs.FirstOrDefault(x => x.Name.EqualsIgnoreCase(groupName));
                                if (g != null)
                                {
                                    try
                                    {
                                        // A failure to subscribe one group is recorded and the
                                        // loop moves on, so the remaining groups are still
                                        // attempted.
                                        user.SubscribeUserGroup(g.GroupId, false);
                                    }
                                    catch (Exception)
                                    {
                                        // The exception detail is dropped. Only the group name and
                                        // a generic hint are reported.
                                        properties.AddMessage(String.Format("Unable to add user to group '{0}'. Check groups and licencing in Manage.", groupName), ERROR_MESSAGE_NAME);
                                        result.Result = ActionResultType.Fail;
                                    }
                                    // Skips the not-found message below once the group has been
                                    // handled, whether or not the subscription succeeded.
                                    continue;
                                }
                                properties.AddMessage(String.Format("No groups with name '{0}'. User will not be added to this group. Check groups in Manage.", groupName), ERROR_MESSAGE_NAME);
                                result.Result = ActionResultType.Fail;
                            }
                        }

                        // Loaded by the user's id. In create mode this is the id that CreateUser's
                        // first save produced.
                        AddressBookItem ab = AddressController.GetUserAddress(user.ID);
                        // Either address may be missing on the stored item. It is created here so
                        // that the per-field assignments below cannot hit a null.
                        if (ab.StreetAddress == null)
                        {
                            ab.StreetAddress = new Address();
                        }
                        if (ab.PostalAddress == null)
                        {
                            ab.PostalAddress = new Address();
                        }
                        // Each profile field is written only when its input was supplied. Null
                        // means absent, while a supplied empty string clears the stored value.
                        if (email != null)
                        {
                            ab.EmailAddress = email;
                        }
                        if (firstName != null)
                        {
                            ab.FirstName = firstName;
                        }
                        if (lastName != null)
                        {
                            ab.LastName = lastName;
                        }
                        if (faxNumber != null)
                        {
                            ab.FaxNumber = faxNumber;
                        }
                        if (fullName != null)
                        {
                            ab.FullName = fullName;
                        }
                        if (organisation != null)
                        {
                            ab.Organisation = organisation;
                        }
                        if (phoneNumber != null)
                        {
                            ab.PhoneNumber = phoneNumber;
                        }
                        if (prefix != null)
                        {
                            ab.Prefix = prefix;
                        }
                        if (title != null)
                        {
                            ab.Title = title;
                        }
                        // Street address parts go to ab.StreetAddress, which the step above
                        // guarantees is not null.
                        if (streetAddressLine1 != null)
                        {
                            ab.StreetAddress.Address1 = streetAddressLine1;
                        }
                        if (streetAddressLine2 != null)
                        {
                            ab.StreetAddress.Address2 = streetAddressLine2;
                        }
                        if (streetAddressCountry != null)
                        {
                            ab.StreetAddress.Country = streetAddressCountry;
                        }
                        if (streetAddressPostCode != null)
                        {
                            ab.StreetAddress.Postcode = streetAddressPostCode;
                        }
                        if (streetAddressState != null)
                        {
                            ab.StreetAddress.State = streetAddressState;
                        }
                        if (streetAddressSuburb != null)
                        {
                            ab.StreetAddress.Suburb = streetAddressSuburb;
                        }
                        // Postal address parts mirror the street address handling on
                        // ab.PostalAddress.
                        if (postalAddressLine1 != null)
                        {
                            ab.PostalAddress.Address1 = postalAddressLine1;
                        }
                        if (postalAddressLine2 != null)
                        {
                            ab.PostalAddress.Address2 = postalAddressLine2;
                        }
                        if (postalAddressCountry != null)
                        {
                            ab.PostalAddress.Country = postalAddressCountry;
                        }
                        if (postalAddressPostCode != null)
                        {
                            ab.PostalAddress.Postcode = postalAddressPostCode;
                        }
                        if (postalAddressState != null)
                        {
                            ab.PostalAddress.State = postalAddressState;
                        }
                        if (postalAddressSuburb != null)
                        {
                            ab.PostalAddress.Suburb = postalAddressSuburb;
                        }

                        // In create mode, CreateUser already set ChangePassword to true. A parsed
                        // false here clears it before the second save.
                        if (resetPasswordOnNextLogin != null)
                        {
                            user.ChangePassword = resetPasswordOnNextLogin.Value;
                        }

                        // customFieldDefs is non-null whenever customAttributes has entries,
                        // because both are set in the same input branch.
                        if (customAttributes.Any())
                        {
                            // The collection is created if missing, so that both the lookup and
                            // the Add below have a list to work on.
                            if (ab.CustomFields == null)
                            {
                                ab.CustomFields = new AddressCustomFieldCollection();
                            }
                            foreach (KeyValuePair<String, String> keyPair in customAttributes)
                            {
                                String fieldName = keyPair.Key;
                                String value = keyPair.Value;
                                InfoMessage(properties, string.Format("Setting custom field {0} to {1}", fieldName, value));
                                // Names that passed parsing matched a definition, so this lookup
                                // is expected to succeed with the same case-insensitive rule.
                                var customFieldDefn = customFieldDefs.FirstOrDefault(x => x.Title.EqualsIgnoreCase(fieldName));
                                if (customFieldDefn != null)
                                {
                                    // A field already present on the item is matched by definition
                                    // id and has its value replaced instead of being duplicated.
                                    var addrCustomField = ab.CustomFields.FirstOrDefault(x => x.CustomFieldId == customFieldDefn.Id);
                                    if (addrCustomField == null)
                                    {
                                        InfoMessage(properties, "Creating new custom field record.");
                                        // The new record takes its AddressId from the loaded item
                                        // and its ValidationType from the definition, cast to int.
                                        addrCustomField = new AddressCustomField
                                        {
                                            CustomFieldId = customFieldDefn.Id,
                                            AddressId = ab.AddressId,
                                            Value = value,
                                            ValidationType = (int)customFieldDefn.ValidationType,
                                            AddressCustomFieldId = -customFieldDefn.Id
                                        };
                                        ab.CustomFields.Add(addrCustomField);
                                    }
                                    else
                                    {
                                        InfoMessage(properties, "Existing custom field record in address book item - Updating value.");
                                        // Only Value changes. The record keeps its existing id and
                                        // validation type.
                                        addrCustomField.Value = value;
                                    }
                                    // Each custom field record is saved on its own, before the
                                    // address book item is saved.
                                    AddressCustomFieldController.Update(addrCustomField);
                                }
                                else
                                {
                                    properties.AddMessage(String.Format("'{0}' is not a recognised custom field for location User. Check custom field configuration in Manage.", fieldName), ERROR_MESSAGE_NAME);
                                    result.Result = ActionResultType.Fail;
                                }
                            }
                        }

                        // The address is saved before the user so that user.AddressId takes the
                        // address's id, and the second user.Update stores the profile, password
                        // and flags set above.
                        AddressController.Update(ab);
                        // Links the user to the saved address id before the final save.
                        user.AddressId = ab.AddressId;
                        Boolean licenceLimitReached = false;
                        // The licence flag from this second save is not examined. Only
                        // CreateUser's first save checks it.
                        user.Update(ref licenceLimitReached);
                        result.Result = ActionResultType.Success;
                        // The outputs are rebuilt with the final username, the update flag and the
                        // resolved password, replacing those set after creation.
                        result.Outputs = CreateOutputs(existingUserUpdated, user.Username, user.ID, user.UserGuid, password);
                        InfoMessage(properties, String.Format("End {0} Action", ACTION_DESCRIPTION));
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the exception's message text reaches the user, recorded under the shared
                // error name.
                properties.AddMessage(ex.Message, ERROR_MESSAGE_NAME);
                result.Result = ActionResultType.Fail;
            }

            // All work happens synchronously, so the returned task is already completed when the
            // caller gets it.
            return Task.FromResult(result);
        }

        /// <summary>
        /// Tries the email as the username first if it is free. Otherwise it uses first name plus
        /// last name, adding 1, 2, 3 and so on until the name is free. For example, "JaneSmith"
        /// becomes "JaneSmith1", then "JaneSmith2". It throws when the email is unusable and both
        /// names are empty.
        /// </summary>
        private String GenerateUniqueUsername(Guid businessUnitGuidContainment, String username, String email, String firstname, String lastname)
        {
            // Holds the chosen name. Both branches either assign it or throw.
            String uniqueUsername = "";
            // The email is tried only when it is non-empty and is not itself already a username in
            // the same lookup scope.
            if (!String.IsNullOrEmpty(email) && UserController.FindUserByUsername(businessUnitGuidContainment, email) == null)
            {
                uniqueUsername = email;
            }
            else
            {
                // Null halves concatenate as empty, so this is true only when both names are null
                // or empty.
                if (String.IsNullOrEmpty(firstname + lastname))
                {
                    // This exception reaches RunAsync's outer catch, so the run ends as Failed
                    // with this message.
                    throw new System.ApplicationException("Unable to generate unique username");
                }
                else
                {
                    // Counts suffixes. The first candidate is the bare first-plus-last-name, with
                    // no number.
                    int recursiveCount = 0;
                    String usernameBase = firstname + lastname;
                    string usernameCheck = usernameBase;
                    // Each candidate is checked with the same scope guid as the original lookup,
                    // so uniqueness is judged in the same scope.
                    while (UserController.FindUserByUsername(businessUnitGuidContainment, usernameCheck) != null)
                    {
                        recursiveCount++;
                        usernameCheck = usernameBase + recursiveCount.ToString();
                    }
                    uniqueUsername = usernameCheck;
                }
            }

            return uniqueUsername;
        }

        /// <summary>
        /// The password output is never null. A missing password becomes an empty string.
        /// </summary>
        private System.Collections.Generic.List<ActionOutput> CreateOutputs(Boolean userExistsInBu, String username, Int32 userId, Guid userGuid, String password)
        {
            // The five values are a Boolean, an int, a Guid and two strings, each paired with its
            // output Guid and display name.
            return new System.Collections.Generic.List<ActionOutput>
            {
                new ActionOutput { ID = m_ActionOutputUserExists, Name = DESCRIPTION_OUTPUT_USER_EXISTS, Value = userExistsInBu},
                new ActionOutput { ID = m_ActionOutputUserId, Name = DESCRIPTION_OUTPUT_USERID, Value = userId },
                new ActionOutput { ID = m_ActionOutputUserGuid, Name = DESCRIPTION_OUTPUT_USERGUID, Value = userGuid },
                new ActionOutput { ID = m_ActionOutputUsername, Name = DESCRIPTION_OUTPUT_USERNAME, Value = username },
                new ActionOutput { ID = m_ActionOutputPassword, Name = DESCRIPTION_OUTPUT_PASSWORD, Value = string.IsNullOrEmpty(password) ? string.Empty : password }
            };
        }

        /// <summary>
        /// Messages go to the wizard only in info mode. Error messages use properties.AddMessage
        /// and always appear.
        /// </summary>
        private void InfoMessage(ActionProperties properties, String message)
        {
            // RunAsync sets m_InfoMode before its first call here, so every message in a run
            // follows that run's info input.
            if (m_InfoMode)
            {
                // Sent to the wizard at Info severity, unlike errors, which go through
                // properties.AddMessage under ERROR_MESSAGE_NAME.
                properties.Context.Wizard.AddMessage(new Message
                {
                    Description = message,
                    Severity = MessageLevel.Info
                });
            }
        }

        /// <summary>
        /// One group per line. Blank lines are dropped and names are trimmed. A duplicate name
        /// stays in the list.
        /// </summary>
        private static String[] ParseGroups(String groupsStr)
        {
            // Lines are split first and trimmed afterwards. Matching against group names happens
            // later, in RunAsync.
            return ParseMultiline(groupsStr).Select(line => line.Trim()).ToArray();
        }

        /// <summary>
        /// Each line must be name=value, and the split is at the first '=', so the value may itself
        /// contain '='. "a=" gives an empty value. A line without '=' throws, and a repeated name
        /// throws from Dictionary.Add.
        /// </summary>
        private static Dictionary<String, String> ParseCustomAttributes(String customAttributes)
        {
            // Keys use the dictionary's default comparer, so "Dept" and "dept" are stored as two
            // separate entries.
            Dictionary<String, String> result = new Dictionary<String, String>();
            foreach (String line in ParseMultiline(customAttributes))
            {
                // Only the first '=' splits the line. For example, "Code = a=b" gives the name
                // "Code" and the value "a=b".
                int eqIdx = line.IndexOf('=');
                if (eqIdx == -1)
                    throw new ApplicationException(String.Format("Line '{0}' in the '{1}' attribute is not of the form 'name=value'", line, DESCRIPTION_INPUT_CUSTOM));
                // The name is trimmed, so "Dept" and " Dept " collide and the second one throws in
                // Add.
                String attrName = line.Substring(0, eqIdx).Trim();
                String attrValue = String.Empty;
                if (line.Length > eqIdx + 1)
                    attrValue = line.Substring(eqIdx + 1).Trim();
                // Entries keep the order of the lines. RunAsync checks and writes them in that
                // order.
                result.Add(attrName, attrValue);
            }
            return result;
        }

        /// <summary>
        /// Splits on both CR and LF and drops empty entries, so Windows, Unix and blank lines all
        /// give the same list.
        /// </summary>
        private static String[] ParseMultiline(String customAttributes)
        {
            // Both characters split, so "a\r\nb" first yields an empty entry between CR and LF,
            // which RemoveEmptyEntries then drops.
            char[] delimiters = new char[] { '\r', '\n' };
            // Callers pass an already trimmed input value. For example, "a\r\n\r\nb" gives exactly
            // two entries, "a" and "b".
            return customAttributes.Split(delimiters, StringSplitOptions.RemoveEmptyEntries);
        }

        /// <summary>
        /// Saves a new user with a generated password and a forced password change at next login.
        /// It passes the generated password back so the caller can report it. ID is reset to 0 so
        /// that Update creates a record; still being 0 afterwards means the save failed.
        /// </summary>
        private void CreateUser(Cybevex.DataObjects.User newUser, String username, String groups, ActionProperties properties, out string autoCreatedPassword)
        {
            // Update sets this flag through ref when the licence count does not allow another
            // user.
            Boolean licenceLimitReached = false;
            newUser.ID = 0;
            newUser.Username = username;
            // The new user always belongs to the running context's business unit.
            newUser.BusinessUnitGuid = properties.Context.BusinessUnitGuid;
            InfoMessage(properties, string.Format("Using BusinessUnitGuid:{0}", newUser.BusinessUnitGuid));
            // The password is generated before the save, so an invalid password setting throws
            // before any record exists.
            autoCreatedPassword = this.GeneratePassword(properties);
            newUser.Password = autoCreatedPassword;
            // Forcing a change at first login can be undone only by a parsed false on the
            // reset-on-next-login input.
            newUser.ChangePassword = true;
            // This first save creates the record. RunAsync's later Update saves the profile
            // changes to the same record.
            newUser.Update(ref licenceLimitReached);

            if (licenceLimitReached)
            {
                // Checked before the id test, so a licence refusal gets its own message.
                throw new ApplicationException(String.Format("License limit exceeded. Unable to create user '{0}'.", username));
            }

            if (newUser.ID == 0)
            {
                throw new ApplicationException(String.Format("Failed to create user '{0}'.", username));
            }
        }

        /// <summary>
        /// Reads both settings on every call, so an invalid setting throws only when a password is
        /// actually generated.
        /// </summary>
        private String GeneratePassword(ActionProperties properties)
        {
            // The length is read and checked first, so an invalid length is reported even when the
            // minimum setting is also invalid.
            int length = GetPasswordLengthSetting(properties);
            int minNumNonAlphaChars = GetMinNumNonAlphanumCharsSetting(properties);
            InfoMessage(properties, String.Format("Creating a {0} char password with a minimum of {1} non alphanumeric chars", length, minNumNonAlphaChars));
            // With the defaults this asks for a 6-character password with no required punctuation.
            return UserAction.GeneratePassword(length, minNumNonAlphaChars);
        }

        /// <summary>
        /// An empty setting keeps the default. Any non-empty value must parse and lie in the
        /// allowed range, or the run fails with a message pointing to Connector Settings.
        /// </summary>
        private int GetMinNumNonAlphanumCharsSetting(ActionProperties properties)
        {
            // The default is returned unchanged when the setting is empty or absent.
            int setting = DEFAULT_NUM_NON_ALPHANUM_CHARS;
            // An empty string is passed as the default, so a setting that has never been stored
            // reads as empty and keeps DEFAULT_NUM_NON_ALPHANUM_CHARS.
            String settingStr = properties.GetGlobalSettingsValue<string>(properties.Context.BusinessUnitGuid, m_SettingsElementMinNumNonAlphaNumericChars, "");
            if (!String.IsNullOrEmpty(settingStr))
            {
                // A failed parse sets setting to 0, but the throw below fires anyway, so that 0 is
                // never returned. For example, "abc" throws and "-1" throws for being below the
                // minimum.
                bool isInt = Int32.TryParse(settingStr, out setting);
                if (!isInt || setting < NUM_NON_ALPHANUM_CHARS_MIN || setting > NUM_NON_ALPHANUM_CHARS_MAX)
                {
                    throw new ApplicationException(String.Format("Invalid value ({0}) for {1} setting. Should be a number from {2} to {3}. Check Connector Settings in Manage.", settingStr, DESCRIPTION_SETTING_MIN_NUM_NON_ALPHANUM_CHARS, NUM_NON_ALPHANUM_CHARS_MIN, NUM_NON_ALPHANUM_CHARS_MAX));
                }
            }
            return setting;
        }

        /// <summary>
        /// Same rules as the non-alphanumeric setting, within
        /// PASSWORD_LENGTH_MIN..PASSWORD_LENGTH_MAX. For example, "3" throws, while "" gives the
        /// default of 6.
        /// </summary>
        private int GetPasswordLengthSetting(ActionProperties properties)
        {
            // The default of 6 must itself lie within 4..128, because it bypasses the range check.
            int setting = DEFAULT_PASSWORD_LENGTH;
            String settingStr = properties.GetGlobalSettingsValue<string>(properties.Context.BusinessUnitGuid, m_SettingsElementPasswordLength, "");
            if (!String.IsNullOrEmpty(settingStr))
            {
                // For example, "200" parses but exceeds 128, and "12" is returned as 12.
                bool isInt = Int32.TryParse(settingStr, out setting);
                if (!isInt || setting < PASSWORD_LENGTH_MIN || setting > PASSWORD_LENGTH_MAX)
                {
                    throw new ApplicationException(String.Format("Invalid value ({0}) for {1} setting. Should be a number from {2} to {3}. Check Connector Settings in Manage.", settingStr, DESCRIPTION_SETTING_PASSWORD_LENGTH, PASSWORD_LENGTH_MIN, PASSWORD_LENGTH_MAX));
                }
            }
            return setting;
        }

        /// <summary>
        /// The first matching input decides the mode. An unparsable value reports an error and
        /// leaves info mode off.
        /// </summary>
        private Boolean GetInfoModeSetting(ActionProperties properties)
        {
            // could be done in AddMessage, but involves static properties and checking per message, instead of checking once per run
            Boolean infoMode = false;
            // Scans all action inputs on each run, before RunAsync's main loop starts.
            foreach (RoutingOption actionInput in properties.ActionInputs)
            {
                if (actionInput.ElementTypeId == m_ActionAttributeInfo)
                {
                    // On a failed parse, the out value is false, so info mode stays off for the
                    // run.
                    if (!Boolean.TryParse(actionInput.OutputValue, out infoMode))
                    {
                        // This error message is recorded even though info mode is off, because it
                        // does not use InfoMessage.
                        properties.AddMessage(String.Format("Invalid value ({0}) for {1} setting. Should be 'True' or 'False'. Check Connector Settings in Manage.", actionInput.OutputValue, DESCRIPTION_INPUT_INFO), ERROR_MESSAGE_NAME);
                    }
                    return infoMode;
                }
            }
            return infoMode;
        }

        /// <summary>
        /// Exactly 25 characters, indexed by num - 62 for num in 62..86. The modulus 87 in
        /// GeneratePassword depends on this length.
        /// </summary>
        private static char[] m_Punctuations = "!@#$%^&*()_-+=[{]};:>|./?".ToCharArray();

        /// <summary>
        /// Draws each character independently from one 87-symbol alphabet, then tops up punctuation
        /// to the required minimum. It does not call the instance overload of the same name.
        /// </summary>
        private static string GeneratePassword(int length, int numberOfNonAlphanumericCharacters)
        {
            // Length may go up to PASSWORD_LENGTH_MAX but not below 1, and the non-alphanumeric
            // count must lie in 0..length. Because of that second rule, the top-up loop below
            // always has enough letters or digits left to replace.
            if (length < 1 || length > PASSWORD_LENGTH_MAX) throw new ArgumentException("Password length incorrect", "length");
            if (numberOfNonAlphanumericCharacters > length || numberOfNonAlphanumericCharacters < 0) throw new ArgumentException("Minimum required non-alphanumeric characters incorrect", "numberOfNonAlphanumericCharacters");

            // One random byte is drawn per output character.
            var data = new byte[length];
            var chArray = new char[length];
            var charCount = 0;
            // The provider is disposed when the block ends. The top-up below opens its own
            // instance.
            using (var rNGCryptoServiceProvider = new RNGCryptoServiceProvider())
            {
                rNGCryptoServiceProvider.GetBytes(data);
                for (var index = 0; index < length; ++index)
                {
                    // The alphabet is 87 characters: 10 digits, 26 upper-case letters, 26
                    // lower-case letters and the 25 punctuation marks in m_Punctuations. num
                    // selects one of them. For example, byte 200 gives 200 % 87 = 26, so 65 + 26 -
                    // 10 = 'Q'; byte 70 gives 70 - 62 = 8, the ninth punctuation mark.
                    var num = data[index] % 87;
                    if (num < 10)
                    {
                        // ASCII 48 is '0', so num 0..9 gives the digits.
                        chArray[index] = (char)(48 + num);
                    }
                    else if (num < 36)
                    {
                        // ASCII 65 is 'A', so num 10..35 gives 'A'..'Z'.
                        chArray[index] = (char)(65 + num - 10);
                    }
                    else if (num < 62)
                    {
                        // ASCII 97 is 'a', so num 36..61 gives 'a'..'z'.
                        chArray[index] = (char)(97 + num - 36);
                    }
                    else
                    {
                        // Every punctuation mark drawn by chance counts towards the minimum, so
                        // the top-up below only adds the shortfall.
                        chArray[index] = UserAction.m_Punctuations[num - 62];
                        ++charCount;
                    }
                }
            }
            // This guarantees the configured minimum by overwriting random letters or digits with
            // punctuation. Existing punctuation is never overwritten, so the count only grows. For
            // example, length 8, minimum 3 and 1 drawn by chance gives two replacements.
            if (charCount < numberOfNonAlphanumericCharacters)
            {
                // Four bytes, the size that Next reads as one UInt32 per draw.
                var rd = new byte[4];
                using (var rNGCryptoServiceProvider = new RNGCryptoServiceProvider())
                {
                    for (int nonAlphaNumericCharacters = 0;
                        nonAlphaNumericCharacters < numberOfNonAlphanumericCharacters - charCount;
                        ++nonAlphaNumericCharacters)
                    {
                        int index;
                        do
                        {
                            // Picks random positions until it hits a letter or digit, so
                            // punctuation placed earlier is never replaced.
                            index = UserAction.Next(rNGCryptoServiceProvider, rd, 0, length);
                        } while (!char.IsLetterOrDigit(chArray[index]));
                        // The replacement mark is chosen uniformly from all 25 marks through Next.
                        chArray[index] = UserAction.m_Punctuations[UserAction.Next(rNGCryptoServiceProvider, rd, 0, UserAction.m_Punctuations.Length)];
                    }
                }
            }
            // The final string always has exactly length characters, with at least the requested
            // number of punctuation marks.
            return new string(chArray);
        }

        /// <summary>
        /// Returns a uniform integer in [minValue, maxValue) from the crypto RNG. buf must hold at
        /// least 4 bytes, because each draw reads one UInt32 from it. An empty range returns
        /// minValue, and a reversed range throws.
        /// </summary>
        private static int Next(RNGCryptoServiceProvider rng, byte[] buf, int minValue, int maxValue)
        {
            if (minValue > maxValue) throw new ArgumentOutOfRangeException("minValue");
            if (minValue == maxValue) return minValue;
            // The size of the half-open range. For 0 and 25 it is 25.
            var num = maxValue - minValue;
            uint num1;
            // 2^32 is the number of distinct UInt32 values. num4 is how many of them are left over
            // after dividing evenly by the range size.
            var num2 = 4294967296L;
            // For a range of 25, 2^32 % 25 = 21, so draws of 4294967275 or more are rejected and
            // redrawn. A range of 8 divides 2^32 exactly and rejects nothing.
            var num4 = num2 % num;
            do
            {
                // Refills the whole buffer, but only its first four bytes are converted.
                rng.GetBytes(buf);
                num1 = BitConverter.ToUInt32(buf, 0);
            } while (num1 >= num2 - num4);

            // The accepted draws cover whole multiples of num, so each remainder is equally
            // likely. Adding minValue shifts the result into range.
            return (int)(minValue + num1 % num);
        }

        /// <summary>
        /// A group counts as admin when any of its roles matches a role in the business unit whose
        /// IsAdmin is set. The inner loop stops at the first guid match.
        /// </summary>
        private bool IsAdminGroup(Group group, Guid businessUnitGuid)
        {
            // Every role of the business unit is loaded on each call to compare against the
            // group's roles.
            var allRoles = new Cybevex.DataObjects.Roles(String.Empty, String.Empty);
            allRoles.Load(businessUnitGuid, String.Empty, false);
            // group.Roles must already be populated, which is why RunAsync reloads the group by
            // guid first.
            foreach (var role in group.Roles)
            {
                foreach (DataObjects.Role allRole in allRoles)
                {
                    if (role.RoleGuid == allRole.RoleGuid)
                    {
                        if (allRole.IsAdmin)
                        {
                            return true;
                        }
                        // A matching role that is not admin ends the inner search. The loop then
                        // moves to the group's next role.
                        break;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// True when any role of the given user has CanManageUsers.
        /// </summary>
        private Boolean CurrentUserHasSecurityPermission(Guid userGuid)
        {
            // The guid is converted to a numeric id because Load is called with the user id type.
            Cybevex.DataObjects.User userDataObject = new Cybevex.DataObjects.User(string.Empty, string.Empty);
            userDataObject.Load(UserController.GuidToId(userGuid), Cybevex.DataObjects.User.IDTypeEnum.typeUserID);
            // Stops at the first role with CanManageUsers. A user with no roles gets false.
            foreach (var r in userDataObject.Roles())
            {
                if (((DataObjects.Role)r).CanManageUsers)
                {
                    return true;
                }
            }
            return false;
        }

        #region Constants
        /// <summary>
        /// The setting Guids are shared by GetAvailableGlobalSettings and the two setting getters.
        /// A different value here makes the getters read a different setting.
        /// </summary>
        private Guid m_SettingsElementPasswordLength = new Guid("D743E22C-BABC-4244-9041-1F1CC3462755");
        private Guid m_SettingsElementMinNumNonAlphaNumericChars = new Guid("A7EE16A9-8C39-411E-BEBE-E7F2ED3AB15E");

        /// <summary>
        /// Read only by GetInfoModeSetting, apart from its declaration in GetAvailableInputs.
        /// </summary>
        private Guid m_ActionAttributeInfo = new Guid("89DC706C-6AB0-450E-9070-C56EBC1AE188");
        /// <summary>
        /// Each input Guid appears both in GetAvailableInputs and in a branch of RunAsync's input
        /// loop.
        /// </summary>
        private Guid m_ActionAttributeUpdateExistingUser = new Guid("09DE6B7F-B5BB-4083-862A-F0F228A8471E");
        private Guid m_ActionAttributeUsername = new Guid("2F672BCF-E453-4B28-A9ED-9DA8089EA916");
        private Guid m_ActionAttributeFirstName = new Guid("304C0073-A674-4D2C-A74B-F8DEB2B24799");
        private Guid m_ActionAttributeLastName = new Guid("63B78B6F-FD8F-4C21-8DF0-4A083F8E1079");
        private Guid m_ActionAttributeEmail = new Guid("B5DFF87B-3DEE-4B5D-9524-F56B5F9BC56C");
        private Guid m_ActionAttributeCustom = new Guid("BEAB7EC8-2E83-42E5-A2B7-1F59964518AE");
        private Guid m_ActionAttributePassword = new Guid("CA244606-5EB5-4173-944D-B051AB291310");
        private Guid m_ActionAttributeResetPassword = new Guid("72142D8B-A0E1-4C67-AD64-379D606890B3");
        private Guid m_ActionAttributeGroups = new Guid("9650AA68-ABB4-49F6-A82C-D4CE850091C8");
        private Guid m_ActionAttributeFaxNumber = new Guid("5D8FE27F-559A-4EFD-ADEC-A9A810C47B0E");
        /// <summary>
        /// Matched in RunAsync's input loop, where it suppresses the derived full name.
        /// </summary>
        private Guid m_ActionAttributeFullName = new Guid("7D64B0EA-A4BF-44A2-ADFA-F5C41B8570AC");
        private Guid m_ActionAttributeOrganisation = new Guid("E4787D0F-B923-4437-8B0A-4D49222B4C8B");
        private Guid m_ActionAttributePhoneNumber = new Guid("6D290F42-0F7F-427D-B528-31A01E020B29");
        private Guid m_ActionAttributePrefix = new Guid("DB33AEBC-4ADB-4321-8773-AD8D6E2F1E5E");
        private Guid m_ActionAttributeTitle = new Guid("E2D443C1-B10F-4AFF-BA3A-491799C600E1");

        private Guid m_ActionAttributeStreetAddressLine1 = new Guid("2951DDB4-839F-4A73-9543-6DFFA1DA8718");
        private Guid m_ActionAttributeStreetAddressLine2 = new Guid("B20FA2A1-F37E-49BD-A2DC-A7DD701AACD8");
        private Guid m_ActionAttributeStreetAddressCountry = new Guid("739E7E42-991A-40E5-B3E4-EA1CA881F2A0");
        private Guid m_ActionAttributeStreetAddressPostCode = new Guid("5C12BD05-6CB2-4BFD-B542-8C0EBAC89851");
        private Guid m_ActionAttributeStreetAddressState = new Guid("D2895B02-1E79-4643-B702-8F6BB68CA8B1");
        private Guid m_ActionAttributeStreetAddressSuburb = new Guid("92752061-1A18-4A7D-AE5C-0F4BC4F6267D");
        private Guid m_ActionAttributePostalAddressLine1 = new Guid("F7ECC2BD-C643-49D2-AC36-E4CFAFA4A7B4");
        private Guid m_ActionAttributePostalAddressLine2 = new Guid("C62716B3-6CCF-4EF7-9636-47511375882C");
        private Guid m_ActionAttributePostalAddressCountry = new Guid("7ED2E715-B00A-42AF-A2DA-F18F02158012");
        private Guid m_ActionAttributePostalAddressPostCode = new Guid("36A4D77E-A62A-405E-AE72-0D71E97C0559");
        private Guid m_ActionAttributePostalAddressState = new Guid("EDBC4A80-3120-4A9D-B7E3-345715DA15B8");
        private Guid m_ActionAttributePostalAddressSuburb = new Guid("71804B3E-AC90-4882-B18C-07855443E5E2");

        private Guid m_ActionAttributeResetPasswordOnNextLogin = new Guid("D9F4677B-5FE2-4AF8-9C03-5B68B85830C5");

        /// <summary>
        /// The output Guids pair the declarations in GetAvailableOutputs with the values written by
        /// CreateOutputs.
        /// </summary>
        private Guid m_ActionOutputUserId = new Guid("7B24745F-D8C7-474B-94A6-F68C32DB5693");
        private Guid m_ActionOutputUserGuid = new Guid("1426FAC6-EF85-4621-96F2-E056DF074FB7");
        private Guid m_ActionOutputUsername = new Guid("481E9C6D-F2B1-4BBE-A46C-19979B04DCC1");
        private Guid m_ActionOutputUserExists = new Guid("C5A41C06-27D6-46B8-89F4-C3FA1CBAB2C9");
        private Guid m_ActionOutputPassword = new Guid("8970EB64-4CE8-48C3-96BB-D7A8733A4635");

        /// <summary>
        /// Used in the Begin and End info messages of each run.
        /// </summary>
        private const String ACTION_DESCRIPTION = "Talrarix User";
        private const Boolean RUN_FOR_ALL_PROJECTS = false;
        /// <summary>
        /// Every error added through properties.AddMessage is filed under this name.
        /// </summary>
        private const string ERROR_MESSAGE_NAME = "User Action Error";

        private const string DESCRIPTION_SETTING_PASSWORD_LENGTH = "Password Length";
        private const string DESCRIPTION_SETTING_MIN_NUM_NON_ALPHANUM_CHARS = "Minimum Number of non Alphanumeric Characters";

        /// <summary>
        /// Shown as the info input's name and quoted in GetInfoModeSetting's error message.
        /// </summary>
        private const string DESCRIPTION_INPUT_INFO = "Display Info Messages in Manage";
        private const string DESCRIPTION_INPUT_UPDATE_EXISTING_USER = "Update Existing User";
        /// <summary>
        /// Also quoted in the mandatory-username error in RunAsync.
        /// </summary>
        private const string DESCRIPTION_INPUT_USERNAME = "Preferred Username";
        private const string DESCRIPTION_INPUT_FIRST_NAME = "First Name";
        private const string DESCRIPTION_INPUT_LAST_NAME = "Last Name";
        private const string DESCRIPTION_INPUT_EMAIL = "Email";
        private const string DESCRIPTION_INPUT_PASSWORD = "Password";
        private const string DESCRIPTION_INPUT_RESET_PASSWORD = "Reset Password";
        /// <summary>
        /// Quoted in ParseCustomAttributes' exception text for malformed lines.
        /// </summary>
        private const string DESCRIPTION_INPUT_CUSTOM = "Custom Fields (1 per line)";
        private const string DESCRIPTION_INPUT_GROUPS = "Groups (1 per line)";
        private const string DESCRIPTION_INPUT_FAX = "Fax Number";
        private const string DESCRIPTION_INPUT_FULL_NAME = "Full Name";
        private const string DESCRIPTION_INPUT_ORGANISATION = "Organisation";
        private const string DESCRIPTION_INPUT_PHONE = "Phone Number";
        private const string DESCRIPTION_INPUT_PREFIX = "Prefix";
        private const string DESCRIPTION_INPUT_TITLE = "Job Title";

        private const string DESCRIPTION_INPUT_STREET_ADDRESS_LINE_ONE = "Street Address - Address Line 1";
        private const string DESCRIPTION_INPUT_STREET_ADDRESS_LINE_TWO = "Street Address - Address Line 2";
        private const string DESCRIPTION_INPUT_STREET_ADDRESS_COUNTRY = "Street Address - Country";
        private const string DESCRIPTION_INPUT_STREET_ADDRESS_POST_CODE = "Street Address - Postal/Zip Code";
        private const string DESCRIPTION_INPUT_STREET_ADDRESS_STATE = "Street Address - State/Province/Region";
        private const string DESCRIPTION_INPUT_STREET_ADDRESS_SUBURB = "Street Address - Suburb/Town/Region";

        private const string DESCRIPTION_INPUT_POSTAL_ADDRESS_LINE_ONE = "Postal Address - Address Line 1";
        private const string DESCRIPTION_INPUT_POSTAL_ADDRESS_LINE_TWO = "Postal Address - Address Line 2";
        private const string DESCRIPTION_INPUT_POSTAL_ADDRESS_COUNTRY = "Postal Address - Country";
        private const string DESCRIPTION_INPUT_POSTAL_ADDRESS_POST_CODE = "Postal Address - Postal/Zip Code";
        private const string DESCRIPTION_INPUT_POSTAL_ADDRESS_STATE = "Postal Address - State/Province/Region";
        private const string DESCRIPTION_INPUT_POSTAL_ADDRESS_SUBURB = "Postal Address - Suburb/Town/Region";

        private const string DESCRIPTION_RESET_PASSWORD_NEXT_LOGIN = "Reset Password on Next Login";


        private const string DESCRIPTION_OUTPUT_USERID = "User ID";
        private const string DESCRIPTION_OUTPUT_USERNAME = "Username";
        private const string DESCRIPTION_OUTPUT_USERGUID = "User Guid";
        /// <summary>
        /// Labels the Boolean output that is true only after an existing user in this business unit
        /// was updated.
        /// </summary>
        private const string DESCRIPTION_OUTPUT_USER_EXISTS = "Existing User Updated";
        private const string DESCRIPTION_OUTPUT_PASSWORD = "Password";
        /// <summary>
        /// The password length default must stay within PASSWORD_LENGTH_MIN..PASSWORD_LENGTH_MAX.
        /// </summary>
        private const Int32 DEFAULT_PASSWORD_LENGTH = 6;
        /// <summary>
        /// Enforced only by GetPasswordLengthSetting. The static generator itself accepts lengths
        /// from 1.
        /// </summary>
        private const Int32 PASSWORD_LENGTH_MIN = 4;
        /// <summary>
        /// Enforced by both the setting getter and the static generator.
        /// </summary>
        private const Int32 PASSWORD_LENGTH_MAX = 128;
        /// <summary>
        /// With zero required, GeneratePassword skips the top-up and keeps only the punctuation
        /// drawn by chance.
        /// </summary>
        private const Int32 DEFAULT_NUM_NON_ALPHANUM_CHARS = 0;
        private const Int32 NUM_NON_ALPHANUM_CHARS_MIN = 0;
        /// <summary>
        /// A minimum above the configured length is rejected by GeneratePassword, not by the
        /// settings check.
        /// </summary>
        private const Int32 NUM_NON_ALPHANUM_CHARS_MAX = 128;
        #endregion
        /// <summary>
        /// Written at the start of each RunAsync and read by every InfoMessage call. Because it is
        /// an instance field, each run sees the value of the latest assignment.
        /// </summary>
        private Boolean m_InfoMode;

        /// <summary>
        /// Fixed identity for this connector's settings group, set at construction. The protected
        /// setter limits replacement to this class and its subclasses.
        /// </summary>
        public override GlobalSettingIdentity GlobalSettingIdentity { get; protected set; } = new GlobalSettingIdentity
        {
            Id = new Guid("09431285-EA8E-42AD-AF7C-7A51CBEA015A"),
            Name = "Talrarix User"
        };

        /// <summary>
        /// Fixed identity of the extension. UsesDocuments is Never, which matches the fact that the
        /// action reads only inputs and settings.
        /// </summary>
        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("085D87A5-14F1-4F78-BC79-54D06B924F8D"),
            Name = "Talrarix User",
            UsesDocuments = DocumentUsage.Never
        };
    }
}

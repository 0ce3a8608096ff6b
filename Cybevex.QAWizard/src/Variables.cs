/*
 * Turns named template variables into strings for a wizard run, covering the user, the user group,
 * the creator, dates and times, the run, repeat rows, the workflow state and the connection state.
 * Address and name data come from IDataService through ServiceLocator the first time they are
 * read, and are then kept in fields. IsCustom separates the fixed names it lists from all other
 * names. GetVariableTypeId, GetImageDataGuid and the default branch of GetValue look other names
 * up as custom fields by title, after the "User Group " or "User " prefix. Setting UserId while
 * CreatorId is still zero makes the creator the same person. Changing CreatorId or RunId raises
 * VariableChanged.
 */
using System;
using System.Linq;
using Cybevex.Common;
using Cybevex.Model;
using Microsoft.Practices.ServiceLocation;
using Cybevex.QAWizard.Design;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Holds the variable state for one wizard run. Because of [Serializable], the lazily loaded
    /// caches, the run Guid and the private event field are all part of the serialized field set.
    /// </summary>
    [Serializable]
    public class Variables
    {
        private int m_UserId;
        private Guid m_UserGuid;
        /// <summary>
        /// Filled only by the "User Name" case of GetValue, on the first read while it is empty and
        /// UserId is nonzero; until then it is null.
        /// </summary>
        private string m_UserName;
        private int m_UserGroupId;
        private Guid m_UserGroupGuid;
        /// <summary>
        /// Filled only by the "User Group Name" case of GetValue, in the same lazy way as
        /// m_UserName but keyed on m_UserGroupId.
        /// </summary>
        private string m_UserGroupName;
        /// <summary>
        /// Zero means no creator has been chosen; while it is zero, the UserId setter copies the
        /// user id into it.
        /// </summary>
        private int m_CreatorId;
        /// <summary>
        /// Lazy cache for "Creator Name"; the CreatorId setter clears it when the id changes, so
        /// the next read fetches the new creator's name.
        /// </summary>
        private string m_CreatorName;

        /// <summary>
        /// The address caches start as empty items rather than null, so the lazy getters can test
        /// AddressId == 0 without a null check. An AddressId of 0 means not loaded yet, so an item
        /// that the service returns with AddressId 0 is fetched again on every read.
        /// </summary>
        private AddressBookItem m_UserAddress = new AddressBookItem();
        private AddressBookItem m_UserGroupAddress = new AddressBookItem();
        private AddressBookItem m_CreatorAddress = new AddressBookItem();
        /// <summary>
        /// A fresh Guid for each instance, reported by "Run ID". InAnswerFile lists "Run ID"
        /// together with the creator variables.
        /// </summary>
        private Guid m_RunId = Guid.NewGuid();

        /// <summary>
        /// The session that supplies the timezones and the workflow. "System Date", "System Time",
        /// "Date", "Time" and "State Name" all dereference it, so it must be set before those
        /// variables are read.
        /// </summary>
        internal WizardSession Wizard {get;set;}

        public delegate void VariableChangedEventHandler(object sender, EventArgs e);
        /// <summary>
        /// Private backing delegate for the public VariableChanged event, whose add accessor
        /// filters out duplicate handlers.
        /// </summary>
        private event VariableChangedEventHandler m_VariableChanged;

        /// <summary>
        /// Setting the user also seeds the creator while the creator is unset. For example, on a
        /// new instance UserId = 42 gives CreatorId 42; a later UserId = 7 leaves CreatorId at 42,
        /// because it is no longer zero.
        /// </summary>
        public int UserId
        {
            get { return m_UserId; }
            set { 
                m_UserId = value;
                if (m_CreatorId == 0)
                {
                    // Writes the field directly rather than going through the CreatorId setter, so
                    // no VariableChanged is raised and the creator caches are not cleared here.
                    m_CreatorId = m_UserId;
                }
            }
        }

        public Guid UserGuid
        {
            get { return m_UserGuid; }
            set { m_UserGuid = value; }
        }

        public int UserGroupId
        {
            get { return m_UserGroupId; }
            set { m_UserGroupId = value; }
        }

        public Guid UserGroupGuid
        {
            get { return m_UserGroupGuid; }
            set { m_UserGroupGuid = value; }
        }

        /// <summary>
        /// Acts only on a real change, so assigning the current value neither clears the creator
        /// caches nor raises VariableChanged.
        /// </summary>
        public int CreatorId
        {
            get { return m_CreatorId; }
            set { 
                if (m_CreatorId != value)
                {
                    m_CreatorId = value;
                    // Clears the cached name so "Creator Name" is fetched again for the new
                    // creator ID. The cached creator address is cleared the same way.
                    m_CreatorName = null;
                    m_CreatorAddress = new AddressBookItem();
                    // Raised after the caches are cleared, so a handler that reads creator
                    // variables gets data loaded for the new creator.
                    OnVariableChanged(new System.EventArgs());
                }
            }
        }

        /// <summary>
        /// Raises VariableChanged only when the Guid actually differs, as the CreatorId setter
        /// does.
        /// </summary>
        public Guid RunId
        {
            get { return m_RunId; }
            set { 
                if (m_RunId != value)
                {
                    m_RunId = value;
                    OnVariableChanged(new System.EventArgs());
                }
            }
        }

        /// <summary>
        /// Loads the user's address book entry on first use, and only when UserId is nonzero. With
        /// UserId 0 it returns the empty item created at construction.
        /// </summary>
        private AddressBookItem UserAddress
        {
            get
            {
                if (m_UserAddress.AddressId == 0 && m_UserId != 0)
                {
                    m_UserAddress = ServiceLocator.Current.GetInstance<IDataService>().GetUserAddress(m_UserId);
                }
                return m_UserAddress;
            }
        }

        /// <summary>
        /// Loads the creator's address lazily. When the creator is the user, it takes UserAddress,
        /// loading that if needed, instead of making a second service call with the same id.
        /// </summary>
        private AddressBookItem CreatorAddress
        {
            get
            {
                if (m_CreatorAddress.AddressId == 0 && m_CreatorId != 0)
                {
                    if (m_UserId == m_CreatorId)
                        m_CreatorAddress = UserAddress;
                    else
                        m_CreatorAddress = ServiceLocator.Current.GetInstance<IDataService>().GetUserAddress(m_CreatorId);
                }
                return m_CreatorAddress;
            }
        }

        /// <summary>
        /// Loads the group's address on first use when UserGroupId is nonzero, and keeps it in
        /// m_UserGroupAddress afterwards.
        /// </summary>
        private AddressBookItem UserGroupAddress
        {
            get
            {
                if (m_UserGroupAddress.AddressId == 0 && m_UserGroupId != 0)
                {
                    m_UserGroupAddress = ServiceLocator.Current.GetInstance<IDataService>().GetUserGroupAddress(m_UserGroupId);
                }
                return m_UserGroupAddress;
            }
        }

        /// <summary>
        /// Returns false for every name in the fixed list below and true for anything else,
        /// including misspelt or unknown names and null, which falls to default. Matching is exact
        /// and case-sensitive, so "user id" counts as custom.
        /// </summary>
        public bool IsCustom(string variableName)
        {
            switch (variableName)
            {
                case "User ID":
                case "User Name":
                case "User Prefix":
                case "User First Name":
                case "User Last Name":
                case "User Full Name":
                case "User Salutation":
                case "User Title":
                case "User Organisation":
                case "User Phone Number":
                case "User Fax Number":
                case "User Email Address":
                case "User Street Address 1":
                case "User Street Address 2":
                case "User Street Suburb":
                case "User Street State":
                case "User Street Postcode":
                case "User Street Country":
                case "User Postal Address 1":
                case "User Postal Address 2":
                case "User Postal Suburb":
                case "User Postal State":
                case "User Postal Postcode":
                case "User Postal Country":
                case "User Language":
                case "User Language-Culture":
                case "User Group ID":
                case "User Group Name":
                case "User Group Organisation":
                case "User Group Phone Number":
                case "User Group Fax Number":
                case "User Group Email Address":
                case "User Group Street Address 1":
                case "User Group Street Address 2":
                case "User Group Street Suburb":
                case "User Group Street State":
                case "User Group Street Postcode":
                case "User Group Street Country":
                case "User Group Postal Address 1":
                case "User Group Postal Address 2":
                case "User Group Postal Suburb":
                case "User Group Postal State":
                case "User Group Postal Postcode":
                case "User Group Postal Country":
                case "System Date":
                case "System Time":
                case "Creator ID":
                case "Creator Name":
                case "Creator Group ID":
                case "Creator Prefix":
                case "Creator First Name":
                case "Creator Last Name":
                case "Creator Full Name":
                case "Creator Salutation":
                case "Creator Title":
                case "Creator Organisation":
                case "Creator Phone Number":
                case "Creator Fax Number":
                case "Creator Email Address":
                case "Creator Street Address 1":
                case "Creator Street Address 2":
                case "Creator Street Suburb":
                case "Creator Street State":
                case "Creator Street Postcode":
                case "Creator Street Country":
                case "Creator Postal Address 1":
                case "Creator Postal Address 2":
                case "Creator Postal Suburb":
                case "Creator Postal State":
                case "Creator Postal Postcode":
                case "Creator Postal Country":
                case "Date":
                case "Time":
                case "Run ID":
                case "Row Number":
                case "Row Count":
                case "State Name":
                case "Connected (True / False)":
                    return false;
                default:
                    return true;
            }
        }

        /// <summary>
        /// Gives the validation type a custom field defines, found by title; built-in names and
        /// custom names with no matching definition give Text. The service is called on every
        /// invocation; nothing is cached.
        /// </summary>
        public ValidationType GetVariableTypeId(string variableName, Guid businessUnitGuid)
        {
            ValidationType returnType = ValidationType.Text;

            if (IsCustom(variableName))
            {
                string variableLocation;
                CustomFieldCollection collection;
                // A name starting with "User Group " is looked up among group-address fields.
                // Every other custom name is cut after its first five characters without checking
                // for "User ", so "User Shoe Size" becomes "Shoe Size", and a name shorter than
                // five characters makes Substring throw ArgumentOutOfRangeException.
                if (variableName.StartsWith("User Group ", StringComparison.Ordinal))
                {
                    // Eleven is the length of "User Group ", so "User Group Badge" leaves "Badge".
                    variableLocation = variableName.Substring(11);
                    collection = ServiceLocator.Current.GetInstance<IDataService>().GetCustomFields(CustomFieldLocation.GroupAddress, businessUnitGuid);
                }
                else
                {
                    variableLocation = variableName.Substring(5);
                    collection = ServiceLocator.Current.GetInstance<IDataService>().GetCustomFields(CustomFieldLocation.User, businessUnitGuid);
                }

                foreach (CustomField field in collection)
                {
                    // Titles are compared ordinally and ignoring case; the first matching
                    // definition decides the type.
                    if (string.Equals(field.Title, variableLocation, StringComparison.OrdinalIgnoreCase))
                    {
                        returnType = field.ValidationType;
                        break;
                    }
                }
            }
            else
            {
                returnType = ValidationType.Text;
            }

            return returnType;
        }

        /// <summary>
        /// Finds the custom field definition whose title matches the name after its prefix, then
        /// the stored value for that field id in the user's or group's address, and parses it as a
        /// Guid. It returns Guid.Empty when no definition matches, no value is stored, the value is
        /// blank, or the name has neither prefix. A non-blank value that is not a Guid makes the
        /// Guid constructor throw FormatException.
        /// </summary>
        public Guid GetImageDataGuid(string variableName, Guid businessUnitGuid)
        {
            string variableLocation;
            Guid imageDataGuid = Guid.Empty;
            bool found = false;

            if (variableName.StartsWith("User Group ", StringComparison.Ordinal))
            {
                variableLocation = variableName.Substring(11);

                foreach (CustomField field in ServiceLocator.Current.GetInstance<IDataService>().GetCustomFields(CustomFieldLocation.GroupAddress, businessUnitGuid))
                {
                    if (string.Equals(field.Title, variableLocation, StringComparison.OrdinalIgnoreCase))
                    {
                        foreach (AddressCustomField cf in UserGroupAddress.CustomFields)
                        {
                            // Blank or whitespace-only values are skipped, so the search
                            // continues, and a definition with no usable value gives no Guid.
                            if (field.Id == cf.CustomFieldId && !string.IsNullOrEmpty(cf.Value.Trim()))
                            {
                                imageDataGuid = new Guid(cf.Value);
                                found = true;
                                break;
                            }
                        }
                    }

                    // The outer loop stops only after a Guid has been parsed. If several
                    // definitions share a title and the first has no stored value, later ones are
                    // still tried.
                    if (found)
                    {
                        break;
                    }
                }
            } else if (variableName.StartsWith("User ", StringComparison.Ordinal))
            {
                variableLocation = variableName.Substring(5);

                foreach (CustomField field in ServiceLocator.Current.GetInstance<IDataService>().GetCustomFields(CustomFieldLocation.User, businessUnitGuid))
                {
                    if (string.Equals(field.Title, variableLocation, StringComparison.OrdinalIgnoreCase))
                    {
                        // Same search as the group branch, but against user-level definitions and
                        // the user's own address.
                        foreach (AddressCustomField cf in UserAddress.CustomFields)
                        {
                            if (field.Id == cf.CustomFieldId && !string.IsNullOrEmpty(cf.Value.Trim()))
                            {
                                imageDataGuid = new Guid(cf.Value);
                                found = true;
                                break;
                            }
                        }
                    }

                    if (found)
                    {
                        break;
                    }
                }
            }

            if (found)
            {
                return imageDataGuid;
            }

            return Guid.Empty;
        }

        /// <summary>
        /// Convenience overload: the empty format string makes the date and time cases use their
        /// default formats, and the isFormatted flag is discarded.
        /// </summary>
        public string GetValue(string variableName, Guid businessUnitGuid, RepeatRow state)
        {
            bool isFormatted = false;
            return GetValue(variableName, "", businessUnitGuid, state, ref isFormatted);
        }

        /// <summary>
        /// Resolves one variable by exact, case-sensitive name. isFormatted starts false and only
        /// the date and time cases set it, which tells the caller that formatString has already
        /// been applied. Any name without a case falls to the custom-field search in default, which
        /// returns null when nothing matches.
        /// </summary>
        public string GetValue(string variableName, string formatString, Guid businessUnitGuid, RepeatRow state, ref bool isFormatted)
        {
            isFormatted = false;
            switch (variableName)
            {
                case "User ID":
                    return m_UserId.ToString();
                case "User Guid":
                    return m_UserGuid.ToString();
                case "User Name":
                    // An empty cached name is fetched again on each read; with UserId 0 nothing is
                    // fetched and null is returned.
                    if (string.IsNullOrEmpty(m_UserName) && m_UserId != 0)
                        m_UserName = ServiceLocator.Current.GetInstance<IDataService>().GetUserName(m_UserId);
                    return m_UserName;
                case "User Group ID":
                    return m_UserGroupId.ToString();
                case "User Group Guid":
                    return m_UserGroupGuid.ToString();
                case "User Prefix":
                    return UserAddress.Prefix;
                case "User First Name":
                    return UserAddress.FirstName;
                case "User Last Name":
                    return UserAddress.LastName;
                case "User Full Name":
                    return UserAddress.FullName;
                case "User Salutation":
                    return UserAddress.Salutation;
                case "User Title":
                    return UserAddress.Title;
                case "User Organisation":
                    return UserAddress.Organisation;
                case "User Phone Number":
                    return UserAddress.PhoneNumber;
                case "User Fax Number":
                    return UserAddress.FaxNumber;
                case "User Email Address":
                    return UserAddress.EmailAddress;
                case "User Street Address 1":
                    return UserAddress.StreetAddress.Address1;
                case "User Street Address 2":
                    return UserAddress.StreetAddress.Address2;
                case "User Street Suburb":
                    return UserAddress.StreetAddress.Suburb;
                case "User Street State":
                    return UserAddress.StreetAddress.State;
                case "User Street Postcode":
                    return UserAddress.StreetAddress.Postcode;
                case "User Street Country":
                    return UserAddress.StreetAddress.Country;
                case "User Postal Address 1":
                    return UserAddress.PostalAddress.Address1;
                case "User Postal Address 2":
                    return UserAddress.PostalAddress.Address2;
                case "User Postal Suburb":
                    return UserAddress.PostalAddress.Suburb;
                case "User Postal State":
                    return UserAddress.PostalAddress.State;
                case "User Postal Postcode":
                    return UserAddress.PostalAddress.Postcode;
                case "User Language":
                    // Read from the current thread's UI culture, not from the user record. For
                    // example, under en-AU "User Language" gives "en" and "User Language-Culture"
                    // gives "en-AU".
                    return System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName;
                case "User Language-Culture":
                    return System.Globalization.CultureInfo.CurrentUICulture.Name;
                case "User Postal Country":
                    return UserAddress.PostalAddress.Country;
                case "User Group Name":
                    // Cached like the user name, keyed on the group id; with UserGroupId 0 it
                    // returns null.
                    if (string.IsNullOrEmpty(m_UserGroupName) && m_UserGroupId != 0)
                        m_UserGroupName = ServiceLocator.Current.GetInstance<IDataService>().GetUserGroupName(m_UserGroupId);
                    return m_UserGroupName;
                case "User Group Organisation":
                    return UserGroupAddress.Organisation;
                case "User Group Phone Number":
                    return UserGroupAddress.PhoneNumber;
                case "User Group Fax Number":
                    return UserGroupAddress.FaxNumber;
                case "User Group Email Address":
                    return UserGroupAddress.EmailAddress;
                case "User Group Street Address 1":
                    return UserGroupAddress.StreetAddress.Address1;
                case "User Group Street Address 2":
                    return UserGroupAddress.StreetAddress.Address2;
                case "User Group Street Suburb":
                    return UserGroupAddress.StreetAddress.Suburb;
                case "User Group Street State":
                    return UserGroupAddress.StreetAddress.State;
                case "User Group Street Postcode":
                    return UserGroupAddress.StreetAddress.Postcode;
                case "User Group Street Country":
                    return UserGroupAddress.StreetAddress.Country;
                case "User Group Postal Address 1":
                    return UserGroupAddress.PostalAddress.Address1;
                case "User Group Postal Address 2":
                    return UserGroupAddress.PostalAddress.Address2;
                case "User Group Postal Suburb":
                    return UserGroupAddress.PostalAddress.Suburb;
                case "User Group Postal State":
                    return UserGroupAddress.PostalAddress.State;
                case "User Group Postal Postcode":
                    return UserGroupAddress.PostalAddress.Postcode;
                case "User Group Postal Country":
                    return UserGroupAddress.PostalAddress.Country;
                // "System Date" and "System Time" use the wizard's system timezone, "Date" and
                // "Time" use its local timezone, and the UTC cases use DateTime.UtcNow directly.
                // Each passes its own default format to CleanFormatString when none is given.
                case "System Date":
                    isFormatted = true;
                    return GeneralFunctions.Format(DateHelper.UtcNowToTimezone(Wizard.SystemTimezone), CleanFormatString(formatString, "short date"));
                case "System Time":
                    isFormatted = true;
                    return GeneralFunctions.Format(DateHelper.UtcNowToTimezone(Wizard.SystemTimezone), CleanFormatString(formatString, "short time"));
                case "UTC Date":
                    isFormatted = true;
                    return GeneralFunctions.Format(DateTime.UtcNow, CleanFormatString(formatString, "short date"));
                case "UTC Time":
                    isFormatted = true;
                    return GeneralFunctions.Format(DateTime.UtcNow, CleanFormatString(formatString, "short time"));
                case "Date":
                    isFormatted = true;
                    return GeneralFunctions.Format(DateHelper.UtcNowToTimezone(Wizard.LocalTimezone), CleanFormatString(formatString, "short date"));
                case "Time":
                    isFormatted = true;
                    return GeneralFunctions.Format(DateHelper.UtcNowToTimezone(Wizard.LocalTimezone), CleanFormatString(formatString, "short time"));
                case "Creator ID":
                    return m_CreatorId.ToString();
                case "Creator Name":
                    if (string.IsNullOrEmpty(m_CreatorName) && m_CreatorId != 0)
                        m_CreatorName = ServiceLocator.Current.GetInstance<IDataService>().GetUserName(m_CreatorId);
                    return m_CreatorName;
                case "Creator Prefix":
                    return CreatorAddress.Prefix;
                case "Creator First Name":
                    return CreatorAddress.FirstName;
                case "Creator Last Name":
                    return CreatorAddress.LastName;
                case "Creator Full Name":
                    return CreatorAddress.FullName;
                case "Creator Salutation":
                    return CreatorAddress.Salutation;
                case "Creator Title":
                    return CreatorAddress.Title;
                case "Creator Organisation":
                    return CreatorAddress.Organisation;
                case "Creator Phone Number":
                    return CreatorAddress.PhoneNumber;
                case "Creator Fax Number":
                    return CreatorAddress.FaxNumber;
                case "Creator Email Address":
                    return CreatorAddress.EmailAddress;
                case "Creator Street Address 1":
                    return CreatorAddress.StreetAddress.Address1;
                case "Creator Street Address 2":
                    return CreatorAddress.StreetAddress.Address2;
                case "Creator Street Suburb":
                    return CreatorAddress.StreetAddress.Suburb;
                case "Creator Street State":
                    return CreatorAddress.StreetAddress.State;
                case "Creator Street Postcode":
                    return CreatorAddress.StreetAddress.Postcode;
                case "Creator Street Country":
                    return CreatorAddress.StreetAddress.Country;
                case "Creator Postal Address 1":
                    return CreatorAddress.PostalAddress.Address1;
                case "Creator Postal Address 2":
                    return CreatorAddress.PostalAddress.Address2;
                case "Creator Postal Suburb":
                    return CreatorAddress.PostalAddress.Suburb;
                case "Creator Postal State":
                    return CreatorAddress.PostalAddress.State;
                case "Creator Postal Postcode":
                    return CreatorAddress.PostalAddress.Postcode;
                case "Creator Postal Country":
                    return CreatorAddress.PostalAddress.Country;
                case "Run ID":
                    return m_RunId.ToString();
                case "Row Number":
                    // Row numbers are one-based: the row at index 2 of its RepeatRows collection
                    // gives "3". Without a row state, the marker string "@@ERROR@@" is returned
                    // instead of null.
                    if (state != null)
                    {
                        int rowNumber = state.RepeatRows.IndexOf(state) + 1;
                        return rowNumber.ToString();
                    }
                    return "@@ERROR@@";
                case "Row Count":
                    if (state != null)
                    {
                        // Counts every row in the collection that holds this row, so each row in a
                        // repeat reports the same total.
                        int rowCount = state.RepeatRows.Count;
                        return rowCount.ToString();
                    }
                    return "@@ERROR@@";
                case "State Name":
                    // Gives an empty string when the workflow model has none. Otherwise the
                    // current state's name is passed through
                    // AnswerExpressionBuilder.EvaluateValidReferences with this wizard before it
                    // is returned.
                    if (!Wizard.Workflow.WorkflowModel.HasWorkflow)
                        return string.Empty;
                    return AnswerExpressionBuilder.EvaluateValidReferences(Wizard.Workflow.CurrentState.WorkflowStateModel.Name, Wizard, null, false);
                case "Connected (True / False)":
                    // Asked of the data service on every read, never cached; bool.ToString gives
                    // "True" or "False".
                    bool isConnected = ServiceLocator.Current.GetInstance<IDataService>().IsConnected();
                    return isConnected.ToString();
                default:
                    {
                        // Same prefix split and title match as GetImageDataGuid, but the stored
                        // value is returned as it is, even when empty. A name with neither prefix,
                        // such as "Creator Group ID", which has no case above, ends at the null
                        // return.
                        string variableLocation;
                        string value;
                        if (variableName.StartsWith("User Group ", StringComparison.Ordinal))
                        {
                            variableLocation = variableName.Substring(11);

                            foreach (CustomField field in ServiceLocator.Current.GetInstance<IDataService>().GetCustomFields(CustomFieldLocation.GroupAddress, businessUnitGuid))
                            {
                                if (string.Equals(field.Title, variableLocation, StringComparison.OrdinalIgnoreCase))
                                {
                                    foreach (AddressCustomField cf in UserGroupAddress.CustomFields)
                                    {
                                        // The first stored value with the definition's id is
                                        // returned at once, so later definitions with the same
                                        // title are never consulted once a value is found.
                                        if (field.Id == cf.CustomFieldId)
                                        {
                                            value = cf.Value;
                                            return value;
                                        }
                                    }
                                }
                            }
                        }
                        else if (variableName.StartsWith("User ", StringComparison.Ordinal))
                        {
                            variableLocation = variableName.Substring(5);

                            foreach (CustomField field in ServiceLocator.Current.GetInstance<IDataService>().GetCustomFields(CustomFieldLocation.User, businessUnitGuid))
                            {
                                if (string.Equals(field.Title, variableLocation, StringComparison.OrdinalIgnoreCase))
                                {
                                    foreach (AddressCustomField cf in UserAddress.CustomFields)
                                    {
                                        if (field.Id == cf.CustomFieldId)
                                        {
                                            value = cf.Value;
                                            return value;
                                        }
                                    }
                                }
                            }
                        }
                        return null;
                    }
            }
        }

        /// <summary>
        /// Turns a template format into the form passed to GeneralFunctions.Format. An empty or
        /// null format gives the default; otherwise the square brackets are removed and "mmmm"
        /// becomes "MMMM". For example, "[dd mmmm yyyy]" becomes "dd MMMM yyyy". Only runs of four
        /// lowercase m are changed, so "mmm" stays as it is.
        /// </summary>
        private string CleanFormatString(string formatString, string defaultFormat)
        {
            if (string.IsNullOrEmpty(formatString))
            {
                return defaultFormat;
            }

            // Remove square brackets
            formatString = formatString.Replace("[", "").Replace("]", "");

            if (formatString.IndexOf("mmmm", StringComparison.Ordinal) > -1)
            {
                formatString = formatString.Replace("mmmm", "MMMM");
            }

            return formatString;
        }

        /// <summary>
        /// Static list of the names for which this returns true: the creator variables, including
        /// "Creator Group ID", and "Run ID". Every other name, user and date variables included,
        /// gives false.
        /// </summary>
        public static bool InAnswerFile(string variableName)
        {
            switch (variableName)
            {
                case "Creator ID":
                case "Creator Name":
                case "Creator Group ID":
                case "Creator Prefix":
                case "Creator First Name":
                case "Creator Last Name":
                case "Creator Full Name":
                case "Creator Salutation":
                case "Creator Title":
                case "Creator Organisation":
                case "Creator Phone Number":
                case "Creator Fax Number":
                case "Creator Email Address":
                case "Creator Street Address 1":
                case "Creator Street Address 2":
                case "Creator Street Suburb":
                case "Creator Street State":
                case "Creator Street Postcode":
                case "Creator Street Country":
                case "Creator Postal Address 1":
                case "Creator Postal Address 2":
                case "Creator Postal Suburb":
                case "Creator Postal State":
                case "Creator Postal Postcode":
                case "Creator Postal Country":
                case "Run ID":
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Calls the handlers synchronously, with this instance as the sender; with no subscribers
        /// nothing happens.
        /// </summary>
        protected virtual void OnVariableChanged(EventArgs e)
        {
            if (m_VariableChanged != null)
                m_VariableChanged(this, e);
        }

        /// <summary>
        /// The add accessor skips a handler already in the invocation list, so subscribing the same
        /// method on the same target twice still gives one call per change. The remove accessor
        /// unsubscribes as usual.
        /// </summary>
        public event VariableChangedEventHandler VariableChanged
        {
            add
            {
                if (m_VariableChanged == null || !m_VariableChanged.GetInvocationList().Contains(value))
                    m_VariableChanged += value;
            }
            remove
            {
                m_VariableChanged -= value;
            }
        }
    }
}

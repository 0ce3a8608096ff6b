using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Cybevex.Common;
using Cybevex.Controller;

using Cybevex.Model;
using Cybevex.QAWizard.Design;

using Microsoft.Practices.ServiceLocation;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Escalation specific input handling
    /// </summary>
    public class EscalationProperties : InputPropertiesBase
    {
        /// <summary>
        /// The business unit for this wizard process
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never), Obsolete("Use Context.BusinessUnitGuid")]
        public Guid BusinessUnitGuid { get { return Context.BusinessUnitGuid; } set { Context.BusinessUnitGuid = value; } }
        /// <summary>
        /// The current escalation being executed
        /// </summary>
		[EditorBrowsable(EditorBrowsableState.Never), Obsolete("Use Context.EscalationId")]
		public Guid EscalationId { get { return Context.EscalationId; } set { Context.EscalationId = value; } }
        /// <summary>
        /// The current state 
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never), Obsolete("Use Context.CurrentStateGuid")]
        public Guid CurrentStateGuid { get { return Context.CurrentStateGuid; } set { Context.CurrentStateGuid = value; } }
        /// <summary>
        /// The project for the current wizard document
        /// </summary>
        [EditorBrowsable(EditorBrowsableState.Never), Obsolete("Use Context.ProjectGuid")]
        public Guid ProjectGuid { get { return Context.ProjectGuid; } set { Context.ProjectGuid = value; } }

        /// <summary>
        /// The escalation inputs
        /// </summary>
        public RoutingOptionCollection EscalationInputs { get; set; }
        /// <summary>
        /// Escalation context details
        /// </summary>
        public EscalationContext Context { get; }

        /// <summary>
        /// Create a new instance
        /// </summary>
        /// <param name="escalationId">Escalation id to look for inputs for</param>
        public EscalationProperties(Guid escalationId)
        {
            // Context is get-only and created here, so it is never null and the obsolete wrapper
            // properties always have a target.
            Context = new EscalationContext() { EscalationId = escalationId };
        }

        /// <summary>
        /// The "Send Email" escalation's reply-to and BCC inputs (its other input ids are in
        /// ConstantValues).
        /// </summary>
        private static readonly Guid EmailReplyToGuid = new Guid("CD0E7C2C-784B-4213-9487-BAD95FAF12D6");
        private static readonly Guid EmailBccGuid = new Guid("F3586687-9F77-45C3-B581-6D498B60033D");

        /// <summary>
        /// Sends the e-mail the escalation inputs describe (subject, body, CC, BCC, reply-to), to
        /// the current state's assignee when "Send To Assignee" is on, from the business unit's
        /// from address. With no To address the CC addresses take its place.
        /// </summary>
        public async Task SendEmailAsync()
        {
            var toAddresses = new List<string>();
            if (GetInputValue(new Guid(ConstantValues.SEND_TO_ASSIGNEE_GUID), false))
            {
                toAddresses.AddRange(GetAssigneeEmailAddresses());
            }

            await EmailHelper.SendEmailAsync("Escalation", Context.EscalationId,
                GetInputValue(new Guid(ConstantValues.EMAIL_SUBJECT_GUID), string.Empty),
                toAddresses.ToArray(), GetEmailAddresses(new Guid(ConstantValues.EMAIL_CC_GUID)), GetEmailAddresses(EmailBccGuid),
                GlobalOptionsController.GetFromEmailAddress(Context.BusinessUnitGuid), GlobalOptionsController.GetSystemName(Context.BusinessUnitGuid),
                GetInputValue(new Guid(ConstantValues.EMAIL_BODY_GUID), string.Empty), GetInputValue<string>(EmailReplyToGuid, null),
                null, null, Context.BusinessUnitGuid, Context.ProjectGuid);
        }

        /// <summary>
        /// Every address of an input that may hold several, each value split on ',' or ';'.
        /// </summary>
        private string[] GetEmailAddresses(Guid id)
        {
            return GetInputValueList<string>(id).Where(v => !string.IsNullOrEmpty(v))
                .SelectMany(v => v.Replace(',', ';').Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)).ToArray();
        }

        /// <summary>
        /// The assigned group's address (or its members' addresses when it e-mails them one by
        /// one), else the assigned user's address.
        /// </summary>
        private IEnumerable<string> GetAssigneeEmailAddresses()
        {
            Group group = GroupController.GetGroup(WorkflowController.WorkflowAssignedGuidByTaskListStateGuid(Context.CurrentStateGuid, TaskListStateAssignedType.Group));
            if (group != null)
            {
                AddressBookItem groupAddress = AddressController.GetAddress(group.AddressId);
                if (groupAddress == null || groupAddress.EmailIndividualMembers)
                {
                    return GroupController.GetGroupEmailAddressList(group.GroupGuid).Select(e => e.Item2);
                }
                return new[] { groupAddress.EmailAddress };
            }

            User user = UserController.GetUser(WorkflowController.WorkflowAssignedGuidByTaskListStateGuid(Context.CurrentStateGuid, TaskListStateAssignedType.User));
            return user == null ? new string[0] : new[] { user.AddressDetails.Email };
        }

        /// <summary>
        /// Get the business unit guid
        /// </summary>
        protected override Guid GetBusinessUnitGuid()
        {
            return Context.BusinessUnitGuid;
        }

        /// <summary>
        /// Get all values of the property
        /// </summary>
        /// <param name="id">Id to get value for</param>
        /// <returns>All values</returns>
        protected override IEnumerable<string> GetInputValues(Guid id)
        {
            // EscalationInputs must be assigned before any lookup, because iterating a null
            // collection throws NullReferenceException.
            foreach (RoutingOption opt in EscalationInputs)
            {
                if (opt.ElementTypeId == id)
                {
                    yield return opt.OutputValue;
                }
            }
        }

        /// <summary>
        /// Get all values of the property including the key
        /// </summary>
        /// <param name="id">Id to get value for</param>
        /// <returns>All values with the key</returns>
        protected override IEnumerable<KeyValuePair<string, string>> GetInputKeyValues(Guid id)
        {
            foreach (RoutingOption opt in EscalationInputs)
            {
                if (opt.ElementTypeId == id)
                {
                    yield return new KeyValuePair<string, string>(opt.Key, opt.OutputValue);
                }
            }
        }

        /// <summary>
        /// Internal logic to get the property requested
        /// </summary>
        /// <remarks>Called from TryGetValue to allow each scope to handle the logic differently</remarks>
        /// <typeparam name="T">The type to return</typeparam>
        /// <param name="id">The guid of the property to find and return the value for</param>
        /// <param name="defaultValue">The value to return if the property is not found, or is null</param>
        /// <param name="value">The return value of the property</param>
        /// <param name="found">Returns true if the property was found</param>
        /// <returns>True if the value was found and parsed correctly, false otherwise</returns>
        protected override bool TryGetInputValueInternal<T>(Guid id, T defaultValue, out T value, out bool found)
        {
            // The first input with a matching id wins and its language is ignored. Later inputs
            // with the same id are never read.
            foreach (var inputType in EscalationInputs)
            {
                if (inputType.ElementTypeId != id)
                {
                    continue;
                }

                // found is true even when conversion then fails, so the caller can tell "present
                // but invalid" apart from "absent".
                found = true;
                var valueString = inputType.OutputValue;

                return TryConvertValue(valueString, out value);
            }

            // A missing input is not a failure. The default is returned and the result is true.
            found = false;
            value = defaultValue;
            return true;
        }

        /// <summary>
        /// Internal logic to get the property requested
        /// </summary>
        /// <remarks>Called from TryGetValue to allow each scope to handle the logic differently</remarks>
        /// <typeparam name="T">The type to return</typeparam>
        /// <param name="id">The guid of the property to find and return the value for</param>
        /// <param name="defaultValue">The value to return if the property is not found, or is null</param>
        /// <param name="culture">The culture to match</param>
        /// <param name="value">The return value of the property</param>
        /// <param name="found">Returns true if the property was found</param>
        /// <returns>True if the value was found and parsed correctly, false otherwise</returns>
        protected override bool TryGetInputValueInternal<T>(Guid id, T defaultValue, CultureInfo culture, out T value, out bool found)
        {
            // Precedence is the exact culture name, then the two-letter language, then an input
            // with no language. For de-CH: a "de-CH" input is taken and the loop stops. Otherwise
            // the first "de" input is used, even if a null-language input came earlier. A
            // null-language input is used only if nothing else matched.
            RoutingOption prop = null;
            foreach (var opt in EscalationInputs)
            {
                if (opt.ElementTypeId != id)
                {
                    continue;
                }

                // Neutral cultures skip this branch. For "de", Name and TwoLetterISOLanguageName
                // are both "de", so the next branch handles it.
                if (!culture.IsNeutralCulture && opt.Language == culture.Name)
                {
                    prop = opt;
                    break;
                }

                // This replaces only an empty or null-language pick, so the first two-letter match
                // is kept over later ones.
                if (opt.Language == culture.TwoLetterISOLanguageName && (prop == null || prop.Language == null))
                {
                    prop = opt;
                    continue;
                }

                // Only the first null-language input is kept, and it never displaces a language
                // match.
                if (opt.Language == null && prop == null)
                {
                    prop = opt;
                }
            }

            if (prop != null)
            {

                found = true;
                var valueString = prop.OutputValue;

                return TryConvertValue(valueString, out value);
            }

            found = false;
            value = defaultValue;
            return true;
        }

        /// <summary>
        /// Get the convert exception message
        /// </summary>
        /// <param name="id">Id that was attempted to convert</param>
        protected override string GetConvertExceptionMessage(Guid id)
        {
            // An IDataService must be registered with the service locator, or building this
            // message fails. A null or empty name falls back to "input".
            string name = ServiceLocator.Current.GetInstance<IDataService>().GetEscalationInputName(id);
            if (string.IsNullOrEmpty(name))
            {
                name = "input";
            }

            return "Invalid " + name + " value. Check escalation properties in Design.";
        }

        /// <summary>
        /// Get the duplicate key exception message
        /// </summary>
        /// <param name="id">Id that was attempted to convert</param>
        protected override string GetDuplicateKeyExceptionMessage(Guid id)
        {
            // Same name lookup and fallback as the convert message.
            string name = ServiceLocator.Current.GetInstance<IDataService>().GetEscalationInputName(id);
            if (string.IsNullOrEmpty(name))
            {
                name = "input";
            }

            return "Duplicate key for " + name + " found. Check escalation properties in Design.";
        }
    }
}

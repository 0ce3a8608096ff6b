using Cybevex.Extension;
using Cybevex.QAWizard;
using System.Collections.Generic;
using System.Threading.Tasks;
using Cybevex.Controller;

namespace Cybevex.Extension.Escalation
{
    /// <summary>
    /// Escalation extension performs some function during the escalation process.
    /// </summary>
    public abstract class EscalationExtension : ExtensionBase
    {
        /// <summary>
        /// Gets the extension identity.
        /// </summary>
        /// <value>The extension identity.</value>
        public abstract ExtensionIdentity ExtensionIdentity { get; protected set; }

        /// <summary>
        /// Starts the extension process asynchronously.
        /// </summary>
        /// <param name="properties">The properties.</param>
        /// <returns>
        /// Task
        /// </returns>
        public abstract Task RunAsync(EscalationProperties properties);

        /// <summary>
        /// Gets whether this instance supports recurring.
        /// </summary>
        /// <value><c>true</c> if this instance supports recurring; otherwise, <c>false</c>.</value>
        public abstract bool SupportsRecurring();

        public override GlobalSettingIdentity GlobalSettingIdentity
        {
            get
            {
                // When no identity has been set, a new one is built from ExtensionIdentity on
                // every read, so its Id and Name follow the extension and changes to the returned
                // object are not kept.
                return m_GlobalSettingIdentity ?? new GlobalSettingIdentity()
                {
                    Id = ExtensionIdentity.Id,
                    Name = ExtensionIdentity.Name
                };
            }
            protected set { m_GlobalSettingIdentity = value; }
        }

        /// <summary>
        /// No inputs by default; the list is new on each call, so callers may modify it.
        /// </summary>
        public virtual List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>();
        }

        /// <summary>
        /// Licensed unless a module is named and the business unit lacks it; a null or empty
        /// ModuleId skips the licence check entirely.
        /// </summary>
        public virtual bool IsLicensed(System.Guid businessUnitGuid)
        {
            if (!string.IsNullOrEmpty(ExtensionIdentity.ModuleId)
                && !LicenseController.HasModule(businessUnitGuid, ExtensionIdentity.ModuleId))
                return false;

            return true;
        }

        private GlobalSettingIdentity m_GlobalSettingIdentity;
    }
}

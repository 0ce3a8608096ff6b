using System;
using System.Collections.Generic;
using System.IO;
using Cybevex.QAWizard;
using Cybevex.Model;
using System.Threading.Tasks;

namespace Cybevex.Extension.Action
{
    /// <summary>
    /// Execution Action connector.
    /// </summary>
    public abstract class ActionConnector : ExtensionBase
    {
        #region Properties
        /// <summary>
        /// Gets the extension identity.
        /// </summary>
        public abstract ExtensionIdentity ExtensionIdentity { get; protected set; }
        #endregion Properties

        /// <summary>
        /// Explicitly assigned identity. While null, the getter builds one from ExtensionIdentity
        /// on each read.
        /// </summary>
        private GlobalSettingIdentity m_GlobalSettingIdentity;

        public override GlobalSettingIdentity GlobalSettingIdentity
        {
            get
            {
                if (m_GlobalSettingIdentity != null)
                {
                    return m_GlobalSettingIdentity;
                }

                // A fresh object is built on every read and never cached, so two reads are not the
                // same instance and changes made to one are lost.
                var identity = ExtensionIdentity;

                // Only Id and Name are carried over. ExtensionIdentity must be set before this
                // getter runs, or the access throws.
                return new GlobalSettingIdentity { Id = identity.Id, Name = identity.Name};
            }

            protected set
            {
                m_GlobalSettingIdentity = value;
            }
        }

        #region Functions

        /// <summary>
        /// Runs the action.
        /// </summary>
        public abstract Task<ActionResult> RunAsync(ActionProperties properties);

        /// <summary>
        /// Gets the available inputs for this action.
        /// </summary>
        /// <returns>List of available inputs</returns>
        public virtual List<AvailableInput> GetAvailableInputs()
        {
            // Returns a new empty list on each call instead of null, so callers can enumerate
            // without checking and changes never leak back.
            return new List<AvailableInput>();
        }

        /// <summary>
        /// Gets the available outputs for this action.
        /// </summary>
        /// <returns>List of available outputs</returns>
        public virtual List<AvailableOutput> GetAvailableOutputs()
        {
            return new List<AvailableOutput>();
        }

        /// <summary>
        /// Gets the available documents for this action.
        /// </summary>
        /// <returns>List of available documents</returns>
        public virtual List<AvailableDocument> GetAvailableDocuments()
        {
            return new List<AvailableDocument>();
        }

        /// <summary>
        /// Whether the action offers a configuration screen.
        /// </summary>
        public abstract bool SupportsUI();

        /// <summary>
        /// Writes the action's screen. Actions whose SupportsUI returns true override this; the
        /// default writes nothing.
        /// </summary>
        public virtual void WriteHtml(ActionProperties properties, TextWriter writer)
        {
        }

        /// <summary>
        /// Whether the action can actually be run.
        /// </summary>
        public abstract bool SupportsRun();

        /// <summary>
        /// Determines if the extension is available in the current business unit based on whether the module is licensed.
        /// </summary>
        /// <param name="businessUnitGuid">Business unit guid</param>
        /// <returns>True if extension is allowed to be used</returns>
        public virtual bool IsLicensed(Guid businessUnitGuid)
        {
            // An empty or null ModuleId means no license is needed, and the license controller is
            // not consulted. Otherwise the business unit must hold that module.
            if (!string.IsNullOrEmpty(ExtensionIdentity.ModuleId) && !Controller.LicenseController.HasModule(businessUnitGuid, ExtensionIdentity.ModuleId))
            {
                return false;
            }
            return true;
        }
        #endregion Functions
    }

    /// <summary>
    /// Identity of the extension
    /// </summary>
    public class ExtensionIdentity
    {
        /// <summary>
        /// ID of the extension
        /// </summary>
        public Guid Id { get; set; }

        /// <summary>
        /// Extension name
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Module required to use this connector. Null if not required.
        /// </summary>
        public string ModuleId { get; set; }

        /// <summary>
        /// Defaults to Always, so an identity that never sets this is treated as always using
        /// generated documents.
        /// </summary>
        public DocumentUsage UsesDocuments { get; set; } = DocumentUsage.Always;
    }

    /// <summary>
    /// How an action relies on generated documents.
    /// </summary>
    public enum DocumentUsage
    {
        Never,
        Sometimes,
        Always
    }
}

/*
 * Abstract base for state extensions whose global-setting identity comes from the
 * ExtensionIdentity each subclass supplies. Subclasses implement the answer-file saving,
 * page-change and HTML-writing hooks, and decide per call whether the standard save runs.
 * Licensing is checked against the identity's module id.
 */
using Cybevex.Controller;
using Cybevex.Extension;
using Cybevex.QAWizard;
using System;
using System.IO;

namespace Cybevex.Extension.State
{
    public abstract class StateExtension : ExtensionBase
    {
        public abstract ExtensionIdentity ExtensionIdentity { get; protected set; }

        private GlobalSettingIdentity m_GlobalSettingIdentity = null;
        public override GlobalSettingIdentity GlobalSettingIdentity
        {
            get
            {
                // Until a value is set, each read builds a new GlobalSettingIdentity from the
                // current ExtensionIdentity's Id and Name, and the result is not stored in the
                // field.
                if (m_GlobalSettingIdentity == null)
                {
                    ExtensionIdentity identity = ExtensionIdentity;
                    return new GlobalSettingIdentity()
                    {
                        Id = identity.Id,
                        Name = identity.Name
                    };
                }
                else
                {
                    return m_GlobalSettingIdentity;
                }
            }
            protected set
            {
                m_GlobalSettingIdentity = value;
            }
        }

        public abstract void AnswerFileSaving(StateProperties properties);

        /// <summary>
        /// You can return false if you want to do your own save instead of standard.
        /// Note that if you return false, you must remember to do it yourself before this method finishes!
        /// </summary>
        public abstract bool UseStandardSave(StateProperties properties);

        public abstract void ChangingPage(StateProperties properties, PageChangeArguments direction);

        /// <summary>
        /// The base always returns false, so subclasses override this to report true.
        /// </summary>
        public virtual bool RequiresAnswerFile
        {
            get
            {
                return false;
            }
        }

        public abstract void WriteHtml(StateProperties properties, TextWriter writer);

        public virtual bool IsLicensed(Guid businessUnitGuid)
        {
            // A null or empty ModuleId needs no module and counts as licensed; otherwise the
            // business unit must hold that module.
            if (!string.IsNullOrEmpty(ExtensionIdentity.ModuleId) && !LicenseController.HasModule(businessUnitGuid, ExtensionIdentity.ModuleId))
            {
                return false;
            }

            return true;
        }
    }
}

/*
 * Context holders for state and action code. StateProperties captures a wizard session's business
 * unit, user and session in a StateContext, and inherits global-setting lookup. It also keeps an
 * answer file, building a minimal one from the wizard on demand when none was passed in.
 */
using System;

namespace Cybevex.QAWizard
{
    public class StateContext
    {
        public Guid BusinessUnitGuid { get; set; }
        public Guid UserGuid { get; set; }
        public WizardSession Wizard { get; set; }
        public bool IsAutoSave { get; set; }
    }


    public class ActionContext
    {
        public Guid BusinessUnitGuid { get; set; }
        public Guid UserGuid { get; set; }
        public Guid JobGuid { get; set; }
        public WizardSession Wizard { get; set; }
        public Cybevex.Common.ProjectLink ProjectLinkObject { get; set; }
        /// <summary>
        /// Formats ProjectLinkObject with an empty format string, so that object must be set before
        /// this is read.
        /// </summary>
        public string ProjectLink { get { return ProjectLinkObject.ToString(""); } }
        public StateTransition CurrentTransition { get; set; }
    }

    public class StateProperties : GlobalSettingPropertiesBase
    {
        private string m_AnswerFile;
        public StateContext Context { get; private set; }

        public StateProperties(WizardSession wiz, string answerFile)
        {
            Context = new StateContext();
            Context.BusinessUnitGuid = wiz.BusinessUnitGuid;
            Context.UserGuid = wiz.UserGuid;
            Context.Wizard = wiz;
            m_AnswerFile = answerFile;
        }

        /// <summary>
        /// Builds the answer file from the current page only once and caches it; later wizard
        /// changes do not show up.
        /// </summary>
        public string GetAnswerFile()
        {
            if (m_AnswerFile == null)
            {
                m_AnswerFile = Context.Wizard.WizardToString(true, Context.Wizard.Pages[Context.Wizard.CurrentPageIndex].PageGuid, false, true, AnswerFileFormat.Minimal);
            }
            return m_AnswerFile;
        }

        /// <summary>
        /// With createIfNeeded false this returns the cached value as is, possibly null, without
        /// building one.
        /// </summary>
        public string GetAnswerFile(bool createIfNeeded)
        {
            if (createIfNeeded)
            {
                return GetAnswerFile();
            }
            return m_AnswerFile;
        }
    }
}

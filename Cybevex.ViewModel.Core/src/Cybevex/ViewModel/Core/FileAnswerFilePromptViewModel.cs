/*
 * Holds one file-name prompt answer; when a wizard session is attached, setting Value also stores
 * it in the session's DocumentUserEnteredNames under this prompt's Id, replacing any earlier
 * entry.
 */
using System;
using Talrarix.ViewModel;
using Cybevex.QAWizard;
using Cybevex.ViewModel.Core.Resources;
using Microsoft.Practices.ServiceLocation;
using Cybevex.Model;
using Cybevex.QAWizard.Design;

namespace Cybevex.ViewModel.Core
{
    public class FileAnswerFilePromptViewModel
    {
        public WizardSession Wizard { get; set; }

        public Guid Id { get; set; }
        public string Tooltip { get; set; }
        private string m_Value { get; set; }

        public string Value
        {
            get { return m_Value; }
            set
            {
                m_Value = value;
                if (Wizard != null)
                    Wizard.DocumentUserEnteredNames[this.Id] = value;
            }
        }
    }
}

/*
 * Backs the prompt for saving an answer file and producing documents. Most properties read and
 * write straight through to the wrapped WizardSession instead of keeping their own copies. Only
 * two values are held locally. The validation flag raises a change notification, and the list of
 * output formats is created on first read.
 */
using Talrarix.ViewModel;
using Cybevex.Common;
using Cybevex.QAWizard;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace Cybevex.ViewModel.Core
{
    public class AnswerFilePromptViewModel : ViewModelBase
    {
        private bool m_ShowAnswerFileDescriptionValidation;
        public WizardSession Wizard { get; set; }
        public string Message { get; set; }
        public bool ShowSave { get; set; }
        public bool LockOutput { get; set; }
        public ObservableCollection<FileAnswerFilePromptViewModel> Filenames { get; set; }

        /// <summary>
        /// True whenever the session holds a non-empty Guid for the in-progress answer file.
        /// </summary>
        public bool IsInProgress
        {
            get
            {
                return Wizard.InProgressAnswerFileGuid != Guid.Empty;
            }
        }

        /// <summary>
        /// True as soon as any document template has a repeat source other than None. With no
        /// documents it is false.
        /// </summary>
        public bool IsMailMerge
        {
            get
            {
                foreach (DocumentTemplate tmpl in Wizard.Documents)
                {
                    if (tmpl.DocumentTemplateModel.RepeatSourceType != QAWizard.Design.RepeatSourceType.None)
                        return true;
                }
                return false;
            }
        }

        public bool MergeToSingleDoc
        {
            get
            {
                return Wizard.MergeToSingleDoc;
            }
            set
            {
                Wizard.MergeToSingleDoc = value;
            }
        }

        /// <summary>
        /// Reads Filenames.Count, so Filenames must be assigned before this is read.
        /// </summary>
        public bool AllowNameChange
        {
            get
            {
                return Filenames.Count > 0;
            }
        }

        public string AnswerFileDescription
        {
            get
            {
                return Wizard.SaveAnswerFileName;
            }
            // Storing the name also re-evaluates the warning. It is shown only while the session
            // is saving an answer file and the new name is null, empty or whitespace.
            set
            {
                Wizard.SaveAnswerFileName = value;
                ShowAnswerFileValidation = Wizard.IsSavingAnswerFile && string.IsNullOrWhiteSpace(Wizard.SaveAnswerFileName);
            }
        }

        public bool ShowAnswerFileValidation
        {
            get
            {
                return m_ShowAnswerFileDescriptionValidation;
            }
            // Notification is raised only when the value actually changes, so assigning the same
            // value again does not refresh bindings.
            set
            {
                if (m_ShowAnswerFileDescriptionValidation != value)
                {
                    m_ShowAnswerFileDescriptionValidation = value;
                    RaisePropertyChanged("ShowAnswerFileValidation");
                }
            }
        }

        public bool LogInteractions
        {
            get
            {
                return Wizard.WizardSession.LogInteractions;
            }
        }

        /// <summary>
        /// Unlike SubFragmentNodeViewModel, this view model supplies no source for visibility
        /// changes.
        /// </summary>
        public override INotifyPropertyChanged VisibilityChangedSource()
        {
            return null;
        }

        public string HtmlMessage
        {
            get
            {
                // Message is passed through HtmlParsing.Sanitize before it is offered as HTML.
                return HtmlParsing.Sanitize(Message);
            }
        }

        private System.Collections.Generic.List<ComboBoxItem> m_DocumentOutputs;
        public System.Collections.Generic.IList<ComboBoxItem> DocumentOutputs
        {
            get
            {
                // Built once on first access and reused after that. Each entry holds a numeric
                // code as a string in Value, and a localized description with its file extensions
                // in Text.
                if (m_DocumentOutputs == null)
                {
                    m_DocumentOutputs = new System.Collections.Generic.List<ComboBoxItem>();
                    m_DocumentOutputs.Add(new ComboBoxItem() { Value = "3", Text = Resources.Strings.WordDocxDesc + " (docx, docm)" });
                    m_DocumentOutputs.Add(new ComboBoxItem() { Value = "1", Text = Resources.Strings.WordBinaryDesc + " (doc)" });
                    m_DocumentOutputs.Add(new ComboBoxItem() { Value = "4", Text = Resources.Strings.PDFDesc + " (pdf)" });
                    m_DocumentOutputs.Add(new ComboBoxItem() { Value = "5", Text = Resources.Strings.RtfDesc + " (rtf)" });
                    m_DocumentOutputs.Add(new ComboBoxItem() { Value = "6", Text = Resources.Strings.OdtDesc + " (odt)" });
                    m_DocumentOutputs.Add(new ComboBoxItem() { Value = "7", Text = Resources.Strings.XpsDesc + " (xps)" });
                    m_DocumentOutputs.Add(new ComboBoxItem() { Value = "8", Text = Resources.Strings.MhtDesc + " (mht)" });
                    m_DocumentOutputs.Add(new ComboBoxItem() { Value = "18", Text = Resources.Strings.PsDesc + " (ps)" });
                }
                return m_DocumentOutputs;
            }
        }
    }
}

/*
 * Describes one exit from a workflow state: the target state id, who it is sent to, conditions,
 * actions, property changes, and the text and switches of the finish page and notification email.
 * Email text and subject are held with fixed bracketed tokens such as [ProjectLink].
 * TranslationToEmailString turns the localised tokens of the resource defaults into these fixed
 * tokens, and EmailStringToTranslation does the reverse.
 */
using Cybevex.Common.Extensions;
using Cybevex.QAWizard.Design.Resources;
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design
{
    [Serializable()]
    public class StateTransition
    {
        //The ID of the state this transition leads to
        public Guid StateId { get; set; }

        /// <summary>
        /// Project property values set when this transition is taken.
        /// </summary>
        public List<AlterProperty> Properties { get; set; } = new List<AlterProperty>();
        public StateTransitionSendTo SendTo { get; set; }
        public StateTransitionSendToType SendToType { get; set; }
        public Guid QuestionGuid { get; set; }
        public Guid AnswerGuid { get; set; }
        public Guid SendToUser { get; set; }
        public Guid SendToGroup { get; set; }
        public bool SendToRestrictSearch { get; set; }
        public Guid SendToRestrictGroup { get; set; }
        public Condition Conditions { get; set; }
        public string SendToName { get; set; }
        public string SendToRestrictName { get; set; }
        public List<Action> Actions { get; set; }
        public bool AllowReassign { get; set; }
        public bool SendEmail { get; set; }
        public bool ShowNextSteps { get; set; }
        public bool ShowSendTo { get; set; }
        public bool ShowComment { get; set; }
        public string DefaultComment { get; set; }
        public bool CommentMandatory { get; set; }
        public string PageTitle { get; set; }
        public string HelpText { get; set; }
        public string SubmittingText { get; set; }
        public string ResponsesSubmittedText { get; set; }
        public string OfflineRedirectMessage { get; set; }
        public bool RedirectToHome { get; set; }
        public string SubmitButtonText { get; set; }
        public bool PriorityExit { get; set; }
        public Guid TemporaryRecipientNameQuestion { get; set; }
        public Guid TemporaryRecipientNameAnswer { get; set; }
        public string DownloadableDocuments { get; set; }
        /// <summary>
        /// The page the next state opens on; Guid.Empty for the first page.
        /// </summary>
        public Guid StartPageGuid { get; set; }

        private string m_EmailText;
        public string EmailText
        {
            get
            {
                // A null field means no text was set, so the localised default is converted to
                // fixed tokens and stored on first read; assigning null brings the default back on
                // the next read.
                if (m_EmailText == null)
                {
                    m_EmailText = TranslationToEmailString(Strings.DefaultWorkflowTransitionEmail);
                }
                return m_EmailText;
            }
            set
            {
                m_EmailText = value;
            }
        }

        private string m_EmailSubject;
        public string EmailSubject
        {
            get
            {
                if (m_EmailSubject == null)
                {
                    m_EmailSubject = TranslationToEmailString(Strings.DefaultWorkflowTransitionEmailSubject);
                }
                return m_EmailSubject;
            }
            set
            {
                m_EmailSubject = value;
            }
        }

        /// <summary>
        /// A new transition sends email, shows the next-steps, send-to and comment sections, and
        /// takes its page texts from localised resources, so FinishPageVisible starts out true.
        /// </summary>
        public StateTransition()
        {
            Actions = new List<Action>();
            SendEmail = true;
            ShowNextSteps = true;
            ShowSendTo = true;
            ShowComment = true;
            PageTitle = Strings.DefaultFinishTitle;
            SubmitButtonText = Strings.FormDefaultGenerateButtonText;
            SubmittingText = Strings.CurrentlySubmittingDefault;
            ResponsesSubmittedText = Strings.WorkflowStepCompleteDefault;
            OfflineRedirectMessage = Strings.FormQueueMessage;
            RedirectToHome = false;
        }

        /// <summary>
        /// Replaces each localised bracketed token with its fixed name, matching
        /// case-insensitively, so "[" + Strings.Comments + "]" in any letter case becomes
        /// "[Comments]"; text outside these six tokens is left as it is.
        /// </summary>
        public static string TranslationToEmailString(string translation)
        {
            return translation.ReplaceIgnoreCase("[" + Strings.ProjectLink + "]", "[ProjectLink]")
                .ReplaceIgnoreCase("[" + Strings.Comments + "]", "[Comments]")
                .ReplaceIgnoreCase("[" + Strings.ProjectName + "]", "[ProjectName]")
                .ReplaceIgnoreCase("[" + Strings.StateName + "]", "[StateName]")
                .ReplaceIgnoreCase("[" + Strings.AssigneeFullName + "]", "[AssigneeFullName]")
                .ReplaceIgnoreCase("[" + Strings.WorkflowId + "]", "[WorkflowId]");
        }

        /// <summary>
        /// Reverses TranslationToEmailString but with case-sensitive Replace, so only exactly
        /// spelled fixed tokens such as [Comments] become localised; a null argument throws
        /// NullReferenceException.
        /// </summary>
        public static string EmailStringToTranslation(string emailString)
        {
            return emailString.Replace("[ProjectLink]", "[" + Strings.ProjectLink + "]")
                .Replace("[Comments]", "[" + Strings.Comments + "]")
                .Replace("[ProjectName]", "[" + Strings.ProjectName + "]")
                .Replace("[StateName]", "[" + Strings.StateName + "]")
                .Replace("[AssigneeFullName]", "[" + Strings.AssigneeFullName + "]")
                .Replace("[WorkflowId]", "[" + Strings.WorkflowId + "]");
        }

        /// <summary>
        /// The finish page is shown when any of the three sections is switched on or help text
        /// exists; with all three flags false and HelpText null or empty it returns false.
        /// </summary>
        public bool FinishPageVisible()
        {
            return ShowNextSteps || ShowSendTo || ShowComment || !String.IsNullOrEmpty(HelpText);
        }
    }
}

/*
 * Drives the workflow step of the wizard: the user picks a next state, and the view shows who the
 * work is sent to, an optional comment and the submit text. SelectNextState, or
 * SetNextStateTransition for a default, stores the choice on the session's workflow and assigns
 * NextStateTransition. That setter clears any chosen user and group, recomputes the send-to,
 * comment and help properties, and writes the owning page's title and button text. Wizard,
 * PageViewModel and NextStates must be set before use. Backing-field properties raise
 * PropertyChanged when set; auto-properties do not.
 */
using System;
using System.Linq;

using Talrarix.ViewModel;
using Cybevex.QAWizard;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using System.Collections.Generic;
using Cybevex.Common;
using StateTransition = Cybevex.QAWizard.StateTransition;
using WorkflowState = Cybevex.QAWizard.WorkflowState;

namespace Cybevex.ViewModel.Core
{
    /// <summary>
    /// Represents the viewmodel for a workflow
    /// </summary>
    public class WorkflowViewModel : ViewModelBase
    {
        #region Private Properties

        /// <summary>
        /// Only the NextStateTransition setter writes this field, so every change passes through
        /// the reset of the send-to and comment state.
        /// </summary>
        private StateTransition m_NextStateTransition;

        private string m_SendToDisplayText;
        private bool m_SendToIsSearch;
        private string m_UsernameSearch;
        private string m_SendToHeading;
        private bool m_ShowNextSteps;
        private bool m_ShowSendTo;
        private bool m_ShowComment;
        private string m_HelpText;
        private bool m_CommentMandatory;
        private bool m_SearchSuccess;
        private bool m_HasSearched;

        #endregion
        #region Public Properties

        /// <summary>
        /// This is the session whose Workflow holds the current state and the chosen next state,
        /// user, group and comment; members here dereference it without a null check.
        /// </summary>
        internal WizardSession Wizard { get; set; }
        /// <summary>
        /// The NextStateTransition setter writes this page's PageName and GenerateText.
        /// </summary>
        internal PageViewModel PageViewModel { get; set; }
        
        /// <summary>
        /// These are the states reachable from the current one; their count drives the none, single
        /// and multiple flags and the default chosen by SetNextStateTransition.
        /// </summary>
        public List<WorkflowState> NextStates { get; set; }

        public List<SearchResults> NextGroups { get; set; }

        public bool SendToIsSearchForUser { get; set; }
        public Guid SendToSearchRestrictGroup { get; set; }

        public SearchResults AssignedUser { get; set; }
        public SearchResults AssignedGroup { get; set; }

        public bool LogInteractions
        {
            get { return Wizard.WizardSession.LogInteractions; }
        }

        public bool IsNativeApp { get; set; }

        public OfflineWorkflow OfflineWorkflow { get; set; }

        public bool SearchSuccess
        {
            get
            {
                return m_SearchSuccess;
            }
            set
            {
                this.m_SearchSuccess = value;
                RaisePropertyChanged("SearchSuccess");
            }
        }

        public bool HasSearched
        {
            get
            {
                return m_HasSearched;
            }
            set
            {
                this.m_HasSearched = value;
                RaisePropertyChanged("HasSearched");
            }
        }
        

        public string SendToDisplayText
        {
            get
            {
                return m_SendToDisplayText;
            }
            set
            {
                this.m_SendToDisplayText = value;
                RaisePropertyChanged("SendToDisplayText");
            }
        }

        public bool SendToIsSearch
        {
            get
            {
                return m_SendToIsSearch;
            }
            set
            {
                this.m_SendToIsSearch = value;
                RaisePropertyChanged("SendToIsSearch");
            }
        }

        public string UsernameSearch
        {
            get
            {
                return m_UsernameSearch;
            }
            set
            {
                this.m_UsernameSearch = value;
                RaisePropertyChanged("UsernameSearch");
            }
        }

        public string SendToHeading
        {
            get
            {
                return m_SendToHeading;
            }
            set
            {
                this.m_SendToHeading = value;
                RaisePropertyChanged("SendToHeading");
            }
        }

        /// <summary>
        /// No value is stored here: this reads and writes the workflow's Comment, so a comment
        /// cleared by SelectNextState shows up here too.
        /// </summary>
        public string Comments
        {
            get
            {
                return Wizard.Workflow.Comment;
            }
            set
            {
                Wizard.Workflow.Comment = value;
                RaisePropertyChanged("Comments");
            }
        }

        public bool ShowNextSteps
        {
            get
            {
                return m_ShowNextSteps;
            }
            set
            {
                this.m_ShowNextSteps = value;
                RaisePropertyChanged("ShowNextSteps");
            }
        }

        public bool ShowSendTo
        {
            get
            {
                return m_ShowSendTo;
            }
            set
            {
                this.m_ShowSendTo = value;
                RaisePropertyChanged("ShowSendTo");
            }
        }

        public bool ShowComment
        {
            get
            {
                return m_ShowComment;
            }
            set
            {
                this.m_ShowComment = value;
                RaisePropertyChanged("ShowComment");
            }
        }

        public string HelpText
        {
            get
            {
                return m_HelpText;
            }
            set
            {
                this.m_HelpText = value;
                RaisePropertyChanged("HelpText");
            }
        }

        public bool CommentMandatory
        {
            get
            {
                return m_CommentMandatory;
            }
            set
            {
                this.m_CommentMandatory = value;
                RaisePropertyChanged("CommentMandatory");
            }
        }

        #endregion

        /// <summary>
        /// This is true when the transition asks for next steps, or when the count is not exactly
        /// one and AllAvailableStatesSameParallel is false. For example, two non-parallel states
        /// show the picker, while one state hides it unless ShowNextSteps is set.
        /// </summary>
        public bool ShowStepSelection
        {
            get
            {
                return ShowNextSteps || (NextStates.Count != 1 && !Wizard.Workflow.AllAvailableStatesSameParallel());
            }
        }

        public bool HasNoPossibleNextState
        {
            get
            {
                return NextStates.Count == 0;
            }
        }

        /// <summary>
        /// States that AllAvailableStatesSameParallel reports together count as a single choice.
        /// With two or more states exactly one of this and HasMultiplePossibleNextStates holds;
        /// with one state, only this does.
        /// </summary>
        public bool HasSinglePossibleNextState
        {
            get
            {
                return NextStates.Count == 1 || Wizard.Workflow.AllAvailableStatesSameParallel();
            }
        }

        public bool HasMultiplePossibleNextStates
        {
            get
            {
                return NextStates.Count > 1 && !Wizard.Workflow.AllAvailableStatesSameParallel();
            }
        }

        /// <summary>
        /// Returns an empty string, rather than throwing, when there are no next states.
        /// </summary>
        public string FirstStateName
        {
            get
            {
                if (NextStates.Count == 0)
                    return string.Empty;

                return NextStates[0].StateNameFormatted;
            }
        }

        /// <summary>
        /// Every assignment first clears the chosen user and group to Guid.Empty and resets the
        /// heading. Null hides send-to and comment, then returns, leaving the next-steps flag, help
        /// text and page text as they were.
        /// </summary>
        public StateTransition NextStateTransition
        {
            get
            {
                return m_NextStateTransition;
            }
            set
            {
                m_NextStateTransition = value;
                SetNextSelectedUser(Guid.Empty);
                SetNextSelectedGroup(Guid.Empty);
                SendToHeading = Resources.Strings.SendTo;

                if (m_NextStateTransition == null)
                {
                    this.ShowSendTo = false;
                    this.ShowComment = false;
                    return;
                }
                else
                {
                    Wizard.Workflow.DefaultComment = Cybevex.QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(m_NextStateTransition.StateTransitionModel.DefaultComment, Wizard);
                    // Comments reads the workflow's comment, so the notification is raised here
                    // after the default comment is set.
                    RaisePropertyChanged("Comments");

                    if (m_NextStateTransition.StateTransitionModel.SendToType == Cybevex.QAWizard.Design.StateTransitionSendToType.Specified)
                    {
                        SendToIsSearch = false;
                        HasSearched = false;
                        SendToHeading = Resources.Strings.SendTo;
                        // A SendTo value not listed leaves SendToDisplayText as the previous
                        // transition set it.
                        switch (m_NextStateTransition.StateTransitionModel.SendTo)
                        {
                            case StateTransitionSendTo.Creator:
                                SendToDisplayText = Resources.Strings.Creator;
                                break;
                            case StateTransitionSendTo.Previous:
                                SendToDisplayText = Resources.Strings.PreviousUserOrGroup;
                                break;
                            case StateTransitionSendTo.User:
                                SendToDisplayText = m_NextStateTransition.StateTransitionModel.SendToName;
                                break;
                            case StateTransitionSendTo.Group:
                                SendToDisplayText = m_NextStateTransition.StateTransitionModel.SendToName;
                                break;
                            case StateTransitionSendTo.CurrentUser:
                                SendToDisplayText = Resources.Strings.CurrentUser;
                                break;
                        }
                    }
                    else if (m_NextStateTransition.StateTransitionModel.SendToType == Cybevex.QAWizard.Design.StateTransitionSendToType.Search)
                    {
                        // This searches for a user unless SendTo is Group, in which case a group
                        // is picked instead; the restrict group is copied from the model.
                        SendToIsSearch = true;
                        SendToIsSearchForUser = true;
                        SendToHeading = Resources.Strings.SearchForUser;
                        if (m_NextStateTransition.StateTransitionModel.SendTo == StateTransitionSendTo.Group)
                        {
                            SendToIsSearchForUser = false;
                            SendToHeading = Resources.Strings.SelectNextGroupToAssign;
                        }

                        SendToSearchRestrictGroup = m_NextStateTransition.StateTransitionModel.SendToRestrictGroup;
                    }
                    else if (m_NextStateTransition.StateTransitionModel.SendToType == Cybevex.QAWizard.Design.StateTransitionSendToType.QuestionReference)
                    {
                        SendToIsSearch = false;
                        HasSearched = false;
                        SendToHeading = Resources.Strings.SendTo;

                        object answerValue = Wizard.GetWorkflowQuestionReferenceValue(m_NextStateTransition.StateTransitionModel.QuestionGuid, m_NextStateTransition.StateTransitionModel.AnswerGuid);
                        // A null referenced answer leaves the previous display text in place.
                        if (answerValue != null)
                        {
                            SendToDisplayText = answerValue.ToString();
                        }
                    }

                    this.ShowNextSteps = m_NextStateTransition.StateTransitionModel.ShowNextSteps;
                    // Search transitions always show the send-to area, whatever the model's
                    // ShowSendTo says.
                    this.ShowSendTo = SendToIsSearch || m_NextStateTransition.StateTransitionModel.ShowSendTo;
                    this.ShowComment = m_NextStateTransition.StateTransitionModel.ShowComment;

                    this.PageViewModel.PageName = Cybevex.QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(m_NextStateTransition.StateTransitionModel.PageTitle, Wizard, null, Resources.Strings.Finish);
                    this.HelpText = Cybevex.QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(m_NextStateTransition.StateTransitionModel.HelpText, Wizard);

                    this.CommentMandatory = m_NextStateTransition.StateTransitionModel.CommentMandatory;

                    // An empty or null SubmitButtonText falls back to the localized Submit text.
                    this.PageViewModel.GenerateText = string.IsNullOrEmpty(m_NextStateTransition.StateTransitionModel.SubmitButtonText) ?
                        Resources.Strings.Submit :
                        m_NextStateTransition.StateTransitionModel.SubmitButtonText;
                }
            }
        }

        /// <summary>
        /// The choice is stored on the workflow before the lookup because the Find predicate reads
        /// Workflow.NextSelectedState, not the parameter. nextState must be the target of one of
        /// the current state's transitions. When that transition hides the comment, an already
        /// entered comment is cleared. Null clears the transition.
        /// </summary>
        public void SelectNextState(WorkflowState nextState)
        {
            Wizard.Workflow.NextSelectedState = nextState;

            if (nextState == null)
            {
                NextStateTransition = null;
            }
            else
            {
                StateTransition newStateTransition = Wizard.Workflow.CurrentState.Transitions.Find(s => s.StateId == Wizard.Workflow.NextSelectedState.Id);

                if (!newStateTransition.StateTransitionModel.ShowComment)
                    Wizard.Workflow.Comment = null;

                NextStateTransition = newStateTransition;
            }
        }

        /// <summary>
        /// This writes straight to the workflow; the NextStateTransition setter calls it, and
        /// SetNextSelectedGroup, with Guid.Empty to drop an earlier choice.
        /// </summary>
        public void SetNextSelectedUser(Guid userGuid)
        {
            Wizard.Workflow.NextSelectedUser = userGuid;
        }

        public void SetNextSelectedGroup(Guid groupGuid)
        {
            Wizard.Workflow.NextSelectedGroup = groupGuid;
        }

        /// <summary>
        /// Picks a default transition in priority order. A stored selection still among
        /// AvailableNextStates wins. Otherwise, with one next state or
        /// AllAvailableStatesSameParallel true, the transition to the first state is used; failing
        /// both, none. For example, NextStates [A, B] with no selection and parallel states selects
        /// A. Unlike SelectNextState, this never clears the comment.
        /// </summary>
        internal void SetNextStateTransition()
        {
            if (Wizard.Workflow.NextSelectedState != null &&
                            Wizard.Workflow.AvailableNextStates.Contains(Wizard.Workflow.NextSelectedState))
            {
                NextStateTransition = Wizard.Workflow.CurrentState.Transitions.Find(s => s.StateId == Wizard.Workflow.NextSelectedState.Id);
            }
            else if (NextStates.Count == 1 || Wizard.Workflow.AllAvailableStatesSameParallel())
            {
                NextStateTransition = Wizard.Workflow.CurrentState.Transitions.Find(s => s.StateId == NextStates[0].Id);
            }
            else
            {
                NextStateTransition = null;
            }
        }
    }
}

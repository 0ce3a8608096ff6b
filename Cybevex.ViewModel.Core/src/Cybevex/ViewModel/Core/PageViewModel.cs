/*
 * Builds the display state for one step of a wizard session: either a question page or the
 * finish/workflow page that follows the last page. The constructor reads the session, binds the
 * page or prepares the finish prompt and workflow choices, and for question pages calls
 * CheckShowNext. CheckShowNext uses HasAnotherPage and LastVisiblePageNumber to choose between
 * Next and Generate, and reads the workflow for the transition and its submit text. Repeat
 * properties read the bound Page's rows and limits live, and the repeat actions forward to that
 * Page. The Next and Generate getters read the session's project type, so Wizard must be set
 * before they are read.
 */
using System;
using System.Linq;
using Talrarix.ViewModel;
using Cybevex.Common;
using Cybevex.Model;
using QAWizard = Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using System.ComponentModel;
using System.Collections.ObjectModel;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.ViewModel.Core
{
    /// <summary>
    /// View model for one wizard page, or for the finish/workflow page when the page number equals
    /// the page count.
    /// </summary>
    public class PageViewModel : ViewModelBase
    {
        private string m_ValidationMessage;
        /// <summary>
        /// Raw flags as last set; the public ShowNext, ShowGenerate and ShowGenerateTop getters
        /// also hide them for Dashboard projects.
        /// </summary>
        private bool m_ShowNext;
        /// <summary>
        /// Set only by the session constructor and read by HasAnotherPage; with the parameterless
        /// constructor it stays 0.
        /// </summary>
        private int m_PageNumber;
        private bool m_ShowGenerate;
        private bool m_ShowGenerateTop;
        private string m_GenerateText;
        private bool m_IsFinishOrWorkflowPage;

        public QAWizard.WizardSession Wizard { get; set; }
        public string PageName { get; set; }
        public bool ShowPreview { get; set; }
        public bool ShowSave { get; set; }
        public bool ShowBack { get; set; }
        public bool ShowResume { get; set; }
        public bool ShowReassign { get; set; }
        public Guid InProgressAnswerFile { get; set; }
        /// <summary>
        /// Copied from the session's page index when this view model is built.
        /// </summary>
        public int CurrentIndex { get; set; }
        public bool HasWorkflow { get; set; }
        public QAWizard.Page Page { get; set; }
        /// <summary>
        /// Reads through to the session on each access, so Wizard must be non-null.
        /// </summary>
        public bool LogInteractions { get { return Wizard.LogInteractions; } }
        public bool IsRepeated { get; set; }
        /// <summary>
        /// Set from the row count when a repeated page is built; CanDeleteRepeatedInstance uses
        /// this stored number, while IsMaximumRepeatsReached and IsMinimumRepeatsReached count
        /// Page.Rows each time they are read.
        /// </summary>
        public int RepeatCount { get; set; }
        public bool IsRepeatAdd { get; set; }
        /// <summary>
        /// The parameterless constructor sets this to -1 and repeated pages set it from the
        /// session; the session constructor does not chain to the parameterless one, so on other
        /// pages it keeps the default 0.
        /// </summary>
        public int CurrentRepeatIndex { get; set; }
        public AnswerFilePromptViewModel AnswerFilePromptViewModel { get; set; }
        /// <summary>
        /// Set from Page.IsRepeatUnlocked on repeated pages; it gates add, fill-down and delete
        /// together.
        /// </summary>
        public bool CanModifyRepeat { get; set; }
        public WorkflowViewModel WorkflowViewModel { get; set; }
        public bool ShowProviderSave { get; set; }
        public bool ShowSavedMessage { get; set; }
        public bool ShowTempUserSavedMessage { get; set; }
        public bool ShowTaskCompletedMessage { get; set; }
        public bool HasReassigned { get; set; }
        public bool ScrollToTop { get; set; }
        public bool HasValidationChanged { get; set; }
        public string PageListJson { get; set; }
        public bool ValidationSetFocus { get; set; }
        public bool IsGuest { get; set; }
        public bool IsTemporaryUser { get; set; }
        public string QueryString { get; set; }
        public bool HasSaved { get; set; }
        public string LogOffUrl { get; set; }
        public string MainPageWidth { get; set; }

        public string GenerateText
        {
            get
            {
                return m_GenerateText;
            }
            set
            {
                // This setter raises its change event even when the value is unchanged, unlike the
                // other notifying setters here.
                m_GenerateText = value;
                RaisePropertyChanged("GenerateText");
            }
        }

        /// <summary>
        /// A MaximumRepeats of zero means no limit; otherwise the limit is reached once the row
        /// count meets or passes it, e.g. max 5 with 5 rows.
        /// </summary>
        public bool IsMaximumRepeatsReached
        {
            get
            {
                if (Page != null)
                {
                    // With no page, or a limit of 0, the result is false whatever the row count.
                    int max = Page.MaximumRepeats;
                    if (max != 0 && Page.Rows.Count >= max)
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        public bool ShowFillDownButton
        {
            get
            {
                // Fill-down adds a row, so it is hidden once the maximum is reached, just like the
                // add button.
                return (Page != null && Page.PageModel.ShowFillDownButton && !IsMaximumRepeatsReached && CanModifyRepeat);
            }
        }

        public bool AddRepeatVisible
        {
            get 
            { 
                // Unlike ShowFillDownButton this has no Page null check; with no page
                // IsMaximumRepeatsReached is false, so the result is just CanModifyRepeat.
                return (!IsMaximumRepeatsReached && CanModifyRepeat);
            }
        }

        /// <summary>
        /// A MinimumRepeats of zero means no minimum; with a minimum of 2, two or fewer rows count
        /// as reached.
        /// </summary>
        public bool IsMinimumRepeatsReached
        {
            get
            {
                if (Page != null)
                {
                    int minimumVisibleRows = Page.MinimumRepeats;
                    // With 0 rows and a minimum of 1 this also counts as reached.
                    if (minimumVisibleRows != 0 && Page.Rows.Count <= minimumVisibleRows)
                    {
                        return true;
                    }
                }

                return false;
            }
        }

        public string ValidationMessage
        {
            get { return m_ValidationMessage; }
            set 
            {
                // Only a real change raises the event, so assigning the same text again does not
                // refresh the view.
                if (m_ValidationMessage != value)
                {
                    m_ValidationMessage = value;
                    RaisePropertyChanged("ValidationMessage");
                }
            }
        }

        public string LastValidationMessage
        {
            get
            {
                // Reads the page's message live, while ValidationMessage is copied from the
                // session at construction.
                if (Page == null)
                {
                    return null;
                }

                return Page.LastValidationMessage;
            }
        }

        public QAWizard.RepeatRow CurrentRow
        {
            get
            {
                // Finish and workflow pages never set Page, so they get null here.
                if (Page == null)
                {
                    return null;
                }

                // Indexes Rows by the session's current repeat index, so that index must be valid
                // for this page.
                return Page.Rows[Wizard.CurrentPageRepeatIndex];
            }
        }

        /// <summary>
        /// Next and Generate are always hidden for Dashboard projects, whatever was set.
        /// </summary>
        public bool ShowNext
        {
            get 
            {
                return (m_ShowNext && Wizard.WizardModel.TypeId != Model.ProjectType.Dashboard);
            }
            set
            {
                if (m_ShowNext != value)
                {
                    m_ShowNext = value;
                    // ShowNavigation depends on this value, so its change is raised too.
                    RaisePropertyChanged("ShowNavigation");
                    RaisePropertyChanged("ShowNext");
                }
            }
        }

        public bool IsFinishOrWorkflowPage
        {
            get
            {
                return m_IsFinishOrWorkflowPage;
            }
            set
            {
                if (m_IsFinishOrWorkflowPage != value)
                {
                    m_IsFinishOrWorkflowPage = value;
                    RaisePropertyChanged("IsFinishOrWorkflowPage");
                }
            }
        }
        
        public bool ShowNavigation
        {
            get
            {
                // Uses the public getters, so in a Dashboard project only ShowBack can make this
                // true.
                return ShowGenerate || ShowNext || ShowBack;
            }
        }

        public bool ShowGenerate 
        {
            get 
            {
                return (m_ShowGenerate &&  Wizard.WizardModel.TypeId != Model.ProjectType.Dashboard); 
            }
            set
            {
                if (m_ShowGenerate != value)
                {
                    m_ShowGenerate = value;
                    RaisePropertyChanged("ShowGenerate");
                    // ShowNavigation reads ShowGenerate, so both are raised.
                    RaisePropertyChanged("ShowNavigation");
                }
            }
        }

        public bool ShowGenerateTop 
        {
            get 
            {
                return (m_ShowGenerateTop && Wizard.WizardModel.TypeId != Model.ProjectType.Dashboard); 
            }
            set 
            {
                if (m_ShowGenerateTop != value)
                {
                    m_ShowGenerateTop = value;
                    // ShowNavigation ignores the top button, so only this property is raised.
                    RaisePropertyChanged("ShowGenerateTop");
                }
            }
        }

        /// <summary>
        /// The last remaining instance can never be deleted.
        /// </summary>
        public bool CanDeleteRepeatedInstance
        {
            get
            {
                // E.g. with 2 rows on an unlocked repeat this is true; with 1 row it is false.
                return (RepeatCount > 1 && CanModifyRepeat);
            }
        }

        public string StateProviderCustomUI { get; set; } = "''";

        public PageViewModel()
        {
            CurrentRepeatIndex = -1;
        }

        /// <summary>
        /// A page number equal to Pages.Count stands for the finish or workflow page; any smaller
        /// number indexes a question page.
        /// </summary>
        public PageViewModel(QAWizard.WizardSession wizard, int pageNumber, string defaultFinishText, bool isGuest, bool isTemporaryUser, bool isNativeApp = false)
        {
            Wizard = wizard;
            m_PageNumber = pageNumber;
            InProgressAnswerFile = wizard.InProgressAnswerFileGuid;
            CurrentIndex = wizard.CurrentPageIndex;
            HasWorkflow = wizard.Workflow.WorkflowModel.HasWorkflow;

            // The configured text may contain answer references and is evaluated against the
            // session, with the localized Submit text as fallback; CheckShowNext can later replace
            // it.
            GenerateText = QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(wizard.WizardModel.GenerateButtonText, wizard, null, Resources.Strings.Submit, false);
            IsGuest = isGuest;
            IsTemporaryUser = isTemporaryUser;

            if (pageNumber == wizard.Pages.Count)
            {
                // On the finish page Back depends only on whether an earlier page exists.
                ShowBack = (wizard.PreviousPage(pageNumber) != -1);

                // The finish page is shown if it is enabled and there is no workflow or the
                // current state is outside a parallel section, or if a workflow has a next state
                // other than finish.
                if (wizard.WizardModel.FinishPageVisible
                    && (!wizard.Workflow.WorkflowModel.HasWorkflow || wizard.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid == Guid.Empty)
                    || (wizard.Workflow.WorkflowModel.HasWorkflow && !wizard.Workflow.IsNextStateFinish()))
                {
                    // Reached when the finish page is enabled and there is no workflow or the
                    // state is outside a parallel section, or when a workflow's next state is not
                    // finish; e.g. finish enabled, workflow in a parallel section and next state
                    // finish gives false on both sides, so only Back and GenerateText are set and
                    // IsFinishOrWorkflowPage stays false.
                    IsFinishOrWorkflowPage = true;
                    PageName = QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(wizard.WizardModel.FinishTitle, wizard, null, defaultFinishText, false);
                    // BottomMiddle_Default shows only the bottom button, TopRight only the top
                    // one, and Both shows each.
                    ShowGenerate = (wizard.WizardModel.GenerateButtonLocation == GenerateButtonLocation.BottomMiddle_Default || wizard.WizardModel.GenerateButtonLocation == GenerateButtonLocation.Both);
                    ShowGenerateTop = (wizard.WizardModel.GenerateButtonLocation == GenerateButtonLocation.Both || wizard.WizardModel.GenerateButtonLocation == GenerateButtonLocation.TopRight);
                    ShowNext = false;
                    ShowPreview = false;
                    ShowSave = false;
                    // Copied once from the session, so a later session message does not appear
                    // here unless set again.
                    ValidationMessage = wizard.LastValidationMessage;

                    // A pending workflow transition replaces the finish prompt, so the method
                    // returns before any file-name setup.
                    if (wizard.Workflow.WorkflowModel.HasWorkflow && !wizard.Workflow.IsNextStateFinish())
                    {
                        // The workflow view model keeps a back-reference to this page view model
                        // and the session.
                        WorkflowViewModel = new WorkflowViewModel
                        {
                            Wizard = wizard,
                            PageViewModel = this,
                            NextStates = wizard.Workflow.AvailableNextStates,
                            IsNativeApp = isNativeApp
                        };

                        foreach (var state in WorkflowViewModel.NextStates)
                        {
                            // State names may contain answer references, so each is evaluated into
                            // its formatted display name.
                            state.StateNameFormatted = QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(state.WorkflowStateModel.Name, wizard, null, false);
                        }
                        WorkflowViewModel.SetNextStateTransition();
                        return;
                    }
                    else
                    {
                        // The project group may be null; it is only used for the finish message,
                        // which is then left unset.
                        var projectGroup = ServiceLocator.Current.GetInstance<IDataService>().GetProjectGroup(wizard.ProjectGroupGuid);

                        var allDocumentDisplayNames = wizard.DocumentUserEnteredNames;
                        var wizardDocumentDisplayNames = wizard.DocumentDisplayNamesChangeable();
                        // User-entered names are seeded from the changeable document names the
                        // first time, and stored back only when there are any.
                        if (allDocumentDisplayNames == null)
                        {
                            // First visit: the changeable default names become the user-entered
                            // names, e.g. two documents are stored and both listed with their
                            // defaults.
                            allDocumentDisplayNames = wizardDocumentDisplayNames;
                            if (allDocumentDisplayNames.Count > 0)
                            {
                                // With no changeable documents nothing is stored, so the session's
                                // names stay null and the loop below runs zero times.
                                wizard.DocumentUserEnteredNames = allDocumentDisplayNames;
                            }
                        }

                        AnswerFilePromptViewModel = new AnswerFilePromptViewModel();
                        AnswerFilePromptViewModel.Wizard = Wizard;
                        // Save on the finish prompt follows the project's AllowSave setting.
                        AnswerFilePromptViewModel.ShowSave = Wizard.WizardModel.AllowSave;
                        if (projectGroup != null && !string.IsNullOrEmpty(projectGroup.FinishText))
                        {
                            AnswerFilePromptViewModel.Message = QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(projectGroup.FinishText, wizard, null, false);
                        }
                        AnswerFilePromptViewModel.Filenames = new ObservableCollection<FileAnswerFilePromptViewModel>();

                        // The list follows the changeable documents, so a stored name whose
                        // document is no longer changeable is kept but not shown.
                        foreach (Guid documentId in wizardDocumentDisplayNames.Keys)
                        {
                            // Documents added since names were first stored get their default
                            // name, so every listed file has a value.
                            if (!allDocumentDisplayNames.Keys.Contains(documentId))
                            {
                                allDocumentDisplayNames.Add(documentId, wizardDocumentDisplayNames[documentId]);
                            }

                            // Value shows the user's name for the file, and the tooltip shows its
                            // default name in the bracket format.
                            AnswerFilePromptViewModel.Filenames.Add(new FileAnswerFilePromptViewModel  {
                                    Id = documentId, 
                                    Value = allDocumentDisplayNames[documentId], 
                                    Tooltip = string.Format(Resources.Strings.FileNameBrackets, wizardDocumentDisplayNames[documentId] ),
                                    Wizard = Wizard});
                        }
                    }
                }
            }
            else
            {
                IsFinishOrWorkflowPage = false;
                // Here pageNumber must index an existing page; only numbers below the page count
                // reach this branch.
                Page = wizard.Pages[pageNumber];
                PageName = Page.NameFormatted;
                ShowPreview = wizard.WizardModel.AllowPreview;
                // Back also appears inside a repeated page after its first row, even when no
                // earlier page exists.
                ShowBack = ((wizard.PreviousPage(pageNumber) != -1) || (Page.PageModel.IsRepeated && wizard.CurrentPageRepeatIndex > 0));
                ShowSave = Wizard.WizardModel.AllowSave;
                // Resume and Reassign are offered only when their configured text is non-empty.
                ShowResume = !string.IsNullOrEmpty(wizard.WizardModel.TemporaryUserSaveSettings.ResumeText);
                ShowReassign = !string.IsNullOrEmpty(wizard.WizardModel.TemporaryUserSaveSettings.ReassignText);
                ValidationMessage = wizard.LastValidationMessage;
                // CheckShowNext reads Page and the session's repeat index directly, so it does not
                // depend on the repeat fields set below.
                CheckShowNext();
                
                IsRepeated = Page.PageModel.IsRepeated;
                if (IsRepeated)
                {
                    RepeatCount = Page.Rows.Count;
                    // Add is offered only on the last row, e.g. index 2 of 3 rows.
                    IsRepeatAdd = (wizard.CurrentPageRepeatIndex + 1 == Page.Rows.Count);
                    CurrentRepeatIndex = wizard.CurrentPageRepeatIndex;
                    // Add, fill-down and delete are all governed by the page's unlock state.
                    CanModifyRepeat = Page.IsRepeatUnlocked;
                }
            }
        }

        /// <summary>
        /// Returns -1 when no page is visible.
        /// </summary>
        int LastVisiblePageNumber(QAWizard.WizardSession wizard)
        {
            // Scans from the end, so the first visible page found is the last one; e.g. with four
            // pages where page 3 is hidden it returns 2.
            for (int i = wizard.Pages.Count - 1; i >= 0; i--)
            {
                if (wizard.Pages[i].IsVisible)
                {
                    return i;
                }
            }

            return -1;
        }

        public virtual void OnAddRepeatedInstance(int insertIndex)
        {
            // These forward to Page, which is null on the finish page, and raise no change events,
            // so repeat-limit properties are not refreshed here.
            Page.AddRepeatedInstance(insertIndex);
        }

        public virtual void OnDeleteRepeatInstance(int index)
        {
            Page.RemoveRepeatedInstance(index);
        }

        public virtual void OnFillDown(int index)
        {
            Page.CopyRepeatedInstance(index);
        }

        public override INotifyPropertyChanged VisibilityChangedSource()
        {
            // Returns no source, whereas the section view model returns its Section.
            return null;
        }

        /// <summary>
        /// Despite its name, this returns false only on the last visible page when it is not
        /// repeated or is on its final row.
        /// </summary>
        protected bool HasAnotherPage()
        {
            bool isFinished = true;

            // E.g. on the last visible page, repeated with 3 rows, row index 1 gives true because
            // rows remain, and index 2 gives false; any earlier page gives true.
            if (m_PageNumber == LastVisiblePageNumber(Wizard))
            {
                if (!Page.PageModel.IsRepeated || Wizard.CurrentPageRepeatIndex + 1 == Page.Rows.Count)
                {
                    isFinished = false;
                }
            }

            return isFinished;
        }

        /// <summary>
        /// Resets to Next-only first; Generate appears only on the last page, depending on the
        /// workflow.
        /// </summary>
        public void CheckShowNext()
        {
            ShowNext = true;
            ShowGenerate = false;
            // Resets to Next only, so each call starts from the same state before the last-page
            // rules apply.
            ShowGenerateTop = false;

            // In a read-only session the last page shows neither Next nor Generate.
            if (Wizard.ReadOnly && !HasAnotherPage())
            {
                //Read-only pages have no hide conditions
                ShowNext = false;
                return;
            }

            // Check workflow transitions
            if (!Wizard.Workflow.HasVisibleTransitionPage() 
                && !HasAnotherPage())
            {
                // Only the last page reaches this block, and only when the workflow has no visible
                // transition page; otherwise Next stays shown and Generate hidden.
                bool showControls = true;
                QAWizard.StateTransition lastTransition = null;
                // When a workflow is leaving this state, controls follow the selected or single
                // transition rather than the finish-page settings.
                if (Wizard.Workflow.WorkflowModel.HasWorkflow)
                {
                    // A finish next state outside a parallel section keeps showControls true and
                    // leaves lastTransition null, so the finish-page rules decide.
                    if (Wizard.Workflow.IsNextStateFinish() && Wizard.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid == Guid.Empty)
                    {
                        // Finish state - using standard finish page logic for hiding
                    }
                    else
                    {
                        showControls = false;
                        // A user-chosen state is used only while it is still among the available
                        // states.
                        if (Wizard.Workflow.NextSelectedState != null
                            && Wizard.Workflow.AvailableNextStates.Contains(Wizard.Workflow.NextSelectedState))
                        {
                            lastTransition = Wizard.Workflow.CurrentState.Transitions.FirstOrDefault(s => s.StateId == Wizard.Workflow.NextSelectedState.Id);
                        }
                        else if (Wizard.Workflow.AvailableNextStates.Count == 1
                            || Wizard.Workflow.AllAvailableStatesSameParallel())
                        {
                            // With exactly one available state, or all in the same parallel
                            // section, the first state's transition supplies the button text.
                            lastTransition = Wizard.Workflow.CurrentState.Transitions.FirstOrDefault(s => s.StateId == Wizard.Workflow.AvailableNextStates[0].Id);
                        }
                        else
                        {
                            // With several distinct choices and none selected, Generate stays
                            // hidden below unless the next state is finish.
                            lastTransition = null;
                        }
                    }
                }

                // Don't need to check hide/disable conditions for finish page, because they are always evaluated in IsVisible
                if (showControls && !Wizard.FinishPageConditions.CheckCondition(false))
                {
                    // Failed finish-page conditions hide Next and leave Generate hidden, since
                    // this branch skips the Generate setup; when conditions pass and the finish
                    // page is visible, Next stays and leads to that page.
                    ShowNext = false;
                }
                else if (!showControls || !Wizard.WizardModel.FinishPageVisible)
                {
                    // No finish page will follow, either because a workflow transition is leaving
                    // or the finish page is off, so Generate takes Next's place on this page.
                    ShowNext = false;
                    if (Wizard.Workflow.WorkflowModel.HasWorkflow
                        && lastTransition == null && !Wizard.Workflow.IsNextStateFinish())
                    {
                        ShowGenerate = false;
                        ShowGenerateTop = false;
                    }
                    else
                    {
                        ShowGenerate = (Wizard.WizardModel.GenerateButtonLocation == GenerateButtonLocation.BottomMiddle_Default || Wizard.WizardModel.GenerateButtonLocation == GenerateButtonLocation.Both);
                        ShowGenerateTop = (Wizard.WizardModel.GenerateButtonLocation == GenerateButtonLocation.Both
                            || Wizard.WizardModel.GenerateButtonLocation == GenerateButtonLocation.TopRight);
                    }
                }

                // A transition's own submit text takes precedence; Submit is the fallback when it
                // is empty.
                if (lastTransition == null)
                {
                    // Evaluated again so the text reflects the current answers each time this
                    // block runs; calls that skip the block keep the previous text.
                    GenerateText = QAWizard.AnswerExpressionBuilder.EvaluateValidReferences(Wizard.WizardModel.GenerateButtonText, Wizard, null, Resources.Strings.Submit, false);
                }
                else
                {
                    // A transition's own text is used as stored, without evaluating answer
                    // references.
                    GenerateText = string.IsNullOrEmpty(lastTransition.StateTransitionModel.SubmitButtonText) ? Resources.Strings.Submit : lastTransition.StateTransitionModel.SubmitButtonText;
                }
            }
        }

        public bool IsNamedRepeat
        {
            get
            {
                // Reads Page.PageModel, so these label properties need a bound question page.
                return !string.IsNullOrEmpty(Page.PageModel.RepeatName);
            }
        }

        public string RepeatAdd
        {
            get 
            {
                // The repeat name is placed into the localized pattern; an empty name still
                // formats.
                return string.Format(Resources.Strings.RepeatAdd, Page.PageModel.RepeatName);
            }
        }

        public string RepeatFillDown
        {
            get
            {
                return string.Format(Resources.Strings.RepeatFillDown, Page.PageModel.RepeatName);
            }
        }

        public string RepeatRemove
        {
            get
            {
                return string.Format(Resources.Strings.RepeatRemove, Page.PageModel.RepeatName);
            }
        }
    }
}

/*
 * Holds the runtime workflow of a wizard session. It wraps design-time states, transitions,
 * actions and escalations in runtime objects and tracks the current state, the chosen next state,
 * the recipient and the comment. From these it decides whether the session may move on and writes
 * or reads that choice as XML. The Workflow constructor builds every state, but SetCurrentState
 * must run before AvailableNextStates, IsValid or AutoSelectNextState, since they all dereference
 * CurrentState. AvailableNextStates re-evaluates transition conditions on every read, so results
 * follow the session's current answers. WizardLoadProperties carries the identity, answer files
 * and flags used to load a session.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Xml.Linq;
using Cybevex.Common;
using Cybevex.Model;
using Cybevex.QAWizard.Design;
using Microsoft.Practices.ServiceLocation;

namespace Cybevex.QAWizard
{
    /// <summary>
    /// Settings bag for loading a wizard, either starting from defaults or copied from a live
    /// session.
    /// </summary>
    public class WizardLoadProperties
    {
        public int UserId {get; set;}
        public Guid UserGuid { get; set; }
        public int UserGroupId { get; set; }
        public Guid UserGroupGuid { get; set; }
        public List<string> AnswerFiles { get; set; }
        public XDocument AnswerXml { get; set; }
        public Guid TaskListStateGuid { get; set; }
        public Guid WorkflowState { get; set; }
        public int CreatorId { get; set; }
        public bool PartialAnswerFile { get; set; }
        public Guid BusinessUnitGuid { get; set; }
        public Guid ProjectGroupGuid { get; set; }
        public Byte[] TenantKey { get; set; }
        public DateTime PublishedBy { get; set; }
        public bool ShowOptional { get; set; }
        public bool EnableCommentsPurge {get; set;}
        public bool ForceWorkflowLoad {get; set;}
        internal Wizard ProvidedModel { get; set; }
        public bool ReadOnly { get; set; }
        public bool HasAnalyticsLicense { get; set; }
        public TroubleshootingMode Troubleshooting { get; set; }

        /// <summary>
        /// AnswerFiles starts as an empty list so HasAnswerFile can test its count, and
        /// troubleshooting starts switched off.
        /// </summary>
        public WizardLoadProperties()
        {
            AnswerFiles = new List<string>();
            Troubleshooting = new TroubleshootingMode(TroubleshootingType.NoTroubleshooting);
        }

        /// <summary>
        /// Copies identity, business unit, current workflow position and display flags from the
        /// session; wiz.Workflow and its CurrentState must be non-null. AnswerXml, TenantKey,
        /// CreatorId and PublishedBy keep their defaults, and HasAnalyticsLicense comes from the
        /// session's LogInteractions flag.
        /// </summary>
        public WizardLoadProperties(WizardSession wiz)
        {
            AnswerFiles = new List<string>();
            UserGuid = wiz.UserGuid;
            UserId = wiz.UserID;
            UserGroupId = wiz.UserGroupID;
            UserGroupGuid = wiz.UserGroupGuid;
            TaskListStateGuid = wiz.Workflow.TaskListStateGuid;
            this.WorkflowState = wiz.Workflow.CurrentState.Id;
            BusinessUnitGuid = wiz.BusinessUnitGuid;
            ProjectGroupGuid = wiz.ProjectGroupGuid;
            ShowOptional = wiz.ShowOptional;
            ReadOnly = wiz.ReadOnly;
            EnableCommentsPurge = wiz.EnableCommentsPurge;
            HasAnalyticsLicense = wiz.LogInteractions;
            Troubleshooting = wiz.Troubleshooting;
        }

        /// <summary>
        /// Only the first file entry is checked, so a list of "" followed by "a.xml" yields false
        /// unless AnswerXml is set.
        /// </summary>
        public bool HasAnswerFile
        {
            get
            {
                return AnswerXml != null || (AnswerFiles != null && AnswerFiles.Count > 0 && !string.IsNullOrEmpty(AnswerFiles[0]));
            }
        }
    }

    /// <summary>
    /// Runtime wrapper for a design escalation; unlike StateTransition, it always builds a
    /// Condition, even when the model's conditions are null.
    /// </summary>
    [Serializable]
    public class Escalation
    {
        public Design.Escalation EscalationModel { get; set; }
        public Condition Conditions { get; set; }

        public Escalation(Design.Escalation model)
        {
            EscalationModel = model;
            Conditions = new Condition(model.Conditions);
        }
    }

    /// <summary>
    /// Runtime transition to another state, holding its condition and the runtime action tree built
    /// from the design transition.
    /// </summary>
    [Serializable]
    public class StateTransition
    {
        public Guid StateId { get; set; }
        public Condition Conditions { get; set; }
        public List<Action> Actions { get; set; }
        public Design.StateTransition StateTransitionModel { get; set; }

        /// <summary>
        /// Leaves StateTransitionModel null, so CreateActions needs an instance made by the
        /// model-based constructor.
        /// </summary>
        public StateTransition()
        {
            Actions = new List<Action>();
        }

        public StateTransition(Design.StateTransition model)
        {
            StateTransitionModel = model;
            StateId = model.StateId;
            Actions = new List<Action>();

            // Conditions stays null when the model has none, and AvailableNextStates treats such a
            // transition as always allowed.
            if (model.Conditions != null)
            {	
                Conditions = new Condition(model.Conditions);
            }
        }

		/// <summary>
		/// Builds runtime actions for each top-level design action and then their descendants. Each
		/// call appends, so calling twice doubles the Actions list.
		/// </summary>
		public void CreateActions(Design.Wizard wizardModel)
		{
			foreach (var transAction in StateTransitionModel.Actions)
			{
                var action = new Action(transAction, wizardModel);
				Actions.Add(action);
				LoadActionChildren(transAction, wizardModel, action);
			}
		}

		/// <summary>
		/// Depth-first recursion: each runtime child is constructed with its runtime parent and
		/// added to that parent's Children before its own children are loaded.
		/// </summary>
		private void LoadActionChildren(Design.Action designAction, Design.Wizard wizardModel, Action runtimeAction)
		{
			foreach (var action in designAction.Children)
		    {
			    var runtime = new Action(action, wizardModel, runtimeAction);
				runtimeAction.Children.Add(runtime);
				LoadActionChildren(action, wizardModel, runtime);
			}
		}
    }

    /// <summary>
    /// Runtime workflow for one session; the recipient, comment and next-state fields below are the
    /// user's pending transition choice.
    /// </summary>
    [Serializable]
    public class Workflow
    {
        private WorkflowState m_CurrentState;
        private string m_Comment;
        /// <summary>
        /// Explicit user pick, used by transitions that are not question-reference based; readable
        /// only through GetNextSelectedUser.
        /// </summary>
        private Guid m_NextSelectedUser = Guid.Empty;
        private Guid m_NextSelectedGroup = Guid.Empty;

        public List<WorkflowState> States { get; set; }

        public string DefaultComment { get; set; }

        /// <summary>
        /// Write-only; the value is read back through GetNextSelectedUser, which ignores it for
        /// question-reference transitions.
        /// </summary>
        public Guid NextSelectedUser
        {
            set { m_NextSelectedUser = value; }
        }

        /// <summary>
        /// Resolves the recipient user. For QuestionReference sending to User, the referenced
        /// answer's text is searched within the session's business unit. Empty is returned when no
        /// question is set or no username matches. For QuestionReference sending to Creator, Empty
        /// is returned. Every other combination, including QuestionReference sending to Group,
        /// returns the stored pick.
        /// </summary>
        public Guid GetNextSelectedUser(WizardSession wizardResponses, StateTransition trans)
        {
            if (trans.StateTransitionModel.SendToType == Design.StateTransitionSendToType.QuestionReference
                && trans.StateTransitionModel.SendTo == Design.StateTransitionSendTo.User)
            {
                if (trans.StateTransitionModel.QuestionGuid != Guid.Empty)
                {
                    var searchValue = string.Empty;
                    var questionValue = wizardResponses.GetWorkflowQuestionReferenceValue(trans.StateTransitionModel.QuestionGuid, trans.StateTransitionModel.AnswerGuid, null);
                    if (questionValue != null)
                    {
                        searchValue = questionValue.ToString();
                    }

                    var users = ServiceLocator.Current.GetInstance<IDataService>().GetUsers(wizardResponses.BusinessUnitGuid, searchValue);
					// The service result is filtered again to an exact username, ignoring case,
					// and the first such user wins; an answer of "Admin" matches the username
					// "admin".
					var user = users.Where(u => string.Compare(u.Username, searchValue, StringComparison.OrdinalIgnoreCase) == 0).FirstOrDefault();
                    if (user != null)
                    {
						return user.UserGuid;
					}
                }
            }
            else if (trans.StateTransitionModel.SendToType == Design.StateTransitionSendToType.QuestionReference
                && trans.StateTransitionModel.SendTo == Design.StateTransitionSendTo.Creator)
            {
                return Guid.Empty;
            }
            else
            {
                return m_NextSelectedUser;
            }
            // Reached only for the question-reference user case when no question is configured or
            // no user matched.
            return Guid.Empty;
        }

        public Guid NextSelectedGroup
        {
            set { m_NextSelectedGroup = value; }
        }

        /// <summary>
        /// Same lookup for groups, matched by group name. There is no Creator branch, so any
        /// transition that is not QuestionReference sending to Group returns the stored group pick.
        /// </summary>
        public Guid GetNextSelectedGroup(WizardSession wizardResponses, StateTransition trans)
        {
            if (trans.StateTransitionModel.SendToType == Design.StateTransitionSendToType.QuestionReference
                && trans.StateTransitionModel.SendTo == Design.StateTransitionSendTo.Group)
            {
                        
                if (trans.StateTransitionModel.QuestionGuid != Guid.Empty)
                {
                    var searchValue = string.Empty;
                    var questionValue = wizardResponses.GetWorkflowQuestionReferenceValue(trans.StateTransitionModel.QuestionGuid, trans.StateTransitionModel.AnswerGuid, null);
                    if (questionValue != null)
                    {
                        searchValue = questionValue.ToString();
                    }

                    var groups = ServiceLocator.Current.GetInstance<IDataService>().GetGroups(wizardResponses.BusinessUnitGuid, searchValue);
                    var group = groups.Where(gr => string.Compare(gr.Name, searchValue, StringComparison.OrdinalIgnoreCase) == 0).FirstOrDefault();
                    if (group != null)
                    {
						return group.GroupGuid;
					}
                }
            }
            else
            {
                return m_NextSelectedGroup;
            }
            return Guid.Empty;
        }

        public Guid TaskListStateGuid { get; set; }
        public Guid NextTaskListStateGuid { get; set; }
        public Guid PreviousTaskListStateGuid { get; set; }

        public string LastValidationMessage { get; set; }

        public Design.Workflow WorkflowModel { get; set; }

        /// <summary>
        /// A null backing field means "use the default". Setting a value equal to DefaultComment
        /// clears the field, so the comment follows later DefaultComment changes: set "Approved"
        /// while the default is "Approved", change the default to "OK", and Comment returns "OK".
        /// </summary>
        public string Comment
        {
            get
            {
                if (m_Comment == null)
                {
                    return DefaultComment;
                }

                return m_Comment;
            }
            set
            {
                if (value == DefaultComment)
                {
                    m_Comment = null;
                }
                else
                {
                    m_Comment = value;
                }
            }
        }

        public WorkflowState CurrentState
        {
            get { return m_CurrentState; }
        }

        /// <summary>
        /// Builds a new list on each read, in transition order. It keeps transitions with no
        /// condition or whose CheckCondition(false) passes. Single throws if a target id is missing
        /// from States or appears there twice.
        /// </summary>
        public List<WorkflowState> AvailableNextStates
        {
            get
            {
                List<WorkflowState> states = new List<WorkflowState>();

                foreach (var state in CurrentState.Transitions)
                {
                    // Contains checks elsewhere rely on these being the same instances held in
                    // States, because WorkflowState does not override Equals.
                    if (state.Conditions == null || state.Conditions.CheckCondition(false))
                    {
                        var stateId = state.StateId;
                        states.Add(States.Single(s => s.Id == stateId));
                    }
                }

                return states;
            }
        }

        /// <summary>
        /// The user's chosen target. It is not cleared when conditions change, so callers check it
        /// against AvailableNextStates.
        /// </summary>
        public WorkflowState NextSelectedState { get; set; }

        public Workflow()
        {

        }

        /// <summary>
        /// States is only created when the model's States is non-null, but it is filled from
        /// FullStateList. Otherwise States stays null, GetStartState returns null and
        /// SetCurrentState(Guid) does nothing.
        /// </summary>
        public Workflow(Design.Workflow workflowModel)
        {
            WorkflowModel = workflowModel;
            if (workflowModel.States != null)
            {
                States = new List<WorkflowState>();

                foreach (var modelState in workflowModel.FullStateList)
                {
                    States.Add(new WorkflowState(modelState));
                }
            }
        }

        /// <summary>
        /// Single throws unless exactly one state's model is a start state.
        /// </summary>
        public WorkflowState GetStartState()
        {
            if (States == null)
            {
                return null;
            }
            
            return States.Single(s => s.WorkflowStateModel is Design.StartWorkflowState);
        }

        public void SetCurrentState()
        {
            m_CurrentState = GetStartState();
        }

        /// <summary>
        /// An unknown id leaves the current state unchanged without any error.
        /// </summary>
        public void SetCurrentState(Guid id)
        {
            if (States != null)
            {
                foreach (var state in States)
                {
                    if (state.Id == id)
                    {
                        m_CurrentState = state;
                        return;
                    }
                }
            }
        }

		/// <summary>
		/// True when the chosen state is a finish state that is still available, or when the only
		/// available state is a finish state. Inside a parallel section, it is also true when every
		/// available state is a finish. For example, two available finish states give true, while
		/// one finish plus one other state gives false.
		/// </summary>
		public bool IsNextStateFinish()
		{
			if (!WorkflowModel.HasWorkflow)
			{
				return false;
			}

			var nextStates = this.AvailableNextStates;
			if ((NextSelectedState != null && NextSelectedState.WorkflowStateModel is Design.FinishWorkflowState && nextStates.Contains(NextSelectedState)) ||
				(nextStates.Count == 1 && nextStates[0].WorkflowStateModel is Design.FinishWorkflowState))
			{
				return true;
			}

			if (nextStates.Count > 0 && CurrentState.WorkflowStateModel.ParallelSectionGuid != Guid.Empty)
			{
				foreach (var state in nextStates)
				{
					if (!(state.WorkflowStateModel is Design.FinishWorkflowState))
					{
						return false;
					}
				}

				return true;
			}

			return false;
		}

        /// <summary>
        /// Resets the message and picks the target: the explicit choice if there is one, otherwise
        /// the only state or the first of a same-section parallel set. Zero or several unrelated
        /// options fail with a prompt. Finish targets pass; otherwise the target, or every branch
        /// of a parallel section being entered, must pass ValidateTransition.
        /// </summary>
        public bool IsValid(WizardSession wizard)
        {
            LastValidationMessage = "";

			if (IsNextStateFinish())
            {
                return true;
            }

            WorkflowState nextState;
            if (NextSelectedState == null)
            {
                var nextStates = this.AvailableNextStates;
                if (nextStates.Count == 1 || AllAvailableStatesSameParallel())
                {
                    // Indexing is safe here because AllAvailableStatesSameParallel returns false
                    // for an empty list.
                    nextState = nextStates[0];
                }
                else
                {
                    if (nextStates.Count == 0)
                    {
                        LastValidationMessage = Resources.Strings.NoNextState;
                    }
                    else
                    {
                        LastValidationMessage = Resources.Strings.PleaseSelectNextState;
                    }

                    return false;
                }
            }
            else
            {
                // The explicit choice is used even if it is no longer among the available states.
                nextState = NextSelectedState;
            }

            if (nextState.WorkflowStateModel is Design.FinishWorkflowState)
            {
                return true;
            }

            // Entering a parallel section starts all its branches, so each available state in that
            // section must validate, not just the chosen one.
            if (nextState.WorkflowStateModel.ParallelSectionGuid != CurrentState.WorkflowStateModel.ParallelSectionGuid
              && this.WorkflowModel.IsEnteringParallel(CurrentState.WorkflowStateModel, nextState.WorkflowStateModel))
            {
                foreach (var state in AvailableNextStates)
                {
                    if (state.WorkflowStateModel.ParallelSectionGuid == nextState.WorkflowStateModel.ParallelSectionGuid)
                    {
                        if (!ValidateTransition(state, wizard))
                        {
                            return false;
                        }
                    }
                }
            }
            else
            {
                return ValidateTransition(nextState, wizard);
            }

            return true;
        }

		/// <summary>
		/// Decides whether the user needs a transition page. A forced path shows one only if some
		/// transition to those states has a visible finish page and the first target is not a
		/// finish. No options gives false, and several unrelated options give true so the user can
		/// choose.
		/// </summary>
		public bool HasVisibleTransitionPage()
		{
			if (!WorkflowModel.HasWorkflow)
			{
				return false;
			}
			
			var nextStates = AvailableNextStates;
			if (nextStates.Count == 1 || AllAvailableStatesSameParallel())
			{
				if (nextStates[0].WorkflowStateModel is Design.FinishWorkflowState)
				{
					return false;
				}

				foreach (var potentialState in nextStates)
				{
					// Single assumes exactly one transition from the current state to each target
					// and throws if two point to the same state.
					var trans = m_CurrentState.Transitions.Single(t => t.StateId == potentialState.Id);
					if (trans.StateTransitionModel.FinishPageVisible())
					{
						return true;
					}
				}
				return false;
			}
            else if (nextStates.Count == 0)
            {
                return false;
            }

			return true;
		}

        /// <summary>
        /// Writes nothing until a next state is chosen, and CurrentState must be set. At most one
        /// recipient attribute is written, with the user taking precedence over the group.
        /// </summary>
        internal void SerializeData(XElement xmlParent)
        {
            if (this.NextSelectedState != null)
            {
                XElement element = new XElement("Workflow");
				element.Add(new XAttribute("NextSelectedState", NextSelectedState.Id.ToString()));
                // The getter returns DefaultComment when no comment was set, so the default text
                // is saved; on reload, the setter turns it back into null if it still equals the
                // default.
                element.Add(new XAttribute("Comment", Comment ?? ""));
                element.Add(new XAttribute("CurrentState", CurrentState.Id.ToString()));
                element.Add(new XAttribute("TaskListStateGuid", this.TaskListStateGuid.ToString()));
                if (m_NextSelectedUser != Guid.Empty)
                {
                    element.Add(new XAttribute("NextSelectedUser", m_NextSelectedUser.ToString()));
                }
                else if (m_NextSelectedGroup != Guid.Empty)
                {
                    element.Add(new XAttribute("NextSelectedGroup", m_NextSelectedGroup.ToString()));
                }
                xmlParent.Add(element);
            }
        }

        /// <summary>
        /// A stored NextSelectedState is only restored if that id is still among the available
        /// states; otherwise the current selection is kept. A malformed GUID in any attribute makes
        /// the Guid constructor throw FormatException.
        /// </summary>
        internal void DeserializeData(XElement xmlWorkflowNode, bool forceLoad)
        {
            //If we have performed a restart, the startguid of the restarted task list will not be empty, so we need to check to see if we really have an answer for workflow and not restore that
            if (this.TaskListStateGuid == Guid.Empty || forceLoad)
            {
                if (xmlWorkflowNode.Attribute("NextSelectedState") != null)
                {
                    var xmlId = new Guid(xmlWorkflowNode.Attribute("NextSelectedState").Value);
                    WorkflowState state = AvailableNextStates.Find(s => s.Id == xmlId);
                    if (state != null)
                    {
                        NextSelectedState = state;
                    }
                }
                else if (xmlWorkflowNode.Attribute("NextSelectedStateName") != null)
                {
                    //For backwards compat with versions prior to 5.3
                    var xmlName = xmlWorkflowNode.Attribute("NextSelectedStateName").Value;
                    WorkflowState state = AvailableNextStates.Find(s => s.WorkflowStateModel.Name == xmlName);
                    if (state != null)
                    {
                        NextSelectedState = state;
                    }
                }

                if (xmlWorkflowNode.Attribute("Comment") != null)
                {
                    Comment = xmlWorkflowNode.Attribute("Comment").Value;
                }

                // Mirrors SerializeData, which writes at most one of the two recipient attributes.
                if (xmlWorkflowNode.Attribute("NextSelectedUser") != null)
                {
                    NextSelectedUser = new Guid(xmlWorkflowNode.Attribute("NextSelectedUser").Value);
                }
                else if (xmlWorkflowNode.Attribute("NextSelectedGroup") != null)
                {
                    NextSelectedGroup = new Guid(xmlWorkflowNode.Attribute("NextSelectedGroup").Value);
                }
            }
        }

        /// <summary>
        /// True when there is at least one option and all options share one ParallelSectionGuid.
        /// The section containing the current state must also list that section as parallel. For
        /// example, A and B both in section P, with the current section holding P, give true; B in
        /// Q gives false. A single option also goes through this check.
        /// </summary>
        public bool AllAvailableStatesSameParallel()
        {
            Guid? parallel = null;
            var nextStates = AvailableNextStates;
            if (nextStates.Count == 0)
            {
                return false;
            }

            foreach (var state in nextStates)
            {
                if (parallel != null)
                {
                    if (parallel != state.WorkflowStateModel.ParallelSectionGuid)
                    {
                        return false;
                    }
                }
                else
                {
                    parallel = state.WorkflowStateModel.ParallelSectionGuid;

                    // Only the first option's section is checked against the current section;
                    // later options are compared for equality only.
                    if (!this.WorkflowModel.GetSection(CurrentState.WorkflowStateModel.ParallelSectionGuid).HasParallelSection(parallel.Value))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Checks one target: recipients resolvable or configured as the send type requires, a
        /// comment when mandatory, and a parseable expiry-date answer for each active escalation.
        /// On failure it sets LastValidationMessage, except when the expiry answer is absent.
        /// </summary>
        public bool ValidateTransition(WorkflowState state, WizardSession wizard)
        {
            // Single throws if the current state has no transition to this state, or more than
            // one.
            var trans = m_CurrentState.Transitions.Single(t => t.StateId == state.Id);

            if (trans.StateTransitionModel.SendToType == Design.StateTransitionSendToType.Search ||
				trans.StateTransitionModel.SendToType == Design.StateTransitionSendToType.QuestionReference)
            {
                if (trans.StateTransitionModel.SendTo == Design.StateTransitionSendTo.User && 
                    GetNextSelectedUser(wizard, trans) == Guid.Empty)
                {
                    LastValidationMessage = Resources.Strings.PleaseSelectNextUser;
                    return false;
                }
                else if (trans.StateTransitionModel.SendTo == Design.StateTransitionSendTo.Group && 
                    GetNextSelectedGroup(wizard, trans) == Guid.Empty)
                {
                    LastValidationMessage = Resources.Strings.PleaseSelectNextGroup;
                    return false;
                }
            }
            else if (trans.StateTransitionModel.SendToType == Design.StateTransitionSendToType.Specified)
            {
                if (trans.StateTransitionModel.SendTo == Design.StateTransitionSendTo.User
                    && trans.StateTransitionModel.SendToUser == Guid.Empty)
                {
                    LastValidationMessage = Resources.Strings.PleaseSelectNextUser;
                    return false;
                }
                else if (trans.StateTransitionModel.SendTo == Design.StateTransitionSendTo.Group
                    && trans.StateTransitionModel.SendToGroup == Guid.Empty)
                {
                    LastValidationMessage = Resources.Strings.PleaseSelectNextGroup;
                    return false;
                }
            }

            if (trans.StateTransitionModel.CommentMandatory && string.IsNullOrEmpty(Comment))
            {
                LastValidationMessage = Resources.Strings.PleaseEnterAComment;
                return false;
            }

            // Escalations must be non-null, which the model-based WorkflowState constructor
            // guarantees and the parameterless one does not.
            foreach (var escalation in state.Escalations)
            {
                if (escalation.Conditions == null || escalation.Conditions.CheckCondition(false))
                {
                    if (escalation.EscalationModel.ExpiryDateQuestionReference != Guid.Empty)
                    {
                        var expiryDate = wizard.GetWorkflowQuestionReferenceValue(escalation.EscalationModel.ExpiryDateQuestionReference, escalation.EscalationModel.ExpiryDateAnswerReference, null);

                        // A missing expiry answer fails without setting a message, leaving
                        // LastValidationMessage as it was.
                        if (expiryDate == null)
                        {
                            return false;
                        }

                        DateTime expiry;
                        // TryParse uses the current culture, so the same answer text can parse
                        // under one culture and fail under another.
                        if (!DateTime.TryParse(expiryDate.ToString(), out expiry))
                        {
                            LastValidationMessage = Resources.Strings.AnExpiryDateHasNotBeenConfigured;
                            return false;
                        }
                    }
                }
            }

            return true;
        }

		/// <summary>
		/// Updates the next selected state and then tries to select if it's a forced path. Assumes
		/// there is no comment.
		/// </summary>
		/// <param name="wizardResponses"></param>
		/// <returns>True if a default transition can be selected.</returns>
		public bool AutoSelectNextState(WizardSession wizardResponses)
		{
			bool discard;
			return AutoSelectNextState(wizardResponses, out discard);
		}

        /// <summary>
        /// Acts on the session's Workflow rather than this instance. It returns true when there is
        /// no workflow or the current choice is still available. Otherwise it picks the first
        /// option when the path is forced. It returns false only when the user must choose.
        /// </summary>
        public bool AutoSelectNextState(WizardSession wizardResponses, out bool autoComment)
        {
            autoComment = false;

            if (wizardResponses.Workflow.WorkflowModel.HasWorkflow)
            {
                var nextStates = wizardResponses.Workflow.AvailableNextStates;
                
                //Set next state to first option if there is only one
                if (wizardResponses.Workflow.NextSelectedState == null || 
                    !nextStates.Contains(wizardResponses.Workflow.NextSelectedState))
                {
                    // The count check guarantees nextStates[0] exists, since
                    // AllAvailableStatesSameParallel is false for an empty list.
                    if (nextStates.Count == 1 || wizardResponses.Workflow.AllAvailableStatesSameParallel())
                    {
                        wizardResponses.Workflow.NextSelectedState = nextStates[0];

                        //If we ever get an option here, we still need to autoselect the first, so check the count
                        if (nextStates.Count == 1)
                        {
							// The default comment is only applied for a single option, not for a
							// parallel set.
							var state = wizardResponses.Workflow.CurrentState.Transitions.Find(s => s.StateId == wizardResponses.Workflow.NextSelectedState.Id);

                            //Set default comment if there is no comment already
                            if (string.IsNullOrEmpty(wizardResponses.Workflow.Comment))
                            {
                                autoComment = true;
                                // The transition's default comment is expanded against the
                                // session's answers. Because the setter maps a value equal to
                                // DefaultComment to null, such a result is stored as "use
                                // default".
                                wizardResponses.Workflow.Comment =
                                    AnswerExpressionBuilder.EvaluateValidReferences(
                                        state.StateTransitionModel.DefaultComment, wizardResponses, null, false);
                            }
						}

                        return true;
                    }

                    return false;
                }
            }

            return true;
        }
    }

    /// <summary>
    /// Runtime state mirroring a design state, with runtime transitions and escalations.
    /// </summary>
    [Serializable]
    public class WorkflowState
    {
        public Guid Id { get; set; }
        public List<StateTransition> Transitions { get; set; }
        public Design.WorkflowState WorkflowStateModel { get; set; }
        public List<Escalation> Escalations { get; set; }
        public string StateNameFormatted { get; set; }

        /// <summary>
        /// Leaves Escalations null, so ValidateTransition would throw when it iterates them.
        /// </summary>
        public WorkflowState()
        {
            Transitions = new List<StateTransition>();
        }

        public WorkflowState(Design.WorkflowState model)
        {
            WorkflowStateModel = model;
            Id = model.Id;
            Transitions = new List<StateTransition>();
            Escalations = new List<Escalation>();

            // Transitions are created without actions; CreateActions has to be called separately
            // to build them.
            foreach (var trans in model.Transitions)
            {
                Transitions.Add(new StateTransition(trans));
            }

            if (model.EscalationList != null && model.EscalationList.Count > 0)
            {
                foreach (var escalation in model.EscalationList)
                {
                    Escalations.Add(new Escalation(escalation));
                }
            }
        }

        /// <summary>
        /// Neither constructor sets StateNameFormatted, so this returns null until it is assigned.
        /// </summary>
        public override string ToString()
        {
            return StateNameFormatted;
        }
    }
}

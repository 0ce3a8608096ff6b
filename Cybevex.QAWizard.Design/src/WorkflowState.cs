using Cybevex.Model;
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// This Class defines what a workflow state looks like. End user can create
    /// any number of states required for their context
    /// </summary>
    [Serializable()]
    public class WorkflowState
    {
        /// <summary>
        /// Guid of the workflow state 
        /// </summary>
        public Guid Id { get; set; }

        /// <summary>
        /// Name of the state - Has to be unique within an workflow
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Indicates if the state is FIXED or user defined. 
        /// The finish and start states are fixed
        /// Users can define other states
        /// </summary>
        public bool IsFixedState { get; set; }

        /// <summary>
        /// Indicates if the current record can be cancelled 
        /// or if it has to be completed before the next stage of workflow
        /// </summary>
        public bool AllowCancellation { get; set; }

        /// <summary>
        /// Number of days for the task to become due 
        /// The notifications are sent out based on this information
        /// </summary>
        public int DueAfter { get; set; }

        /// <summary>
        /// Indicates if the DueAfter figure is calculated 
        /// based on work ing days taking public holidays into account or 
        /// if it should just be the straight days
        /// </summary>
        public bool WorkingDays { get; set; }


        /// <summary>
        /// Specifies a date as the due date
        /// </summary>
        public Guid DueDateQuestionReference { get; set; }

        /// <summary>
        /// Specifies the date as the due date
        /// </summary>
        public Guid DueDateAnswerReference { get; set; }

        /// <summary>
        /// The possible exits from the current state
        /// Eg: Approve, Reject etc
        /// </summary>
        public List<StateTransition> Transitions { get; set; }        

        /// <summary>
        /// The transition type 
        /// </summary>
        public StateTransitionType TransitionType {get;set;}

        /// <summary>
        /// List of escalations for the isntance of state
        /// </summary>
        public List<Escalation> EscalationList { get; set; }

        public WorkflowStateDueType DueType { get; set; }

        public Guid ParallelSectionGuid { get; set; }

        /// <summary>
        /// New states are single-transition, relative-due, and outside any parallel section. Both
        /// due-date references are Guid.Empty.
        /// </summary>
        public WorkflowState()
        {
            Transitions = new List<StateTransition>();
            TransitionType = StateTransitionType.Single;
            EscalationList = new List<Escalation>();
            DueDateQuestionReference = Guid.Empty;
            DueDateAnswerReference = Guid.Empty;
            DueType = WorkflowStateDueType.None;
            ParallelSectionGuid = Guid.Empty;
        }

        /// <summary>
        /// Returns Name, which may be null.
        /// </summary>
        public override string ToString()
        {
            return Name;
        }

    }
}

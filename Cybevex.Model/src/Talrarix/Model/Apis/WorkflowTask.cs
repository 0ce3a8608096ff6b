/*
 * Carries one workflow task between the task list API and its clients as plain settable properties
 * with no behaviour: the state's ids, dates, names and comment, who assigned it, its lock, and
 * which actions the client may take.
 */
using System;
using Cybevex.Model;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A workflow task as the task list API hands it out and takes it back.
    /// </summary>
    public class WorkflowTask
    {
        public Guid TaskListStateId { get; set; }
        public Guid PreviousTaskListStateGuid { get; set; }
        public Guid ProjectGroupGuid { get; set; }
        public Guid CurrentStateGuid { get; set; }
        public Guid RunID { get; set; }
        public DateTime DateCreatedUtc { get; set; }
        /// <summary>
        /// Nullable, so a task can have no due date.
        /// </summary>
        public DateTime? DateDueUtc { get; set; }
        public string Comment { get; set; }
        public string ProjectName { get; set; }
        public string StateName { get; set; }
        public string AssignedBy { get; set; }
        public string AssignedByName { get; set; }
        /// <summary>
        /// Typed as the enum here, whereas TaskListState keeps its assigned type as an int.
        /// </summary>
        public TaskListStateAssignedType AssignedType { get; set; }
        public Guid LockedByUserGuid { get; set; }
        public bool IsLockedBySomeoneElse { get; set; }
        public bool AllowUnlock { get; set; }
        public bool AllowReassign { get; set; }
        public bool AllowCancellation { get; set; }
    }
}

using Cybevex.Dal;
using System;

namespace Cybevex.Controller
{
    /// <summary>
    /// WorkflowController Class.
    /// </summary>
    public class WorkflowController
    {
        /// <summary>
        /// Workflow escalations the cleanup.
        /// </summary>
        /// <param name="taskListStateId">The task list state id.</param>
        /// <param name="clearCompleteOnly">if set to <c>true</c> [clear complete only].</param>
        public static void WorkflowEscalationCleanup(Guid taskListStateId, bool clearCompleteOnly)
        {
            // clearCompleteOnly is passed straight to the data layer, which decides what gets
            // removed.
            DataService.Instance().WorkflowEscalationCleanup(DbUtils.Conn(), taskListStateId, clearCompleteOnly);
        }

        /// <summary>
        /// Workflow users the by task list state GUID.
        /// </summary>
        /// <param name="taskListStateId">The task list state id.</param>
        /// <returns>User</returns>
        public static Guid WorkflowUserByTaskListStateGuid(Guid taskListStateId)
        {
            // Returns the GUID of the user for the task list state, not a user object.
            return DataService.Instance().WorkflowUserByTaskListStateGuid(DbUtils.Conn(), taskListStateId);
        }

        public static Guid WorkflowAssignedGuidByTaskListStateGuid(Guid taskListStateId, Model.TaskListStateAssignedType assignedType)
        {
            return DataService.Instance().WorkflowAssignedGuidByTaskListStateGuid(DbUtils.Conn(), taskListStateId, (int)assignedType);
        }
    }

}

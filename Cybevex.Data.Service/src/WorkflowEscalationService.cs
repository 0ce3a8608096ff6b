/*
 * Stores workflow escalation rows and moves them along when a task list state is reassigned.
 * ReassignWorkflowState marks the current state complete and creates a successor that copies its
 * settings under a new assignee. It then points each escalation on the old state at the successor
 * and rewrites escalation property values that contain the old state id. Update gives unsaved rows
 * a new guid and saves at once. Delete only marks the row for removal, so Save must follow.
 */
using System;
using System.Linq;
using Cybevex.Model;
using System.Data.Entity;
using System.Linq.Expressions;
using Cybevex.Controller;

namespace Cybevex.Data.Service
{
    public class WorkflowEscalationService
    {
        private CybevexCatalog db = new CybevexCatalog();

        /// <summary>
        /// Represents query all workflow escalations
        /// </summary>
        /// <returns>IQueryable&lt;WorkflowEscalation&gt; list of workflow escalations</returns>
        public IQueryable<WorkflowEscalation> All()
        {
            return db.WorkflowEscalation;
        }

        public Guid Update(WorkflowEscalation workflowEscalation)
        {
            // An empty guid marks an escalation that has not been stored yet.
            if (workflowEscalation.WorkflowEscalationId == Guid.Empty)
            {
                workflowEscalation.WorkflowEscalationId = System.Guid.NewGuid();
                db.WorkflowEscalation.Add(workflowEscalation);
            }
            else
            {
                db.Entry(workflowEscalation).State = EntityState.Modified;
            }

            Save();
            // For a new row this is the guid generated above.
            return db.Entry(workflowEscalation).Entity.WorkflowEscalationId;
        }

        public void Delete(WorkflowEscalation workflowEscalation)
        {
            // The entity must be tracked by this instance's context, and nothing is written until
            // Save is called.
            db.WorkflowEscalation.Remove(workflowEscalation);
        }

        public void Save()
        {
            db.SaveChanges();
        }

        public static Guid ReassignWorkflowState(Guid assignedTo, TaskListStateAssignedType assignedType, Guid assignedBy, Guid currentStateGuid, string comment, byte[] tenantKey)
        {
            var taskListStateService = new TaskListStateService();

            // The current state is closed and saved before its successor is created.
            var currentState = taskListStateService.GetTaskListState(currentStateGuid, tenantKey);
            currentState.IsComplete = true;
            currentState.DateUpdatedUtc = DateTime.UtcNow;
            taskListStateService.Update(currentState, tenantKey);

            var newState = new TaskListState();
            newState.TaskListId = currentState.TaskListId;
            newState.DateCreatedUtc = DateTime.UtcNow;
            // Linking to the previous state keeps the chain of states for this task list.
            newState.PreviousTaskListStateId = currentState.TaskListStateId;
            newState.StateGuid = currentState.StateGuid;
            newState.StateName = currentState.StateName;
            newState.IsComplete = false;
            newState.AllowCancellation = currentState.AllowCancellation;
            newState.AllowReassign = currentState.AllowReassign;
            newState.RestrictToGroupGuid = currentState.RestrictToGroupGuid;
            newState.RunID = currentState.RunID;
            newState.DateDueUtc = currentState.DateDueUtc;
            newState.AssignedType = (int)assignedType;
            newState.AssignedGuid = assignedTo;
            newState.AssignedByGuid = assignedBy;
            // A null or empty comment carries over the comment of the previous state.
            newState.Comment = string.IsNullOrEmpty(comment) ? currentState.Comment : comment;
            // The guid returned here is the key that escalations are moved to below.
            var newStateGuid = taskListStateService.Update(newState, tenantKey);

            // A static method has no instance, so a new service with its own context is used for
            // the escalations.
            var workflowEscalationService = new WorkflowEscalationService();
            // ToList loads the matches first, because each Update call below saves on the same
            // context.
            var existingEscalations = workflowEscalationService.All().Where(x => x.ActionListStateId == currentStateGuid).ToList();

            foreach (var e in existingEscalations)
            {
                e.ActionListStateId = newStateGuid;
                workflowEscalationService.Update(e);
                if (e != null)
                {
                    foreach (var esp in RoutingElementTypeController.GetEscalationProperties(e.WorkflowEscalationId))
                    {
                        if (esp != null)
                        {
                            // A plain text replace swaps every occurrence of the old
                            // TaskListStateId in the value for the id held by newState after its
                            // Update call.
                            esp.Value = esp.Value.ToString().Replace(currentState.TaskListStateId.ToString(), newState.TaskListStateId.ToString());
                            RoutingElementTypeController.UpdateEscalationProperty(esp.EscalationId, esp.EscalationTypeId, esp.Value.ToString(), esp.Language);
                        }
                    }
                }
            }

            return newStateGuid;
        }

        public static void ClearWorkflowRecurrences(Guid taskListStateGuid, bool clearCompleteOnly)
        {
            // The cleanup itself is done by WorkflowController.
            WorkflowController.WorkflowEscalationCleanup(taskListStateGuid, clearCompleteOnly);
        }
    }
}

/*
 * Lets a desktop client under api/v1/client/workflow read, unlock, cancel, reassign and revert
 * workflow items (task-list states). Requests need a bearer token and the desktop-client licence.
 * Get and Patch look for the item in the union of the caller's own and group lists from
 * TaskListService. Delete checks the two lists separately because group items carry an extra lock
 * rule, and reassign searches only the caller's own list. Revert reads the raw TaskListState and
 * checks the caller and the sibling states before calling RevertTask. Reassign and revert answer
 * 201 with a Location that points at the new state through GetWorkflowItem.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using Cybevex.ApiControllers.Common;
using Cybevex.Controller;
using Cybevex.Data.Service;
using Cybevex.Model;
using Newtonsoft.Json.Linq;

namespace Cybevex.ApiControllers
{
    [BearerTokenAuthorize]
    [LicenseCheck(CybevexModule.LicenseDesktopClient)]
    [RoutePrefix("api/v1/client/workflow")]
    public class ClientWorkflowController : ApiController
    {
        /// <summary>
        /// PostReassign and PostRevert build their Location headers from this route name.
        /// </summary>
        [Route("{id}", Name = "GetWorkflowItem")]
        public JObject Get(Guid id)
        {
            var userGuid = UserSettings.UserGuid;
            var workflowService = new TaskListService();
            // The identity Select calls leave the items unchanged. The first item in either list
            // whose TaskListStateId matches is taken, and null is returned when neither list holds
            // the id.
            var workflowItem = workflowService.GetWorkflowList(userGuid)
                .Select(userWorkflow => userWorkflow).Union(workflowService.GetWorkflowListForGroup(userGuid)
                .Select(groupWorkflow => groupWorkflow)).FirstOrDefault(tlr => tlr.TaskListStateId == id);
            // CheckAccess here only turns a null lookup into 404. The lookup itself is limited to
            // the lists returned for this user's GUID.
            CheckAccess(Access.Read, workflowItem);

            var result = new JObject();
            result.Add("id", workflowItem.TaskListStateId);
            // SpecifyKind only labels the stored value as UTC and does not shift it, so it
            // serialises with a UTC marker.
            result.Add("assignedDateTime", DateTime.SpecifyKind(workflowItem.DateCreatedUtc, DateTimeKind.Utc));
            result.Add("assignedBy", workflowItem.AssignedBy);
            result.Add("assignedType", workflowItem.AssignedType.ToString());
            result.Add("comment", workflowItem.Comment);
            result.Add("publishId", workflowItem.ProjectGroupGuid);
            // Example: an item assigned to a user is always locked. A group item is locked only
            // once LockedByUser holds a non-empty GUID.
            result.Add("locked", workflowItem.AssignedType == TaskListStateAssignedType.User || workflowItem.LockedByUser != Guid.Empty);
            return result;
        }

        [Route("{id}")]
        public IHttpActionResult Patch(Guid id, [FromBody] JObject postWorkflowItem)
        {
            var userGuid = UserSettings.UserGuid;
            var workflowService = new TaskListService();
            //We need the workflow now, so we don't need to keep running this query later as 'workflow' will contain the database record
            var workflow = workflowService.GetWorkflowList(userGuid)
                .Select(userWorkflow => userWorkflow).Union(workflowService.GetWorkflowListForGroup(userGuid).Select(groupWorkflow => groupWorkflow)).FirstOrDefault(tlr => tlr.TaskListStateId == id);
            CheckAccess(Access.Update, workflow);

            //if the locked attribute is false in the update
            //then we should unlock the workflow item
            if (postWorkflowItem["locked"] != null && !(bool)postWorkflowItem["locked"] && workflow.LockedByUser != Guid.Empty)
            {
                // Reached only when the body sends locked:false and the item holds a lock. Without
                // a "locked" key, or with locked:true, nothing changes and 204 is still returned.
                if (workflow.LockedByUser != userGuid)
                {
                    return ErrorHelper.CreateBadArgument(this, "Workflow item is locked to a different user", "locked");
                }
                else
                {
                    // LockedByUser equals the caller on this branch, so the caller unlocks their
                    // own lock.
                    new TaskListStateService().UnlockTask(id, workflow.LockedByUser, UserSettings.TenantKey);
                }
            }
            
            return StatusCode(HttpStatusCode.NoContent);
        }

        [Route("{id}")]
        public IHttpActionResult Delete(Guid id)
        {
            var userGuid = UserSettings.UserGuid;
            var tenantKey = UserSettings.TenantKey;
            var workflowService = new TaskListService();
            var stateService = new TaskListStateService();
            // Check for a state in the users workflow first
            var workflow = workflowService.GetWorkflowList(userGuid).FirstOrDefault(s => s.TaskListStateId == id);
            // The caller's own list is checked first. An id found there never reaches the
            // group-list branch below.
            if (workflow != null)
            {
                if (!workflow.AllowCancellation)
                {
                    throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
                }

                // The task is aborted before its escalation recurrences are cleared.
                stateService.AbortTask(id, tenantKey);
                WorkflowEscalationService.ClearWorkflowRecurrences(id, false);
                return StatusCode(HttpStatusCode.NoContent);
            }

            workflow = workflowService.GetWorkflowListForGroup(userGuid).FirstOrDefault(s => s.TaskListStateId == id);
            if (workflow != null)
            {
                // A group item also needs to be free of another user's lock. An item that is
                // unlocked, or locked by the caller, passes this check.
                if (!workflow.AllowCancellation || workflow.IsLockedBySomeoneElse)
                {
                    throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
                }

                // The task is locked to the caller first, then aborted, then its recurrences are
                // cleared, the same tail steps as the own-list branch.
                stateService.LockTask(id, userGuid, tenantKey);
                stateService.AbortTask(id, tenantKey);
                WorkflowEscalationService.ClearWorkflowRecurrences(id, false);
                return StatusCode(HttpStatusCode.NoContent);
            }
            
            // An id in neither list gets 404, whether it does not exist or belongs to someone
            // else.
            throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
        }

        [Route("{id}/reassign")]
        public IHttpActionResult PostReassign(Guid id, [FromBody] JObject postReassign)
        {
            var userGuid = UserSettings.UserGuid;
            var tenantKey = UserSettings.TenantKey;
            var workflowService = new TaskListService();
            var assignToGuid = Guid.Empty;

            // Only the caller's own list is searched, so a group item gets 404 here.
            var workflow = workflowService.GetWorkflowList(userGuid).FirstOrDefault(s => s.TaskListStateId == id);
            if (workflow == null)
            {
                return NotFound();
            }

            if (!workflow.AllowReassign)
            {
                // 405, not 403, signals that reassigning is disabled for this item.
                return StatusCode(HttpStatusCode.MethodNotAllowed);
            }

            //The only unique data point required explicitly is either the assignToGuid or assignToName. If neither of them are present, give a bad Request(400).
            if (string.IsNullOrEmpty((string)postReassign["assignToGuid"]))
            {
                // assignToGuid wins whenever it is present and non-empty. Example:
                // {"assignToName":"x"} alone resolves x within UserSettings.BusinessUnit, and a
                // name that finds nobody returns 400 on assignToName.
                if (string.IsNullOrEmpty((string)postReassign["assignToName"]))
                {
                    return ErrorHelper.CreateBadArgument(this, "Null value", "assignToGuid");
                }

                var user = UserController.FindUserByUsername(UserSettings.BusinessUnit, (string)postReassign["assignToName"]);
                if (user == null)
                {
                    return ErrorHelper.CreateBadArgument(this, "User not found", "assignToName");
                }

                assignToGuid = user.UserGuid;
            }
            else
            {
                // The explicit Guid cast reads the token as a GUID. Unlike the name path, no
                // lookup confirms that a user with this GUID exists.
                assignToGuid = (Guid)postReassign["assignToGuid"];
            }

            // The new assignee is always a user, not a group. A missing comment becomes an empty
            // string, and the returned id is the new state's id.
            var newWorkflowId = WorkflowEscalationService.ReassignWorkflowState(assignToGuid, TaskListStateAssignedType.User, userGuid, id, (string)postReassign["comment"] ?? string.Empty, tenantKey);
            return CreatedAtRoute("GetWorkflowItem", new { id = newWorkflowId.ToString() }, "");
        }

        [Route("{id}/revert")]
        public IHttpActionResult PostRevert(Guid id)
        {
            var userGuid = UserSettings.UserGuid;
            var tenantKey = UserSettings.TenantKey;
            var stateService = new TaskListStateService();

            // Only a few fields are checked, so the state is loaded without its XML.
            TaskListState workflowTask = stateService.GetTaskListStateNoXml(id);
            if (workflowTask == null)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }

            // Only the user who made the assignment can revert it, and only when it points back to
            // a non-empty previous state. Every other case answers 405.
            if (workflowTask.AssignedByGuid != userGuid || !workflowTask.PreviousTaskListStateId.HasValue || workflowTask.PreviousTaskListStateId.Value == Guid.Empty)
            {
                return StatusCode(HttpStatusCode.MethodNotAllowed);
            }

            //No task following the previous state may have been completed, aborted or updated (including siblings - parallel chains)
            var taskChain = stateService.All().Where(als => als.TaskListId == workflowTask.TaskListId && als.PreviousTaskListStateId == workflowTask.PreviousTaskListStateId).ToList();

            // The chain holds every state in the same task list with the same previous state, this
            // task and its parallel siblings included. One sibling that is complete, aborted, or
            // updated after creation blocks the revert. Example: a sibling whose DateUpdatedUtc is
            // five minutes after DateCreatedUtc makes this return 405.
            foreach (var task in taskChain)
            {
                if (!task.IsComplete && !task.IsAborted && (!task.DateUpdatedUtc.HasValue || task.DateCreatedUtc == task.DateUpdatedUtc.Value))
                {
                    continue;
                }

                return StatusCode(HttpStatusCode.MethodNotAllowed);
            }

            //Revert and return the assign to of the reverted task
            var revertedWorkflowId = stateService.RevertTask(workflowTask, tenantKey, taskChain, userGuid);
            // RevertTask receives the same checked chain and returns the id of the restored state,
            // which this Location header points at.
            return CreatedAtRoute("GetWorkflowItem", new { id = revertedWorkflowId.ToString() }, "");
        }

        /// <summary>
        /// Throws 404 for a null item and otherwise returns normally. Access rests on the earlier
        /// per-user list lookup.
        /// </summary>
        private static void CheckAccess(Access permission, TaskListResult workflowItem)
        {
            if (workflowItem == null)
            {
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.NotFound));
            }
        }
    }
}

/*
 * Exposes admin actions on workflow task states, behind bearer-token auth and a Workflow license
 * check, and each action also requires the Workflow permission. Reassign hands an open state to
 * another user, chosen by Guid or by username. Revert steps a state back to its previous one, but
 * only while none of the states sharing that previous state has moved on. Delete aborts every
 * active parallel state for the id, writing an audit entry and clearing recurrences for each.
 */
using System;
using System.Collections.Generic;
using Cybevex.ApiControllers.Common;
using Cybevex.Data.Service;
using Cybevex.Model;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Linq;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Web.Http;
using System.Web.Http.Results;

namespace Cybevex.AdminApiControllers
{
    [BearerTokenAuthorize]
    [LicenseCheck(CybevexModule.Workflow)]
    [RoutePrefix("api/v1/admin/workflow")]
    public class AdminWorkflowController : ApiController
    {
        /// <summary>
        /// Returns 404 for an unknown state and 405 once it is complete or aborted, so only open
        /// states are reassigned.
        /// </summary>
        [Route("{id}/reassign")]
        public IHttpActionResult PostReassign(Guid id, [FromBody] JObject postReassign)
        {
            CheckAccess(Access.Create);

            Guid userGuid = UserSettings.UserGuid;
            byte[] tenantKey = UserSettings.TenantKey;

            TaskListStateService tlsService = new TaskListStateService();
            Guid stateGuid = Guid.Empty;

            var clickedState = tlsService.GetTaskListStateNoXml(id);

            if (clickedState == null)
            {
                throw new HttpResponseException(System.Net.HttpStatusCode.NotFound);
            }
            else if (clickedState.IsComplete || clickedState.IsAborted)
            {
                return StatusCode(System.Net.HttpStatusCode.MethodNotAllowed);
            }

            Guid assignToGuid;
            // assignToGuid is used when present; otherwise assignToName is looked up as a username
            // in the caller's business unit, and with neither the 400 names assignToGuid.
            if (string.IsNullOrEmpty((string)postReassign["assignToGuid"]))
            {
                if (string.IsNullOrEmpty((string)postReassign["assignToName"]))
                {
                    return ErrorHelper.CreateBadArgument(this, "Null value", "assignToGuid");
                }

                var user = Controller.UserController.FindUserByUsername(UserSettings.BusinessUnit, (string)postReassign["assignToName"]);
                if (user == null)
                {
                    return ErrorHelper.CreateBadArgument(this, "User not found", "assignToName");
                }

                // stateGuid holds the target user's Guid here, not a state id.
                stateGuid = user.UserGuid;
            }
            else
            {
                stateGuid = (Guid)postReassign["assignToGuid"];
            }

            // The reassignment is made by the calling user, with an empty comment when none is
            // sent, and the Guid it returns becomes the id in the 201 link.
            assignToGuid = WorkflowEscalationService.ReassignWorkflowState(
                stateGuid, 
                TaskListStateAssignedType.User, 
                userGuid, 
                id, 
                (string)postReassign["comment"] ?? "", 
                tenantKey);

            return CreatedAtRoute("GetAdminWorkflowById", new { id = assignToGuid.ToString() }, "");
        }

        /// <summary>
        /// A state with no previous state, either null or Guid.Empty, answers 405 because there is
        /// nothing to revert to.
        /// </summary>
        [Route("{id}/revert")]
        public IHttpActionResult PostRevert(Guid id)
        {
            CheckAccess(Access.Create);

            Guid userGuid = UserSettings.UserGuid;
            byte[] tenantKey = UserSettings.TenantKey;

            TaskListStateService tlsService = new TaskListStateService();

            var workflowTask = tlsService.GetTaskListStateNoXml(id);
            if (workflowTask == null)
            {
                throw new HttpResponseException(System.Net.HttpStatusCode.NotFound);
            }
            else if (!workflowTask.PreviousTaskListStateId.HasValue || workflowTask.PreviousTaskListStateId.Value == Guid.Empty)
            {
                return StatusCode(System.Net.HttpStatusCode.MethodNotAllowed);
            }

            // Collects every state in the same task list that came from the same previous state,
            // including the requested one.
            var stateList = tlsService.All()
                .Where(als => als.TaskListId == workflowTask.TaskListId
                    && als.PreviousTaskListStateId == workflowTask.PreviousTaskListStateId)
                .ToList();

            foreach (var state in stateList)
            {
                // Revert is refused with 405 if any of them is complete, aborted, or updated after
                // creation, meaning DateUpdatedUtc is set and differs from DateCreatedUtc.
                if (state.IsComplete || state.IsAborted
                    || (state.DateUpdatedUtc != null && state.DateCreatedUtc != state.DateUpdatedUtc))
                {
                    return StatusCode(System.Net.HttpStatusCode.MethodNotAllowed);
                }
            }

            // RevertTask gets the checked state list and the calling user, and the id it returns
            // becomes the 201 link's id.
            Guid? stateGuid = tlsService.RevertTask(workflowTask, tenantKey, stateList, userGuid);

            return CreatedAtRoute("GetAdminWorkflowById", new { id = stateGuid.ToString() }, "");
        }

        /// <summary>
        /// Aborts the active parallel states found for the id; when none are active it still
        /// answers 204.
        /// </summary>
        [Route("{id}")]
        public IHttpActionResult Delete(Guid id)
        {
            CheckAccess(Access.Remove);

            TaskListStateService tlsService = new TaskListStateService();
            // transGuid is passed by ref to each GetAuditParameters call, so every iteration sees
            // the value the previous one left.
            Guid transGuid = Guid.Empty;
            var activeStates = tlsService.ActiveParallelStates(id);
            foreach (var state in activeStates)
            {
                // The audit details are built before the state is aborted.
                string details = tlsService.GetAuditParameters("abort", state.TaskListStateId, ref transGuid);
                tlsService.AbortTask(state.TaskListStateId, UserSettings.TenantKey);

                // Log audited event
                string ip = Request.GetClientIpAddress();

                Controller.AuditController.LogEvent(UserSettings.UserGuid, "Terminate Workflow Task", details, ip);

                // Clear any recurrentErrors...
                WorkflowEscalationService.ClearWorkflowRecurrences(state.TaskListStateId, false);
            }

            return StatusCode(System.Net.HttpStatusCode.NoContent);
        }

        /// <summary>
        /// Throws 403 unless the user holds the Workflow permission.
        /// </summary>
        private static void CheckAccess(Access permission)
        {
            if (!UserSettings.HasAccess(Permissions.Workflow))
                throw new HttpResponseException(new HttpResponseMessage(HttpStatusCode.Forbidden));
        }
    }
}

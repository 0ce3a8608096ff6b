/*
 * Reassigns the current workflow state to a user or group chosen through escalation inputs.
 * RunAsync first finds the user recorded as AssignedByGuid on the current state. It then scans the
 * inputs, where a user or group input may hold either a GUID or a name matched case-insensitively
 * in the catalog. The last user or group input scanned decides both the target and the assignment
 * type. When a target resolves, the business unit's tenant key is fetched and the work is handed
 * to WorkflowEscalationService through the static ReassignWorkflowState.
 */
using Cybevex.Data.Service;
using Cybevex.Extension.Escalation;
using Cybevex.Model;
using Cybevex.QAWizard;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Cybevex.Extension.EscalationBuiltin
{
    public class ReassignmentEscalation : EscalationExtension
    {
        private Guid m_AttributeSendToUserGuid = new Guid("34C22B91-22DD-41B9-A2D9-D729F56543E5");
        private Guid m_AttributeSendToGroupGuid = new Guid("40C2D182-1866-4673-A3AF-8C7A79F0C430");
        private Guid m_AttributeComment = new Guid("F08E5CF9-A1A1-4ABC-9021-52680A627F31");

        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("BD3FDECE-2111-48D3-A753-58AB27D819CB"),
            Name = "Reassignment"
        };

        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>()
            {
                new AvailableInput() { Id = m_AttributeSendToUserGuid, Name = "User To Assign" },
                new AvailableInput() { Id = m_AttributeSendToGroupGuid, Name = "Group To Assign" },
                new AvailableInput() { Id = m_AttributeComment, Name = "Comment" }
            };
        }

        /// <summary>
        /// This escalation does not report recurring support, unlike Email and Push Notification.
        /// </summary>
        public override bool SupportsRecurring()
        {
            return false;
        }

        public override Task RunAsync(EscalationProperties properties)
        {
            try
            {
                Guid guidToSendTo = Guid.Empty;
                // Group is only the starting value: every input that sets guidToSendTo also sets
                // this type.
                TaskListStateAssignedType taskListStateAssignedType = TaskListStateAssignedType.Group;
                Guid assignedBy = Guid.Empty;
                string comment = string.Empty;


                var wec = new CybevexCatalog();
                // Joins users to task list states on AssignedByGuid for the current state. When
                // nothing matches, assignedBy stays Guid.Empty and is still passed on.
                var assignee = (from u in wec.Users
                                join a in wec.TaskListStates on u.UserGuid equals a.AssignedByGuid
                                where properties.Context.CurrentStateGuid == a.TaskListStateId
                                select u).FirstOrDefault();
                if (assignee != null)
                {
                    assignedBy = assignee.UserGuid;
                }

                foreach (var value in properties.EscalationInputs)
                {
                    if (value.ElementTypeId == m_AttributeSendToUserGuid)
                    {
                        // A failed TryParse writes Guid.Empty to guidToSendTo, and the name lookup
                        // then replaces it. A name with no match also yields Guid.Empty, so a
                        // later unresolved input can clear a target set by an earlier one.
                        if (Guid.TryParse(value.OutputValue, out guidToSendTo))
                        {
                            guidToSendTo = new Guid(value.OutputValue);
                        }
                        else
                        {
                            string username = value.OutputValue;
                            guidToSendTo = wec.Users.Where(u => string.Compare(u.Username, username, StringComparison.OrdinalIgnoreCase) == 0).Select(u => u.UserGuid).FirstOrDefault();
                        }
                        taskListStateAssignedType = TaskListStateAssignedType.User;
                    }
                    else if (value.ElementTypeId == m_AttributeSendToGroupGuid)
                    {
                        if (Guid.TryParse(value.OutputValue, out guidToSendTo))
                        {
                            guidToSendTo = new Guid(value.OutputValue);
                        }
                        else
                        {
                            string groupname = value.OutputValue;
                            guidToSendTo = wec.Groups.Where(u => string.Compare(u.Name, groupname, StringComparison.OrdinalIgnoreCase) == 0).Select(u => u.GroupGuid).FirstOrDefault();
                        }
                        taskListStateAssignedType = TaskListStateAssignedType.Group;
                    }

                    // This check is separate from the chain above, but the three Ids differ, so
                    // each input matches at most one case. When several comments are given, the
                    // last one wins.
                    if (value.ElementTypeId == m_AttributeComment)
                    {
                        comment = value.OutputValue;
                    }
                }

                // Nothing is reassigned when no input resolved to a GUID, including when a name
                // matched no user or group.
                if (guidToSendTo != Guid.Empty)
                {
                    var tenantKey = Controller.BusinessUnitController.GetBusinessUnit(properties.Context.BusinessUnitGuid).TenantKey;
                    ReassignWorkflowState(guidToSendTo, taskListStateAssignedType, assignedBy, properties.Context.CurrentStateGuid, comment, tenantKey);
                }
            }
            catch (Exception ex)
            {
                // Exceptions come back as a faulted task rather than being thrown, so they surface
                // when the caller awaits it.
                return Task.FromException(ex);
            }
            return Task.FromResult(0);
        }
        /// <summary>
        /// Public and static so the reassignment can be run without an escalation instance. It only
        /// forwards its arguments.
        /// </summary>
        public static void ReassignWorkflowState(Guid assignedTo, TaskListStateAssignedType assignedType, Guid assignedBy, Guid currentStateGuid, string comment, byte[] tenantKey)
        {
            WorkflowEscalationService.ReassignWorkflowState(assignedTo, assignedType, assignedBy, currentStateGuid, comment, tenantKey);
        }
    }
}

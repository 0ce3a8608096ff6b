/*
 * Workflow action that resolves a set of recipient users and sends them a push message on both iOS
 * and Android through PushNotification. Recipients come from the first source that is set: an
 * explicit user input, then a group input, then the assignee of the workflow's next task list
 * state. The iOS badge count is derived from workflow list counts when a single user is targeted,
 * and is fixed at 1 for group recipients.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Cybevex.Controller;
using Cybevex.Data.Service;
using Cybevex.Extension.Action;
using Cybevex.Model;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using System.Linq;
using AvailableInput = Cybevex.Extension.Action.AvailableInput;

namespace Cybevex.Extension.ActionBuiltin
{
    public class PushNotificationAction : ActionConnector
	{
        /* Action Attribute Id GUIDs */
        private Guid m_ActionAttribute_User = new Guid("697294b4-c9bb-498a-8e58-c872f34cf910");
        private Guid m_ActionAttribute_Group = new Guid("de1ebcf3-b12c-48da-9943-b66c69b08a37");
        private Guid m_ActionAttribute_Message = new Guid("4e265ccf-f00e-4aed-9b74-d58380f58582");
        private Guid m_ActionAttribute_Title = new Guid("b49daa2e-3641-40c9-8574-47be06e98357");

        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity()
        {
            Id = new Guid("2f59f7b6-3647-495b-8398-a825709ed96c"),
            Name = "Push Notification",
            UsesDocuments = DocumentUsage.Never
        };

        /// <summary>
        /// Declares the four inputs that RunAsync reads; the Ids must stay equal to the Guid fields
        /// used there, or the values come back as their defaults.
        /// </summary>
        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>
            {
                new AvailableInput()
                {
                    Id = m_ActionAttribute_User,
                    Name = "UserGuid"
                },
                new AvailableInput()
                {
                    Id = m_ActionAttribute_Message,
                    Name = "Message"
                },
                new AvailableInput()
                {
                    Id = m_ActionAttribute_Group,
                    Name = "GroupGuid"
                },
                new AvailableInput()
                {
                    Id = m_ActionAttribute_Title,
                    Name = "Title"
                }
            };
        }

        /// <summary>
        /// The action is available only to business units licensed for the push notification
        /// module.
        /// </summary>
        public override bool IsLicensed(Guid businessUnitGuid)
        {
            return LicenseController.HasModule(businessUnitGuid, CybevexModule.PushNotification);
        }

        /// <summary>
        /// Returns Success whenever at least one recipient was resolved, whatever happens during
        /// delivery, because delivery failures are handled inside the send methods. Returns Fail
        /// only when no recipient could be found.
        /// </summary>
        public override Task<ActionResult> RunAsync(ActionProperties properties)
        {
            var pushNotification = new PushNotification();
            var userGuids = new List<Guid>();
            var userGuid = properties.GetInputValue(m_ActionAttribute_User, Guid.Empty);
            var message = properties.GetInputValue(m_ActionAttribute_Message, string.Empty);
            var groupGuid = properties.GetInputValue(m_ActionAttribute_Group, Guid.Empty);
            var title = properties.GetInputValue(m_ActionAttribute_Title, string.Empty);
            int numberOfTasks = 0;

            var taskListService = new TaskListService();
            if (userGuid != Guid.Empty) // Send to a User
            {
                userGuids.Add(userGuid);
                // The badge count is the user's group workflow list count plus their personal
                // workflow list count; for example, 2 + 3 gives a badge of 5.
                numberOfTasks = taskListService.GetWorkflowListForGroup(userGuid).Count() + taskListService.GetWorkflowList(userGuid).Count();
            }
            else if (groupGuid != Guid.Empty) // Send to a Group
            {
                userGuids.AddRange(AddGroupMembers(groupGuid));
                // Every member of a group gets badge 1 rather than a count of their own.
                numberOfTasks = 1;
            } else if (properties.Context.CurrentTransition != null) { //Use state assignment
                // Falls back to the assignment of the next task list state, reading it through
                // properties.Context.Wizard.Workflow.
                if (properties.Context.CurrentTransition.StateTransitionModel.SendTo == StateTransitionSendTo.Group)
                {
                    Guid assignedGuid = WorkflowController.WorkflowAssignedGuidByTaskListStateGuid(properties.Context.Wizard.Workflow.NextTaskListStateGuid, TaskListStateAssignedType.Group);
                    userGuids.AddRange(AddGroupMembers(assignedGuid));
                    numberOfTasks = 1;
                }
                else
                {
                    var assignedWorkflowUser = WorkflowController.WorkflowAssignedGuidByTaskListStateGuid(properties.Context.Wizard.Workflow.NextTaskListStateGuid, TaskListStateAssignedType.User);
                    // An unassigned state yields Guid.Empty, which leaves the list empty, so the
                    // action returns Fail.
                    if (assignedWorkflowUser != Guid.Empty)
                    {
                        userGuids.Add(assignedWorkflowUser);
                        numberOfTasks = taskListService.GetWorkflowListForGroup(assignedWorkflowUser).Count() + taskListService.GetWorkflowList(assignedWorkflowUser).Count();
                    }
                }
            }

            if (userGuids.Count > 0)
            {
                // Apple is sent first; its errors are caught inside that method, so Android still
                // runs. Android receives no badge count.
                pushNotification.SendAppleNotifications(properties, userGuids, message, title, properties.Context.JobGuid, numberOfTasks);
                pushNotification.SendAndroidNotifications(properties, userGuids, message, title, properties.Context.JobGuid);

                return Task.FromResult(new ActionResult{ Result = ActionResultType.Success });
            } else {
                return Task.FromResult(new ActionResult { Result = ActionResultType.Fail });
            }
        }

        /// <summary>
        /// Returns an empty list for Guid.Empty or for a group that GetGroup cannot find, so
        /// callers can AddRange the result without checks.
        /// </summary>
        private List<Guid> AddGroupMembers(Guid groupGuid)
        {
            var userGuids = new List<Guid>();
            if (groupGuid != Guid.Empty) //Build list of users to send the message to (role can have more than 1 user)
            {
                Group group = GroupController.GetGroup(groupGuid);
                if (group != null)
                {
                    var users = UserController.GetUsers(group.BusinessUnitGuid, group.GroupId, string.Empty, string.Empty, string.Empty, 1);
                    foreach (var user in users)
                    {
                        userGuids.Add(user.UserGuid);
                    }
                }
            }

            return userGuids;
        }

        public override bool SupportsRun()
        {
            return true;
        }

        /// <summary>
        /// The action has no page output; all of its work happens in RunAsync.
        /// </summary>
        public override bool SupportsUI()
        {
            return false;
        }
    }
}

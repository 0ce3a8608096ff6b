/*
 * Sends one push notification to both Apple and Android devices. RunAsync reads four inputs by
 * their GUIDs, then builds one recipient list by falling through a fixed order. That order is an
 * explicit user, then the members of an input group, then the members of the group assigned to the
 * current workflow state, and finally the user assigned to that state. The first source that gives
 * a non-empty GUID wins, and later sources are not consulted. The same users, message and title go
 * to both platform senders, and the method finishes synchronously.
 */
using Cybevex.Extension.ActionBuiltin;
using Cybevex.Extension.Escalation;
using Cybevex.QAWizard;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Cybevex.Extension.EscalationBuiltin
{
    /// <summary>
    /// Sends push notifications to one resolved set of recipients; only available where the
    /// PushNotification module is licensed.
    /// </summary>
    public class PushNotificationEscalation : EscalationExtension
    {
        /// <summary>
        /// RunAsync reads each value by the same GUID that GetAvailableInputs publishes as the
        /// input Id.
        /// </summary>
        private Guid m_EscalationAttribute_User = new Guid("3d55f3dd-f6d6-4670-a641-2ba9d282312b");
        private Guid m_EscalationAttribute_Message = new Guid("c5ab5a01-d468-4973-a26d-cbef860ad6c8");
        private Guid m_EscalationAttribute_Group = new Guid("714186aa-7128-4dd6-8daf-89f20b305f61");
        private Guid m_EscalationAttribute_Title = new Guid("8d99d47d-b247-45e0-84ba-01f2baf29055");

        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("116cc1b2-d6b8-40be-a92f-d5caccccc47d"),
            Name = "Push Notification"
        };

        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>()
            {
                new AvailableInput() { Id = m_EscalationAttribute_User, Name = "UserGuid" },
                new AvailableInput() { Id = m_EscalationAttribute_Message, Name = "Message" },
                new AvailableInput() { Id = m_EscalationAttribute_Group, Name = "GroupGuid" },
                new AvailableInput() { Id = m_EscalationAttribute_Title, Name = "Title" }
            };
        }
        public override bool IsLicensed(Guid businessUnitGuid)
        {
            return Controller.LicenseController.HasModule(businessUnitGuid, Model.CybevexModule.PushNotification);
        }

        public override Task RunAsync(EscalationProperties properties)
        {
            
            Guid attributeUser;

            //Use the attribute first
            attributeUser = properties.GetInputValue<Guid>(m_EscalationAttribute_User, Guid.Empty);
            var messageOut = properties.GetInputValue<string>(m_EscalationAttribute_Message, string.Empty);
            var groupGuidOut = properties.GetInputValue<Guid>(m_EscalationAttribute_Group, Guid.Empty);
            var titleOut = properties.GetInputValue<string>(m_EscalationAttribute_Title, string.Empty);
            var users = new List<Guid>();

            // Example: with no user input but a group input, the group's members are notified even
            // if the state has an assigned user. The state's own assignments are consulted only
            // when both inputs are empty.
            if (attributeUser != Guid.Empty)
            {
                users.Add(attributeUser);
            }
            else
            {
                if (groupGuidOut != Guid.Empty)
                {
                    users.AddRange(AddGroupMembers(groupGuidOut));
                }
                else
                {
                    // Both assignment lookups use the current state GUID from the context, and an
                    // Empty result moves on to the next fallback.
                    Guid assignedGroupGuid = Controller.WorkflowController.WorkflowAssignedGuidByTaskListStateGuid(properties.Context.CurrentStateGuid, Model.TaskListStateAssignedType.Group);
                    if (assignedGroupGuid != Guid.Empty)
                    {
                        users.AddRange(AddGroupMembers(assignedGroupGuid));
                    }
                    else
                    {
                        Guid assignedUserGuid = Controller.WorkflowController.WorkflowAssignedGuidByTaskListStateGuid(properties.Context.CurrentStateGuid, Model.TaskListStateAssignedType.User);
                        // If this also returns Guid.Empty, users stays empty and both senders
                        // below still run with the empty list.
                        if (assignedUserGuid != Guid.Empty)
                        {
                            users.Add(assignedUserGuid);
                        }
                    }
                }
            }
                       
            var notification = new PushNotification();
            // Only the business unit GUID is taken from the context. The other arguments are empty
            // GUIDs, a new document collection and nulls.
            var actionProperties = new ActionProperties(properties.Context.BusinessUnitGuid, Guid.Empty, Guid.Empty, new Model.DocumentCollection(), null, null);
            notification.SendAppleNotifications(actionProperties, users, messageOut, titleOut, Guid.Empty, 0);
            notification.SendAndroidNotifications(actionProperties, users, messageOut, titleOut, Guid.Empty);

            // RunAsync is not async and has no try/catch. An exception from the lookups or senders
            // is therefore thrown directly to the caller instead of being carried in the returned
            // task.
            return Task.FromResult(0);
        }

        /// <summary>
        /// Returns an empty list when the GUID is Empty or the group is not found. Otherwise it
        /// returns one GUID per user that GetUsers yields for the group's business unit and id, in
        /// that order.
        /// </summary>
        private List<Guid> AddGroupMembers(Guid groupGuid)
        {
            var userGuids = new List<Guid>();
            if (groupGuid != Guid.Empty)
            {
                var group = Controller.GroupController.GetGroup(groupGuid);
                if (group != null)
                {
                    var users = Controller.UserController.GetUsers(group.BusinessUnitGuid, group.GroupId, string.Empty, string.Empty, string.Empty, 1);
                    foreach (var user in users)
                    {
                        userGuids.Add(user.UserGuid);
                    }
                }
            }
            return userGuids;
        }

        public override bool SupportsRecurring()
        {
            return true;
        }
    }
}

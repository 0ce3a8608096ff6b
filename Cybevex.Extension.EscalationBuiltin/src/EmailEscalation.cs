/*
 * Defines the "Send Email" escalation. It publishes six inputs keyed by fixed GUIDs: the assignee
 * flag, subject, body, CC, reply-to and BCC. On each run it passes the whole escalation to
 * properties.SendEmailAsync. A failure is logged on the escalation context and swallowed, so the
 * returned task never faults.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading.Tasks;
using Cybevex.Extension.Escalation;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using AvailableInput = Cybevex.Extension.Escalation.AvailableInput;

namespace Cybevex.Extension.EscalationBuiltin
{
    public class EmailEscalation : EscalationExtension
    {
        /// <summary>
        /// GetAvailableInputs publishes each GUID as the Id of one input, so it must stay the same
        /// for values entered against that input to keep matching it.
        /// </summary>
        private Guid m_AttributeSendToAssignee = new Guid("3c5f829f-b631-45ce-8956-a839157c3bb6");
        private Guid m_AttributeEmailSubject = new Guid("78587050-bc9d-4f5d-a92a-039ddf3f6b77");
        private Guid m_AttributeEmailBody = new Guid("bf1973a6-3ad2-4fb2-ab6f-23474843f921");
        private Guid m_AttributeEmailCC = new Guid("844838b2-99ea-46a2-81df-b40b3177d3f6");
        private Guid m_AttributeEmailReplyTo = new Guid("CD0E7C2C-784B-4213-9487-BAD95FAF12D6");
        private Guid m_AttributeEmailBcc = new Guid("F3586687-9F77-45C3-B581-6D498B60033D");

        public override ExtensionIdentity ExtensionIdentity { get; protected set; } = new ExtensionIdentity
        {
            Id = new Guid("9B92350D-1673-473E-BAEF-219780CBB4BC"),
            Name = "Send Email"
        };

        public override List<AvailableInput> GetAvailableInputs()
        {
            return new List<AvailableInput>()
            {
                new AvailableInput() { Id = m_AttributeSendToAssignee, Name = "Send To Assignee" },
                new AvailableInput() { Id = m_AttributeEmailSubject, Name = "Email Subject", AllowTranslation = true  },
                new AvailableInput() { Id = m_AttributeEmailBody, Name = "Email Body", Required = true, AllowTranslation = true  },
                new AvailableInput() { Id = m_AttributeEmailCC, Name = "Email CC", InstanceLimit = 0 },
                new AvailableInput() { Id = m_AttributeEmailReplyTo, Name = "Reply To", InstanceLimit = 0 },
                new AvailableInput() { Id = m_AttributeEmailBcc, Name = "Email BCC", InstanceLimit = 0 }
            };
        }
        /// <summary>
        /// This escalation reports that it supports recurring runs, as Push Notification does,
        /// while Reassignment and Terminate Workflow do not.
        /// </summary>
        public override bool SupportsRecurring()
        {
            return true;
        }

        public async override Task RunAsync(EscalationProperties properties)
        {
            try
            {
                await properties.SendEmailAsync();
            }
            catch (Exception ex)
            {
                // The logged text is the class name and the reflected current method name,
                // followed by the exception message. The exception is not rethrown, so the caller
                // sees a completed task.
                var message = GetType().Name + "." + MethodBase.GetCurrentMethod().Name + ": " + ex.Message;
                properties.Context.LogExtensionError(message);
            }
        }
    }
}

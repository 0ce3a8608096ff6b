using System;

namespace Cybevex.Model
{
    /// <summary>
    /// Message to indicate the failure of an Escalation Methods to execute.
    /// </summary>
    /// <example>
    ///     <message msgType="EscalationFailedMessage">
    ///         <Description>Primary Escalation Group Email Escalation Method failed: Error executing SendEmail Activity, Core Email Error, Unable to send email.</Description>
    ///         <Severity>Warning</Severity>
    ///         <Name>CA_Error</Name>
    ///     </message>
    /// </example>
    [Serializable]
    public class EscalationFailedMessage : Message
    {
        public string EscalationName { get; set; }

        public EscalationFailedMessage()
        {
        }

        /// <summary>
        /// Always a Warning. The description reads "&lt;escalation&gt; Escalation failed:
        /// &lt;error&gt;", and EscalationName keeps the raw escalation text.
        /// </summary>
        public EscalationFailedMessage(string escalationDescription, string errorDescription, string messageName)
        {
            this.Description = escalationDescription + " Escalation failed: " + errorDescription;
            this.Severity = MessageLevel.Warning;
            this.Name = messageName;
            this.EscalationName = escalationDescription;
        }
    }
}

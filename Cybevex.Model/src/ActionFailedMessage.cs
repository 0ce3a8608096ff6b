using System;

namespace Cybevex.Model
{
    /// <summary>
    /// Message to indicate the failure of a Custom Action to execute.
    /// </summary>
    /// <example>
    ///     <message msgType="ActionFailedMessage">
    ///         <Description>Custom Action: Conditional Send Email Action failed: Error
    ///             executing SendEmail Activity, Core Email Error, Unable to send email.
    ///         </Description>
    ///         <Severity>Warning</Severity>
    ///         <Name>CA_Error</Name>
    ///     </message>
    /// </example>
    [Serializable]
    public class ActionFailedMessage : Message
    {
        public string ActionName { get; set; }

        /// <summary>
        /// Parameterless constructor kept for XML serialization.
        /// </summary>
        public ActionFailedMessage()
        {
        }

        /// <summary>
        /// Without a severity argument the message is a Warning.
        /// </summary>
        public ActionFailedMessage(string actionDescription, string errorDescription, string messageName)
        {
            InitMessage(actionDescription, errorDescription, MessageLevel.Warning, messageName);
        }

        public ActionFailedMessage(string actionDescription, string errorDescription, MessageLevel severity, string messageName)
        {
            InitMessage(actionDescription, errorDescription, severity, messageName);
        }

        /// <summary>
        /// Info severity produces "X Action: err" instead of "X Action failed: err". For example,
        /// "Send Email" with "timeout" at Warning gives "Send Email Action failed: timeout".
        /// ActionName keeps the raw action text.
        /// </summary>
        private void InitMessage(string actionDescription, string errorDescription, MessageLevel severity, string messageName)
        {
            if (severity == MessageLevel.Info)
            {
                this.Description = actionDescription + " Action: " + errorDescription;
            }
            else
            {
                this.Description = actionDescription + " Action failed: " + errorDescription;
            }
            this.Severity = severity;
            this.Name = messageName;
            this.ActionName = actionDescription;
        }
    }
}

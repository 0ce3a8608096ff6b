using System;
using System.Collections.Generic;

namespace Cybevex.Model
{
    /// <summary>
    /// A workflow transition waiting for a choice link to be opened, with the answers the link
    /// sets.
    /// </summary>
    [Serializable]
    public class PendingWorkflow
    {
        public Guid PendingWorkflowTransitionId { get; set; }
        public Guid TaskListStateId { get; set; }
        public Guid BusinessUnitGuid { get; set; }
        public Guid StateId { get; set; }
        public bool AllowCommenting { get; set; }
        /// <summary>
        /// The group member this link was e-mailed to; Guid.Empty when it went to one assignee.
        /// </summary>
        public Guid UserGuid { get; set; }
        public List<KeyValuePair<string, string>> AnswersToUpdate { get; set; } = new List<KeyValuePair<string, string>>();
    }
}

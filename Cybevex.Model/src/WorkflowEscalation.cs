/*
 * Escalation record linking recurrence and action-list state Guids, with an optional UTC
 * escalation time and an escalation type Guid.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class WorkflowEscalation
    {
        public Guid WorkflowEscalationId { get; set; }
        public Guid RecurrenceId { get; set; }
        public Guid ActionListStateId { get; set; }
        public DateTime? EscalateOnUtc { get; set; }
        public Guid EscalationTypeId { get; set; }
    }
}

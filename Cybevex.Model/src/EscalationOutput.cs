using System;

namespace Cybevex.Model
{
    /// <summary>
    /// One stored input value of an escalation.
    /// </summary>
    [Serializable]
    public class EscalationOutput
    {
        public Guid ID { get; set; }
        public Guid EscalationId { get; set; }
        public Guid EscalationTypeId { get; set; }
        public object Value { get; set; }
        public string Language { get; set; }
    }
}

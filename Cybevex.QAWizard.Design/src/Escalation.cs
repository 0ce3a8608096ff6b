/*
 * Holds the settings of one escalation: an expiry period counted in days or working days, optional
 * question and answer references for an expiry date, a recurrence pattern, conditions and a
 * routing type. The inputs collection is built on first read, so EscalationInputs never returns
 * null.
 */
using Cybevex.Model;
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class Escalation
    {
        private RoutingOptionCollection m_EscalationInputs;

        /// <summary>
        /// Triggers when 1 or more input (currently formgroups) have been modified, edited over, submitted etc.
        /// </summary>
        public RoutingOptionCollection EscalationInputs
        {
            get
            {
                // A null field, including one never assigned, is replaced by an empty collection
                // here, and that same instance is returned on later reads.
                if (m_EscalationInputs == null)
                {
                    m_EscalationInputs = new RoutingOptionCollection();
                }
                return m_EscalationInputs;
            }
        }

        public string Name {get;set;}        
        public int ExpireAfter { get; set; }
        public bool WorkingDays { get; set; }        
        public Guid ExpiryDateQuestionReference {get;set;}        
        public Guid ExpiryDateAnswerReference {get;set;}        
        public bool Recurs {get;set;}
        public RecurrencePattern Recurrence { get; set; }
        public Condition Conditions { get; set; }
        public EscalationInitialisationType InitialisationType { get; set; }
        public RoutingType Type { get; set; }

        /// <summary>
        /// Every sub-object starts non-null, so callers can set Recurrence, Conditions and Type
        /// members directly; every new escalation gets the same fixed routing type id.
        /// </summary>
        public Escalation()
        {
            ExpiryDateQuestionReference = Guid.Empty;
            ExpiryDateAnswerReference = Guid.Empty;
            Recurrence = new RecurrencePattern();
            Conditions = new Condition();
            Type = new RoutingType();
            Type.RoutingTypeId = new Guid("9B92350D-1673-473E-BAEF-219780CBB4BC");
            InitialisationType = EscalationInitialisationType.Days;
        }
    }
}

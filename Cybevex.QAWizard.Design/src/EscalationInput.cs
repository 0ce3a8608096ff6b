/*
 * Routing option whose source is an answer value; each constructed instance gets a fresh Guid.
 */
using System;
using Cybevex.Model;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
    public class EscalationInput : RoutingOption
    {
        public EscalationInput()
            : base()
        {
            SourceType = RoutingSourceType.AnswerValue;
            RoutingOptionGuid = Guid.NewGuid();
        }
    }
}

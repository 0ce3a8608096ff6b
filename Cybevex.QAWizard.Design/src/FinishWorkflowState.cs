/*
 * The fixed finish state of a workflow: every instance shares one constant Id, takes its localised
 * name from resources and is flagged as fixed.
 */
using Cybevex.QAWizard.Design.Resources;
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable()]
    public class FinishWorkflowState : WorkflowState
    {
        public static Guid FixedId
        {
            get { return new Guid("99999999-9999-9999-9999-999999999999"); }
        }

        public FinishWorkflowState()
        {
            Id = FinishWorkflowState.FixedId;
            Name = Strings.FinishState;
            IsFixedState = true;
        }
    }
}

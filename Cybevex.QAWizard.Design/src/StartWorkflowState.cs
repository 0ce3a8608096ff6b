/*
 * The fixed start state: every instance shares one constant Id and a localised name, and is
 * flagged fixed, which Workflow's sorted state lists use to move it to the front.
 */
using Cybevex.QAWizard.Design.Resources;
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable()]
    public class StartWorkflowState : WorkflowState
    {
        public static Guid FixedId
        {
            get { return new Guid("11111111-1111-1111-1111-111111111111"); }
        }

        public StartWorkflowState()
        {
            Id = StartWorkflowState.FixedId;
            Name = Strings.StartState;
            IsFixedState = true;
        }
    }
}

/*
 * Fixed start state of a workflow: every instance shares one constant Guid, takes its name from
 * resources and is marked fixed.
 */
using System;

namespace Cybevex.QAWizard
{
	[Serializable()]
	public class StartWorkflowState : WorkflowState
	{
		public static Guid FixedId
		{
			get { return new Guid("11111111-1111-1111-1111-111111111111"); }
		}

		public StartWorkflowState()
			: base()
		{
			this.Id = FixedId;
			this.Name = My.Resources.Strings.StartState;
			IsFixedState = true;
		}
	}
}

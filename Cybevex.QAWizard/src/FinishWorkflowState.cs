/*
 * Fixed finish state of a workflow: every instance gets the same all-nines Guid and a resource
 * name, and is marked fixed.
 */
using System;

namespace Cybevex.QAWizard
{
	[Serializable()]
	public class FinishWorkflowState : WorkflowState
	{
		internal static Guid FixedId
		{
			get { return new Guid("99999999-9999-9999-9999-999999999999"); }
		}

		public FinishWorkflowState()
			: base()
		{
			this.Id = FixedId;
			this.Name = My.Resources.Strings.FinishState;
			IsFixedState = true;
		}
	}
}

/*
 * Holds a wizard's root property state and its repeating child states, and keeps the two in step
 * when a repeat is added.
 */
using System;
using System.Collections.Generic;

namespace Cybevex.QAWizard
{
	[Serializable()]
	public class WizardState : IWizardPropertyStateAccess
	{
		public InternalPropertyState State { get; set; }

		public List<RepeatingPropertyState> ChildRepeats { get; set; }

		public WizardState()
		{
			State = new InternalPropertyState();
			ChildRepeats = new List<RepeatingPropertyState>();
		}

		public void AddChildRepeat(RepeatingPropertyState state)
		{
			state.ParentState = this;
			ChildRepeats.Add(state);
			State.AddChildRepeat(state);
			// The count is set last, so each added repeat starts at one instance whatever count it
			// arrived with.
			state.Count = 1;
		}

		public List<InternalPropertyState> GetChildRepeatState(RepeatingPropertyState state)
		{
			return State.ChildStates[state];
		}
	}
}

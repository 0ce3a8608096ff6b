using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// The type of the state transition. This determines the options used by the database to save and to raise the transition event.
    /// </summary>
    [Serializable]
    public enum StateTransitionType
    {
        /// <summary>
        /// Single state transition. The run is switched to the to state on save.
        /// </summary>
        Single = 0,
		/// <summary>
		/// Concurrent transition. The transition is put into a list and the run is moved to a concurrent user state.
		/// </summary>
        Concurrent = 1
    }
}

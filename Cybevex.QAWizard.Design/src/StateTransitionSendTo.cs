using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// ToType of a state transition.
    /// </summary>
    [Serializable]
    public enum StateTransitionSendTo
    {
        /// <summary>
        /// To creator
        /// </summary>
        Creator = 0,
        /// <summary>
        /// To previous user
        /// </summary>
        Previous = 1,
        /// <summary>
        /// To user specified
        /// </summary>
        User = 2,
        /// <summary>
        /// To group specified
        /// </summary>
        Group = 3,
        /// <summary>
        /// Sends to the user making the transition.
        /// </summary>
        CurrentUser = 4,
        /// <summary>
        /// To a temporary place for the contribitor to store the data.
        /// </summary>
        Temporary = 5
    }
}

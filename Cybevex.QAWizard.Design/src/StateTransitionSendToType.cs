using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Says how the recipient chosen by StateTransitionSendTo is identified.
    /// </summary>
    [Serializable]
    public enum StateTransitionSendToType
    {
        /// <summary>
        /// To user specified
        /// </summary>
        Specified = 0,
        /// <summary>
        /// Recipient is found by search at run time.
        /// </summary>
        Search = 1,
        /// <summary>
        /// Recipient is taken from a question's answer.
        /// </summary>
        QuestionReference = 2,
    }
}

using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Zero means optional, so an unset value leaves the question optional.
    /// </summary>
    [Serializable]
    /// <summary>
    /// Describes whether a question is mandatory
    /// </summary>
    public enum MandatoryType
    {
        /// <summary>
        /// Optional
        /// </summary>
        No = 0,

        /// <summary>
        /// Mandatory
        /// </summary>
        Yes = 1,

        /// <summary>
        /// Whether the question is mandatory is determined by a condition
        /// </summary>
        Conditional = 2
    }
}

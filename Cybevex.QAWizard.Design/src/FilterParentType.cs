using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Values are saved with filter definitions; Reference stays zero, so it is the default for an
    /// unset field.
    /// </summary>
    [Serializable]
	/// <summary>
	/// Internal type to reference external types required by a filter.
	/// </summary>
	public enum FilterParentType
	{
        /// <summary>
        /// The Formula must use the Reference version of it's parent.
        /// e.g. Thisquestion.Taterm.QuestionText
        /// </summary>
        Reference = 0,
        Constant = 1,
        Input = 2,
        /// <summary>
        /// Get value from the applicable field in the generated content
        /// </summary>
        UserEntered = 3
	}
}

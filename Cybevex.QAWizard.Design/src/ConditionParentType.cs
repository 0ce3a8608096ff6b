using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Numbers are stored with conditions; appending new members keeps existing definitions
    /// readable.
    /// </summary>
    [Serializable]
	/// <summary>
	/// Internal type to reference external types required by conditions
	/// </summary>
	public enum ConditionParentType
	{
		/// <summary>
		/// The Formula must use the Reference version of it's parent.
		/// e.g. Thisquestion.Taterm.QuestionText
		/// </summary>
		Reference = 0,
		State = 1,
		Action = 2,
        Input = 3,
        FragmentOutput = 4,
        ProjectProperty = 5
	}
}

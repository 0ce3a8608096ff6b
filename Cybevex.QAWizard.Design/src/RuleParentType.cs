using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Numeric values are saved with rules; new members go at the end.
    /// </summary>
    [Serializable]
    /// <summary>
    /// Internal type to reference external types required by rules.
    /// </summary>
    public enum RuleParentType {
		/// <summary>
		/// The formula must use the reference version of the objects.
		/// e.g. ThisQuestion.Taterm.QuestionText, OtherDocument.Tather.Size
		/// </summary>
		Reference = 0,
		/// <summary>
		/// Formula and Aggregate parents supply values for rule evaluation.
		/// </summary>
		Formula = 1,
		Aggregate = 2,
        Input = 3,
        FragmentOutput = 4,
        ProjectProperty = 5,
        None = -1
	}
}

using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Zero places the label on top, the default for an unset value.
    /// </summary>
    [Serializable]
	/// <summary>
	/// Position of answer label in relation to textbox
	/// </summary>
	public enum TextPosition
	{
        /// <summary>
        /// None keeps value 2 after Left, so reordering members would change saved positions.
        /// </summary>
        Top = 0,
        Left = 1,		
        /// <summary>
        /// No label.
        /// </summary>
        None = 2,
	}
}

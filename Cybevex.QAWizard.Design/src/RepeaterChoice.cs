/*
 * Repeat modes numbered 0 to 2; an unset value means NotRepeated.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Repeater chice
    /// </summary>
    [Serializable]
    public enum RepeaterChoice
    {
		NotRepeated = 0,
		AtLeastOne = 1,
		Every = 2		
    }
}

/*
 * Names how a clause compares values; None is 0, and 2 and 3 are unused, so casting them gives no
 * named member.
 */
using System;

namespace Cybevex.QAWizard.Design
{	
    [Serializable]
	/// <summary>
	/// Clause Comparison Type
	/// </summary>
	public enum ClauseComparisonType
	{
        None = 0,
        Equals = 1,
        Contains = 4,
        GreaterThan = 5,
        GreaterThanOrEquals = 6,
        LessThan = 7,
        LessThanOrEquals = 8,
        IsNotEqual = 9,
        Is = 10,
    	IsNot = 11
	}
}

/*
 * Data conversion kinds, numbered 0 to 5; an unset value means None.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
	public enum DataConvertType
	{
		None = 0,
		Date = 1,
		Number = 2,
		Image = 3,
        Text = 4,
        Html = 5
	}
}

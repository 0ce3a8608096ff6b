/*
 * Four docking sides numbered clockwise from Top, which is the default.
 */
using System;

namespace Cybevex.QAWizard.Design
{
    [Serializable]
	public enum Docking
	{
		Top = 0,
		Right = 1,
		Bottom = 2,
		Left = 3,
	}
}

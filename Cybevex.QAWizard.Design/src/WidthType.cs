using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Only 1 and 7 are used; zero is not a member, so an unset field holds a value outside the
    /// enum.
    /// </summary>
    [Serializable]
    public enum WidthType {
		/// <summary>
		/// The pixel.
		/// </summary>
		Pixel = 1,
		/// <summary>
		/// The percentage.
		/// </summary>
		Percentage = 7
	}
}

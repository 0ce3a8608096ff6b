using System;

namespace Cybevex.QAWizard.Design
{
    /// <summary>
    /// Near is zero and so is the alignment for an unset value.
    /// </summary>
    [Serializable]
    public enum StringAlignment {
		/// <summary>
		/// The near alignment.
		/// </summary>
		Near = 0,
		/// <summary>
		/// The center alignment.
		/// </summary>
		Center = 1,
		/// <summary>
		/// The far alignment.
		/// </summary>
		Far = 2
	}
}

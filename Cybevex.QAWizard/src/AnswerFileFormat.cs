/*
 * Answer file format options that can be combined bitwise into a flag set.
 */
namespace Cybevex.QAWizard
{
    using System;

	[Serializable]
	[Flags]
	public enum AnswerFileFormat
	{
		Standard = 0,
		Minimal = 1,
        [Obsolete("Use EditableOnly")]
		VisibleOnly = 2,
		/// <summary>
		/// Shares the value 2 with the obsolete VisibleOnly, so both names are the same flag.
		/// </summary>
		EditableOnly = 2,
		Full = 4,
		LabelsOnly = 8,
		MinimalNoLabels = 16,
		WriteData = 32,
		Auto = 64,
		Export = 128,
		Offline = 256
	}
}

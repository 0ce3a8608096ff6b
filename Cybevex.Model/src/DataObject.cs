/*
 * Holds the settings of one data object: its data service, names, object type, cache and refresh
 * timings, and merge and answer-file flags.
 */
using System;

namespace Cybevex.Model
{
	[Serializable]
	public class DataObject
	{
		/// <summary>
		/// The length limits are constants only; no setter in this class checks Name or DisplayName
		/// against them.
		/// </summary>
		public const int NameMaxLength = 500;
		public const int DisplayNameMaxLength = 500;

		public override string ToString()
		{
			// Returns DisplayName, not Name, and returns null while DisplayName is unset.
			return DisplayName;
		}

		public Guid DataServiceGuid { get; set; }
		public Guid DataObjectGuid { get; set; }
		public string Name { get; set; }
		public string DisplayName { get; set; }
		public bool MergeSource { get; set; }
		public bool AllowCache { get; set; }

		public Guid ObjectType { get; set; }

		public TimeSpan RefreshRate { get; set; }

		public TimeSpan CacheWarning { get; set; }

		public TimeSpan CacheExpiry { get; set; }

		public String CacheWarningMessage { get; set; }

		public Boolean UseAnswerFileData { get; set; }
	}
}

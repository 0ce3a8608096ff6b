using System.Configuration;

namespace Cybevex.Library
{
	/// <summary>
	/// Library Provider Section in web.config
	/// </summary>
	#pragma warning disable 1591
	public class LibrarySection : ConfigurationSection
	{
		/// <summary>
		/// Maps the &lt;providers&gt; child element to the standard add, remove and clear
		/// collection that ProvidersHelper consumes.
		/// </summary>
		[ConfigurationProperty("providers")]
		public ProviderSettingsCollection Providers {
			get { return (ProviderSettingsCollection)base["providers"]; }
		}
	}
}

using System;
using System.Configuration.Provider;

namespace Cybevex.Library
{
	/// <summary>
	/// Collection of Library Providers.
	/// </summary>
	public class LibraryCollection : ProviderCollection
	{
		/// <summary>
		/// Adds a provider to the collection.
		/// </summary>
		/// <param name="provider">Provider to add. Must inherit LibraryProvider</param>
		public override void Add(ProviderBase provider)
		{
			// The provider model feeds configured providers through here, so rejecting other types
			// keeps the typed indexer's cast from failing.
			if (provider == null) {
				throw new ArgumentNullException("provider");
			} else if (!(provider is LibraryProvider)) {
				throw new ArgumentException("Invalid provider type", "provider");
			} else {
				base.Add(provider);
			}
		}

		/// <summary>
		/// Retrieves the LibraryProvider with the specified name.
		/// </summary>
		/// <param name="name">Name of the Library Provider.</param>
		public new LibraryProvider this[string name]
		{
			// Returns null for an unknown name, since base lookup does; the cast of null does not
			// throw.
			get { return (LibraryProvider)base[name]; }
		}
	}
}

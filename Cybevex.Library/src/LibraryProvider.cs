using System;
using System.Configuration.Provider;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace Cybevex.Library
{
	/// <summary>
	/// Library is the interface for putting and retrieving content to Cybevex repositories.
	/// </summary>
	public abstract class LibraryProvider : ProviderBase
	{
		#region Public Data Methods
		/// <summary>
		/// Retrieves the content for a specific item.
		/// </summary>
        /// <param name="connectionString">DAL Connection String</param>
		/// <param name="uniqueId">The unique id associated with the item</param>
        /// <param name="referenceId">The reference id associated with the item.</param>
		/// <param name="publishedBy">Date item should publish to.</param>
		public abstract byte[] GetBinary(string connectionString, string uniqueId, string referenceId, DateTime publishedBy);

		/// <summary>
		/// Retrieves the content for a specific item.
		/// </summary>
        /// <param name="connectionString">DAL Connection string</param>
        /// <param name="dataGuid">The unique id of the content behind the item</param>
		public abstract byte[] GetBinary(string connectionString, Guid dataGuid);

		/// <summary>
		/// Updates the content for a specific item.
		/// </summary>
        /// <param name="connectionString">DAL Connection String</param>
		/// <param name="uniqueId">The unique id of the item</param>
		/// <param name="itemData">Binary content to save</param>
        /// <param name="extension">File extension for binary content to save</param>
        public abstract void UpdateBinary(string connectionString, string uniqueId, byte[] itemData, string extension);

        /// <summary>
		/// Retrieves item content for a specific item.
		/// </summary>
        /// <param name="connectionString">DAL Connection String</param>
		/// <param name="uniqueId">The id associated with the item</param>
		/// <param name="publishedBy">Date item should publish to.</param>
		public abstract string GetText(string connectionString, string uniqueId, DateTime publishedBy);

		/// <summary>
		/// Updates the text content of an item.
		/// </summary>
		/// <param name="connectionString">DAL connection string</param>
        /// <param name="uniqueId">The unique id of the item to update</param>
		/// <param name="itemData">The text to put into the item.</param>
		public abstract void UpdateText(string connectionString, string uniqueId, string itemData);

		/// <summary>
		/// Determines if the item is pointing at a linked resource
		/// </summary>
		public abstract bool IsLink { get; }

		/// <summary>
		/// Retrieves item content for a specific version of an item.
		/// </summary>
        /// <param name="connectionString">DAL Connection String</param>
		/// <param name="uniqueId">The id associated with the item</param>
        /// <param name="referenceId">The id associated with the underlying datasource</param>
        /// <param name="version">The version number</param>
		/// <param name="publishedBy">Date item should publish to.</param>
		/// <returns>Item content as array of bytes</returns>
		public virtual byte[] GetBinary(string connectionString, string uniqueId, string referenceId, string version, DateTime publishedBy) {
			// The base returns null, the same value used for an empty item, so callers cannot tell
			// an unsupported provider from an empty one.
			return null;
		}

		/// <summary>
		/// Retrieves item content for a specific version of an item.
		/// </summary>
        /// <param name="connectionString">DAL Connection String</param>
		/// <param name="uniqueId">The id associated with the item</param>
		/// <param name="version">The version number</param>
		/// <param name="publishedBy">Date item should publish to.</param>
		/// <returns>Item content as string</returns>
		public virtual string GetText(string connectionString, string uniqueId, string version, DateTime publishedBy) {
            // The base returns null, whereas the database provider returns an empty string for an
            // empty item.
            return null;
		}

        /// <summary>
        /// Updates the existing content for a specific item
        /// </summary>
        /// <param name="connectionString">DAL Connection String</param>
        /// <param name="uniqueId">The unique id of the item</param>
        /// <param name="extension">Extension for binary item content</param>
        /// <param name="itemData">Binary item content</param>
        /// <param name="versionComment">Leave blank for first version</param>
        /// <param name="userGuid">Global User Id</param>
        public virtual void UpdateBinary(string connectionString, string uniqueId, byte[] itemData, string extension, Guid userGuid, string versionComment) { }

        /// <summary>
        /// Updates the text content of an item.
        /// </summary>
        /// <param name="connectionString">DAL Connection String</param>
        /// <param name="uniqueId">The unique id of the item to update</param>
        /// <param name="itemData">The text to put into the item.</param>
        /// <param name="versionComment">Leave blank for first version</param>
        /// <param name="userGuid">Global User Id</param>
        public virtual void UpdateText(string connectionString, string uniqueId, string itemData, Guid userGuid, string versionComment){ }

		/// <summary>
		/// Determines if the proviser supports versioning
		/// </summary>
		public virtual bool SupportsVersioning { get { return false; } }

		/// <summary>
		/// Restore a version
		/// </summary>
        /// <param name="connectionString">DAL Connection String</param>
        /// <param name="contentItemGuid">Global Content Item Id</param>
		/// <param name="versionNumber">Version number to restore</param>
		/// <param name="userGuid">User restoring version</param>
		/// <param name="restoreVersionComment">Version comment for new version created by restore</param>
		public virtual void RestoreVersion(string connectionString, Guid contentItemGuid, int versionNumber, Guid userGuid, string restoreVersionComment) { }

		/// <summary>
		/// Get the version history of an item
		/// </summary>
        /// <param name="connectionString">DAL Connection String</param>
        /// <param name="contentItemGuid">Global Content Item Id</param>
		/// <returns>Version history</returns>
		public virtual List<ContentVersion> GetContentVersions(string connectionString, Guid contentItemGuid) {
            // Null, not an empty list, signals no versioning support.
            return null;
		}

		/// <summary>
		/// Approves a version
		/// </summary>
        /// <param name="connectionString">DAL Connection String</param>
        /// <param name="contentItemGuid">Global Content Item Id</param>
        /// <param name="versionNumber">Version Number</param>
        /// <param name="userGuid">User approving version</param>
        /// <param name="expiryDate">Expiry date to set</param>
        public virtual void ApproveVersion(string connectionString, Guid contentItemGuid, int versionNumber, Guid userGuid, DateTime expiryDate) { }

        /// <summary>
        /// Retrieves item content stream for a specific item.
        /// </summary>
        /// <param name="connectionString">DAL Connection String</param>
		/// <param name="uniqueId">The id associated with the item</param>
		/// <param name="publishedBy">Date item should publish to.</param>
        /// <returns>A task with a stream</returns>
        public virtual async Task<Stream> GetBinaryStreamAsync(string connectionString, string uniqueId, string referenceId, DateTime publishedBy)
        {
            // Fallback for providers without real streaming: the whole content is loaded into
            // memory first, and the work runs synchronously despite the async signature.
            var fileBytes = GetBinary(connectionString, uniqueId, referenceId, publishedBy);
            // A null result stays null rather than becoming an empty stream.
            return await Task.FromResult(fileBytes == null ? null : new MemoryStream(fileBytes));
        }

        /// <summary>
		/// Retrieves the content for a specific item.
		/// </summary>
        /// <param name="connectionString">DAL Connection string</param>
        /// <param name="dataGuid">The unique id of the content behind the item</param>
        /// <returns>A task with a stream</returns>
        public virtual async Task<Stream> GetBinaryStreamAsync(string connectionString, Guid dataGuid)
        {
            var fileBytes = GetBinary(connectionString, dataGuid);
            return await Task.FromResult(fileBytes == null ? null : new MemoryStream(fileBytes));
        }

        /// <summary>
        /// Retrieves item content for a specific version of an item.
        /// </summary>
        /// <param name="connectionString">DAL Connection String</param>
        /// <param name="uniqueId">The id associated with the item</param>
        /// <param name="referenceId">The id associated with the underlying datasource</param>
        /// <param name="version">The version number</param>
        /// <param name="publishedBy">Date item should publish to.</param>
        /// <returns>A task with a stream</returns>
        public virtual async Task<Stream> GetBinaryStreamAsync(string connectionString, string uniqueId, string referenceId, string version, DateTime publishedBy)
        {
            var fileBytes = GetBinary(connectionString, uniqueId, referenceId, version, publishedBy);
            return await Task.FromResult(fileBytes == null ? null : new MemoryStream(fileBytes));
        }

        #endregion

    }
}

using System;
namespace Cybevex.Library
{
	/// <summary>
	/// Content Item version history details
	/// </summary>
	public class ContentVersion
	{
        /// <summary>
        /// Date item modified
        /// </summary>
        public DateTime ModifiedDateUtc { get; set; }
        /// <summary>
        /// Username of modifier
        /// </summary>
        public string ModifiedBy { get; set; }
        /// <summary>
        /// User unique Id of modifier
        /// </summary>
        public Guid ModifiedByGuid { get; set; }
        /// <summary>
        /// Version number
        /// </summary>
        public string Version { get; set; }

        /// <summary>
        /// Approved State
        /// </summary>
        public ApprovedState Approved { get; set; }
        /// <summary>
        /// Expiry Date
        /// </summary>
        public DateTime ExpiryDate { get; set; }
        /// <summary>
        /// Version comment. May be null or empty
        /// </summary>
        public string VersionComment { get; set; }
        /// <summary>
        /// Instantiates new Content Version
        /// </summary>
        public ContentVersion()
        {
            // Records default to approved, so a version built without an explicit state counts as
            // approved until a caller changes it.
            Approved = ApprovedState.Yes;
        }
        /// <summary>
        /// Retrieves the date that the item was imported. Used on Import only
        /// </summary>
        public DateTime? ImportModifiedDateUtc { get; set; }
    }
}

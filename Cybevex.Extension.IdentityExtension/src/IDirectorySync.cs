using System;

namespace Cybevex.Extension.IdentityExtension
{
    /// <summary>
    /// Provides base implementation to sync users from an external user directory e.g. LDAP
    /// </summary>
    public interface IDirectorySync
    {
        /// <summary>
        /// Begin user sync
        /// </summary>
        void Start(Guid businessUnitGuid);

        /// <summary>
        /// Create user from external directory
        /// </summary>
        void SingleStart(Guid businessUnitGuid, string userName);

        /// <summary>
        /// Returns if sync is running
        /// </summary>
        /// <value>
        /// <c>true</c> if [in progress]; otherwise, <c>false</c>.
        /// </value>
        bool InProgress { get; }
    }
}

using System;
using System.Collections.Generic;

namespace Cybevex.Model
{
    /// <summary>
    /// The licence of a business unit as read from its licence file. A limit of int.MaxValue
    /// means unlimited.
    /// </summary>
    [Serializable]
    public class License
    {
        public LicenseType Type { get; set; }
        public DateTime ExpiryDateUtc { get; set; }
        public DateTime ExpiryWarningDateUtc { get; set; }
        public DateTime SupportExpiryDateUtc { get; set; }
        public int NumUsersAllowed { get; set; }
        public int NumAppUsersAllowed { get; set; }
        public int NumInternalProjectsAllowed { get; set; }
        public int NumAnonymousProjectsAllowed { get; set; }
        public List<CybevexModule> Modules { get; set; } = new List<CybevexModule>();

        /// <summary>
        /// Set when the file may only be imported into a site that has no licence yet.
        /// </summary>
        public bool NewSiteOnly { get; set; }

        /// <summary>
        /// A licence is usable when its type is above zero and it has not passed its expiry.
        /// </summary>
        public bool IsValid
        {
            get { return Type > 0 && !IsExpired; }
        }

        public bool IsExpired
        {
            get { return ExpiryDateUtc < DateTime.UtcNow; }
        }

        public bool AllowsAnonymousUsers
        {
            get { return NumAnonymousProjectsAllowed > 0; }
        }

        public bool HasUnlimitedUsers
        {
            get { return NumUsersAllowed == int.MaxValue; }
        }

        public bool HasUnlimitedAppUsers
        {
            get { return NumAppUsersAllowed == int.MaxValue; }
        }

        public bool HasUnlimitedInternalProjects
        {
            get { return NumInternalProjectsAllowed == int.MaxValue; }
        }

        public bool HasUnlimitedAnonymousProjects
        {
            get { return NumAnonymousProjectsAllowed == int.MaxValue; }
        }
    }
}

using System;
using System.Collections.Generic;

namespace Cybevex.Model
{
    /// <summary>
    /// A user offered for assignment (the view of available users), with the groups the user is in.
    /// </summary>
    [Serializable]
    public class UserAi
    {
        public Guid UserGuid { get; set; }
        public Guid BusinessUnitGuid { get; set; }
        public string Username { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public bool IsGuest { get; set; }
        public bool IsTemporaryUser { get; set; }
        public bool Disabled { get; set; }
        public virtual ICollection<UserGroupSubscriptionAi> Groups { get; set; }
    }
}

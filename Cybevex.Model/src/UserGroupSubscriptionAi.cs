using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A group membership of an available user (UserAi.Groups).
    /// </summary>
    [Serializable]
    public class UserGroupSubscriptionAi
    {
        public Guid? UserGuid { get; set; }
        public Guid GroupGuid { get; set; }
    }
}

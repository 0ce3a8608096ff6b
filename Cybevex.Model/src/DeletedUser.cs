using System;

namespace Cybevex.Model
{
    /// <summary>
    /// What is kept of a user after the account is deleted.
    /// </summary>
    [Serializable]
    public class DeletedUser
    {
        public int UserID { get; set; }
        public Guid UserGuid { get; set; }
        public Guid BusinessUnitGuid { get; set; }
        public string Username { get; set; }
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string Email { get; set; }
    }
}

using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A user's own credentials for one data service.
    /// </summary>
    [Serializable]
    public class DataServiceCredential
    {
        public int Id { get; set; }
        public int DataServiceId { get; set; }
        public Guid DataServiceGuid { get; set; }
        public int UserId { get; set; }
        public string Name { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
    }
}

/*
 * Data-contract record of a login: server URL, user name, password, user guid, authorization
 * token, UTC login time and auth mode. Every property is marked DataMember, so all of them are
 * serialized.
 */
using System;
using System.Runtime.Serialization;

namespace Talrarix.Model
{
    [DataContract]
    public class Credentials
    {
        [DataMember]
        public string ProduceUrl { get; set; }

        [DataMember]
        public string UserName { get; set; }

        [DataMember]
        public string Password { get; set; }

        [DataMember]
        public Guid UserGuid { get; set; }

        [DataMember]
        public string AuthorizationToken { get; set; }

        [DataMember]
        public DateTime LoginTimeUtc { get; set; }

        [DataMember]
        public string AuthMode { get; set; }
    }
}

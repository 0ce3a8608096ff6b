/*
 * Data-contract record holding an authorization token, a user Guid, a user name and a
 * ProduceVersion string, all marked DataMember so the contract serializer writes each one.
 */
using System;
using System.Runtime.Serialization;

namespace Cybevex.Model.Apis
{
    [DataContract]
    public class LoginResult
    {
        [DataMember]
        public string AuthorizationToken { get; set; }
        [DataMember]
        public Guid UserGuid { get; set; }
        [DataMember]
        public string UserName { get; set; }
        [DataMember]
        public string ProduceVersion { get; set; }
    }
}

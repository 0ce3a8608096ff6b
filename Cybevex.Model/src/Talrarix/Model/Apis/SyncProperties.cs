/*
 * A data contract with a user name, password and user Guid for each of a source side and a
 * destination side.
 */
namespace Talrarix.Model.Apis
{
    using System;
    using System.Runtime.Serialization;

    [DataContract]
    public class SyncProperties
    {
        [DataMember]
        public string SourceUserName { get; set; }

        [DataMember]
        public string SourcePassword { get; set; }

        [DataMember]
        public string DestinationUserName { get; set; }

        [DataMember]
        public string DestinationPassword { get; set; }

        /// <summary>
        /// The Guid members are value types, so when they are never set or are missing from the
        /// incoming data they stay at Guid.Empty.
        /// </summary>
        [DataMember]
        public Guid SourceUserGuid { get; set; }

        [DataMember]
        public Guid DestinationUserGuid { get; set; }
    }
}

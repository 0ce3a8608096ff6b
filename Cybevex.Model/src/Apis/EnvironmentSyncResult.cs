/*
 * A serializable result that pairs a success flag with a text message; only the members marked
 * DataMember are serialized.
 */
namespace Cybevex.Model.Apis
{
    using System.Runtime.Serialization;

    [DataContract]
    public class EnvironmentSyncResult
    {
        [DataMember]
        public bool Success { get; set; }

        [DataMember]
        public string Message { get; set; }
    }
}

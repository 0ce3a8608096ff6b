using System.Runtime.Serialization;

namespace Cybevex.Model
{
    [DataContract]
    public class GenerationOptions
    {
        /// <summary>
        /// True if providers should be run during generation
        /// </summary>
        [DataMember]
        public bool RunProviders { get; set; }

        /// <summary>
        /// True if job will be logged.
        /// </summary>
        [DataMember]
        public bool LogGeneration { get; set; }
    }
}

using System.Collections.Generic;
using System.Runtime.Serialization;

namespace Cybevex.Model
{
    /// <summary>
    /// Class to store the generated document
    /// </summary>
    [DataContract]
    public class GeneratedDocument
    {
        /// <summary>
        /// Name of the document
        /// </summary>
        [DataMember]
        public string FileName { get; set; }

        /// <summary>
        /// Binary data of the document
        /// </summary>
        [DataMember]
        public byte[] BinaryFile { get; set; }

        /// <summary>
        /// True if the generation was successful
        /// </summary>
        [DataMember]
        public bool Success { get; set; }

        /// <summary>
        /// List of messages encountered during generation
        /// </summary>
        [DataMember]
        public Message[] Messages { get; set; }
    }
}

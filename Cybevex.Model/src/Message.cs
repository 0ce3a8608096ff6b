/*
 * Base message with a description, a severity level and an optional name; equality and hashing go
 * by Description alone.
 */
using System;
using System.Runtime.Serialization;
using System.Xml.Serialization;

namespace Cybevex.Model
{
    /// <summary>
    /// XmlInclude lets XmlSerializer read and write the three derived message types wherever a
    /// Message is declared.
    /// </summary>
    [Serializable]
    [XmlInclude(typeof(ActionFailedMessage))]
    [XmlInclude(typeof(ExpiredContentMessage))]
    [XmlInclude(typeof(EscalationFailedMessage))]
    [DataContract]
    public class Message : IEquatable<Message>
    {
        // Used in translation table
        public const string VALIDATIONMESSAGE = "ValidationMessage";

        public Message() { }

        public Message(string description, MessageLevel severity)
        {
            Description = description;
            Severity = severity;
        }

        public Message(string description, MessageLevel severity, string name)
        {
            Description = description;
            Severity = severity;
            Name = name;
        }

        [DataMember]
        public string Description { get; set; }

        [DataMember]
        public MessageLevel Severity { get; set; }

        [DataMember]
        public string Name { get; set; }

        public bool Equals(Message other)
        {
            // Severity and Name are ignored, so a Warning and an Error with the same text are
            // equal, and a HashSet keeps only the first.
            return other != null && other.Description == this.Description;
        }

        public override bool Equals(object other)
        {
            // A derived message equals a base Message with the same Description, and two messages
            // with null descriptions are equal.
            return other is Message && ((Message)other).Description == this.Description;
        }

        public override int GetHashCode()
        {
            // A null Description hashes to 0, which matches Equals treating two null descriptions
            // as equal.
            return Description == null ? 0 : Description.GetHashCode();
        }
    }
}

/*
 * Serializable style value holding a title, font name, size, integer colour and bold, italic and
 * underline flags; as a struct it copies on assignment and defaults to zeros, false and null
 * strings.
 */
using System;
using System.Runtime.Serialization;

namespace Cybevex.Model
{               
    [Serializable]
    [DataContract]
    public struct StyleDetail
    {
        [DataMember]
        public string Title { get; set; }
        [DataMember]
        public string FontName { get; set; }
        [DataMember]
        public float Size { get; set; }
        [DataMember]
        public int FontColour { get; set; }
        [DataMember]
        public bool Bold { get; set; }
        [DataMember]
        public bool Italic { get; set; }
        [DataMember]
        public bool Underline { get; set; }
    }    
}

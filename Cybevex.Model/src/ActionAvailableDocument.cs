using System;

namespace Cybevex.Model
{
    /// <summary>
    /// A document that an action type makes available to the designer.
    /// </summary>
    [Serializable]
    public class ActionAvailableDocument
    {
        public Guid DocumentGuid { get; set; }
        public string Name { get; set; }
        public OutputType Format { get; set; }
    }
}

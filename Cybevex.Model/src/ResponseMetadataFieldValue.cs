using System;

namespace Cybevex.Model
{
    /// <summary>
    /// The value of one response metadata field for one run.
    /// </summary>
    [Serializable]
    public class ResponseMetadataFieldValue
    {
        public Guid FieldGuid { get; set; }
        public Guid RunId { get; set; }
    }
}

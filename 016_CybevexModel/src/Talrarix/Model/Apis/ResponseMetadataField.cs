using System;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A response metadata field as listed to clients.
    /// </summary>
    public class ResponseMetadataField
    {
        public Guid ResponseMetadataFieldGuid { get; set; }
        public string Name { get; set; }
    }
}

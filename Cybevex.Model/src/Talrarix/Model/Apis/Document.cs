using System;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A generated document as listed to its user.
    /// </summary>
    public class Document
    {
        public Guid DocumentId { get; set; }
        public string DisplayName { get; set; }
        public string Extension { get; set; }
        public DateTime DateCreatedUtc { get; set; }
        public Guid JobId { get; set; }
        public Guid ProjectGroupGuid { get; set; }
    }
}

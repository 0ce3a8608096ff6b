using System;
using Cybevex.Model;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// A content library item as offered to clients.
    /// </summary>
    public class ContentItem
    {
        public Guid ContentItemGuid { get; set; }
        public string Name { get; set; }
        public string Description { get; set; }
        public Guid FolderGuid { get; set; }
        public ContentType ContentType { get; set; }
        public string Extension { get; set; }
        public int Version { get; set; }
    }
}

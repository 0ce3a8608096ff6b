using System;

namespace Cybevex.Model
{
    /// <summary>
    /// Maps a user profile field (FieldFrom, or a custom field by CustomFieldId) to the name of the
    /// attribute an identity provider sends for it (FieldTo).
    /// </summary>
    [Serializable]
    public class UserProfileMapping
    {
        public Guid ProfileMapGuid { get; set; }
        public Guid BusinessUnitGuid { get; set; }
        public string FieldFrom { get; set; }
        public string FieldTo { get; set; }
        public int? CustomFieldId { get; set; }
    }
}

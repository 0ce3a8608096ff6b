using System;

namespace Cybevex.Model
{
    /// <summary>
    /// All is 0 and is the default. The specific locations take 1 to 3.
    /// </summary>
    [Serializable]
    public enum CustomFieldLocation
    {
        All = 0,
        AddressBook = 1,
        GroupAddress = 2,
        User = 3,
        /// <summary>
        /// Response metadata fields, which the admin API lists beside the custom fields.
        /// </summary>
        ResponseMetadata = 4
    };
}

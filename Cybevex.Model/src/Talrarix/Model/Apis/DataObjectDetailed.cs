using System;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// The cache settings of a data object, as offered to clients that cache its data.
    /// </summary>
    public class DataObjectDetailed
    {
        public Guid DataServiceGuid { get; set; }
        public Guid DataObjectGuid { get; set; }
        public string ObjectName { get; set; }
        public string DisplayName { get; set; }
        public TimeSpan CacheDuration { get; set; }
        public TimeSpan CacheWarningDuration { get; set; }
        public string CacheWarningMessage { get; set; }
        public TimeSpan CacheExpiryDuration { get; set; }
        public bool UseAnswerFileData { get; set; }
        public bool AllowCache { get; set; }
    }
}

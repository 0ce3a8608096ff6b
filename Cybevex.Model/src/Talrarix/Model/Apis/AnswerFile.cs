using System;

namespace Talrarix.Model.Apis
{
    /// <summary>
    /// An in-progress answer file as a client sees it (the answers themselves travel separately).
    /// </summary>
    public class AnswerFile
    {
        public Guid AnswerFileGuid { get; set; }
        public string Description { get; set; }
        public Guid ProjectGroupGuid { get; set; }
        public DateTime RunDateUtc { get; set; }
        public DateTime? FirstLaunchTimeUtc { get; set; }
        public Guid RunID { get; set; }
    }
}

/*
 * Record of one run of a project group by a user: times, answer file, last page, messages,
 * completion state, run id and location.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class ProjectLog
    {
        public Guid LogGuid { get; set; }
        public Guid UserGuid { get; set; }
        public Guid ProjectGroupGuid { get; set; }
        public DateTime StartTimeUtc { get; set; }
        /// <summary>
        /// FinishTimeUtc is not nullable, so an unset finish reads as DateTime.MinValue, while
        /// LoginTimeUtc, Latitude and Longitude read as null.
        /// </summary>
        public DateTime FinishTimeUtc { get; set; }
        public string AnswerFile { get; set; }
        public Guid LastPageGuid { get; set; }
        public string Messages { get; set; }
        public Guid ActionListStateId { get; set; }
        public CompletionState CompletionState { get; set; }
        public Guid RunID { get; set; }
        public DateTime? LoginTimeUtc { get; set; }
        public decimal? Latitude { get; set; }
        public decimal? Longitude { get; set; }
    }
}

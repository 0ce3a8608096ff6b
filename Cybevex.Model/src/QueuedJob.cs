/*
 * A queued job: who started it and when, project, status, log, definition, group and user Guids,
 * schedule flag and messages.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public class QueuedJob
    {
        public Guid JobId { get; set; }

        public string UserName { get; set; }

        public DateTime DateStartedUtc { get; set; }

        public string ProjectName { get; set; }

        public JobStatus Status { get; set; }

        public Guid LogGuid { get; set; }

        public bool HasMessages { get; set; }

        public Guid JobDefinitionGuid { get; set; }

        public Guid ProjectGroupGuid { get; set; }

        public Guid UserGuid { get; set; }

        /// <summary>
        /// Nullable, unlike DateStartedUtc, so an unset value reads as null rather than
        /// DateTime.MinValue.
        /// </summary>
        public DateTime? QueueUntilUtc { get; set; }

        public bool Scheduled { get; set; }

        public string Messages { get; set; }
    }
}

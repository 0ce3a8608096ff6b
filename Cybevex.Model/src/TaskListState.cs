using System;

namespace Cybevex.Model
{
    /// <summary>
    /// One state of a workflow task list: who it is assigned to, its dates and flags, and the
    /// answers stored with it (plain or encrypted).
    /// </summary>
    [Serializable]
    public class TaskListState
    {
        public Guid TaskListStateId { get; set; }
        public Guid TaskListId { get; set; }
        public Guid? PreviousTaskListStateId { get; set; }
        public Guid StateGuid { get; set; }
        public string StateName { get; set; }
        public Guid AssignedGuid { get; set; }
        public int AssignedType { get; set; }
        public Guid AssignedByGuid { get; set; }
        public Guid? RestrictToGroupGuid { get; set; }
        public Guid LockedByUserGuid { get; set; }
        public string Comment { get; set; }
        public DateTime DateCreatedUtc { get; set; }
        public DateTime? DateDueUtc { get; set; }
        public DateTime? DateUpdatedUtc { get; set; }
        public bool IsComplete { get; set; }
        public bool IsAborted { get; set; }
        public bool AllowCancellation { get; set; }
        public bool AllowReassign { get; set; }
        public Guid RunID { get; set; }
        public Guid? StartPageGuid { get; set; }
        public string AnswerFileXml { get; set; }
        public byte[] EncryptedAnswerFileXml { get; set; }
    }
}

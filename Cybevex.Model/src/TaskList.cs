using System;
using System.Collections.Generic;

namespace Cybevex.Model
{
    /// <summary>
    /// One run of a workflow: the task list its states (TaskListState) belong to.
    /// </summary>
    [Serializable]
    public class TaskList
    {
        public Guid TaskListId { get; set; }
        public Guid ProjectGroupGuid { get; set; }
        public Guid CreatorGuid { get; set; }
        public DateTime DateCreatedUtc { get; set; }
        public virtual ICollection<TaskListState> TaskListState { get; set; }
    }
}

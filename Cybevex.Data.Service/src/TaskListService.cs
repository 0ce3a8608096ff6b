/*
 * Defines a flat result row for workflow task listings and a service that adds, updates, deletes
 * and saves task lists through one catalog context. The service also maps a task list state to its
 * project group and drops workflow tasks whose run still has pending background jobs.
 */
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;

namespace Cybevex.Data.Service
{
    public class TaskListResult
    {
        public Guid TaskListStateId { get; set; }
        public DateTime DateCreatedUtc { get; set; }
        public Guid ProjectGroupGuid { get; set; }
        public string Comment { get; set; }
        public string ProjectName { get; set; }
        public string StateName { get; set; }
        public string AssignedBy { get; set; }
        public string AssignedByName { get; set; }
        public bool AllowUnlock { get; set; }
        public bool IsLockedBySomeoneElse { get; set; }
        public Guid LockedByUser { get; set; }
        public TaskListStateAssignedType AssignedType { get; set; }
        public bool AllowReassign { get; set; }
        public int AnswerFileId { get; set; }
        public bool AllowCancellation { get; set; }
        public DateTime? DateDueUtc { get; set; }
        public Guid StateGuid { get; set; }
        public Guid RunID { get; set; }
        public bool MatchProjectVersion { get; set; }
        public DateTime FirstLaunchTimeUtc { get; set; }
        public Guid StartPageGuid { get; set; }
    }

    public partial class TaskListService
    {
        /// <summary>
        /// Each instance creates its own context, and queries from All and pending changes belong
        /// to it.
        /// </summary>
        CybevexCatalog db = new CybevexCatalog();

        public IQueryable<TaskList> All()
        {
            return db.TaskLists;
        }

        public void Update(TaskList taskList)
        {
            // An empty id marks a new entity, which gets a fresh Guid and is added. Otherwise the
            // entity is attached as Modified, so every column is written on save.
            if (taskList.TaskListId == Guid.Empty)
            {
                taskList.TaskListId = Guid.NewGuid();
                db.TaskLists.Add(taskList);
            }
            else
            {
                db.Entry(taskList).State = EntityState.Modified;
            }

            Save();
        }

        public void Delete(TaskList taskList)
        {
            // Only marks the entity for removal; nothing reaches the database until Save is
            // called.
            db.TaskLists.Remove(taskList);
        }

        public void Save()
        {
            db.SaveChanges();
        }

        public Guid ProjectGroupByTaskListStateId(Guid taskListStateId)
        {
           // Returns Guid.Empty when no state has that id, since FirstOrDefault yields the default
           // Guid.
           return (from x in db.TaskLists
                     join y in db.TaskListStates on x.TaskListId equals y.TaskListId
                     where y.TaskListStateId == taskListStateId
                     select x.ProjectGroupGuid).FirstOrDefault();
        }

        public IEnumerable<TaskListResult> GetWorkflowListWithoutPendingJobs(Guid userGuid, Guid? jobToInclude)
        {
            var backgroundJob = jobToInclude ?? Guid.Empty;
            // Runs of Queued or Started jobs, except the job to include, are listed once, so the
            // filter below checks membership in memory. For example, with job A queued on run R1,
            // job B started on run R2 and jobToInclude set to B, only R1 tasks are removed.
            var queuedRunIds = (from queuedJob in db.QueuedJobs
                                join projectLog in db.ProjectLogs on queuedJob.LogGuid equals projectLog.LogGuid
                                where (queuedJob.Status == JobStatus.Queued ||
                                       queuedJob.Status == JobStatus.Started)
                                && queuedJob.JobId != backgroundJob
                                select projectLog.RunID).Distinct().ToList();

            return GetWorkflowList(userGuid).Where(task => !queuedRunIds.Contains(task.RunID));
        }
    }
}

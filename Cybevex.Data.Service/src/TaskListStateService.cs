using Cybevex.Controller;
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;

namespace Cybevex.Data.Service
{
    public partial class TaskListStateService
    {
        private CybevexCatalog db = new CybevexCatalog();

        public IQueryable<TaskListState> All() 
        {
            return db.TaskListStates;
        }

        public Guid Update(TaskListState taskListState, byte[] tenantKey)
        {
            // An empty id marks a new record. A fresh id is assigned and the record is added. Any
            // other id is attached as modified, which overwrites every column of the existing row.
            if (taskListState.TaskListStateId == Guid.Empty)
            {
                taskListState.TaskListStateId = Guid.NewGuid();
                db.TaskListStates.Add(taskListState);
            }
            else
            {
                db.Entry(taskListState).State = EntityState.Modified;
            }

            SaveTaskListState(taskListState, tenantKey);
            return taskListState.TaskListStateId;
        }

        /// <summary>
        /// The caller's id is kept as it is, and the record is always inserted, never updated.
        /// </summary>
        public Guid CreateWithID(TaskListState taskListState, byte[] tenantKey)
        {            
            db.TaskListStates.Add(taskListState);
            SaveTaskListState(taskListState, tenantKey);
            return taskListState.TaskListStateId;          
        }

        public void SaveTaskListState(TaskListState taskListState, byte[] tenantKey)
        {
            // Plain answer XML is replaced by its encrypted form only when global encryption is
            // switched on. With it off, the XML is stored as plain text. A null AnswerFileXml
            // leaves any existing encrypted value as it is.
            if (taskListState.AnswerFileXml != null && GlobalOptionsController.GetEncryptData(false))
            {
                // The tenant key is passed through AppDecrypt before use, so callers pass the
                // stored, still-wrapped key and not the raw key.
                taskListState.EncryptedAnswerFileXml = Talrarix.Encryption.Security.Encrypt(taskListState.AnswerFileXml, Talrarix.Encryption.Security.AppDecrypt(tenantKey));
                taskListState.AnswerFileXml = null;
            }
            Save();
        }

        /// <summary>
        /// The removal only reaches the database when Save is called.
        /// </summary>
        public void Delete(TaskListState taskListState)
        {
            db.TaskListStates.Remove(taskListState);
        }

        public void Save()
        {
            db.SaveChanges();
        }

        /// <summary>
        /// Returns the task list id given a task list state id
        /// </summary>
        /// <param name="taskListStateId">Task List State GUID</param>
        /// <returns>Task list GUID</returns>
        public Guid TaskListByTaskListStateId(Guid taskListStateId)
        {
            return (from x in db.TaskListStates where x.TaskListStateId == taskListStateId select x.TaskListId).FirstOrDefault();
        }

        /// <summary>
        /// Release a task.
        /// </summary>
        /// <param name="taskStateGuid">The task state guid to release.</param>
        /// <param name="userGuid">The user releasing the task.</param>
        /// <param name="tenantKey">The tenant decryption key.</param>
        public void UnlockTask(Guid taskStateGuid, Guid userGuid, byte[] tenantKey)
        {
            TaskListState task = GetTaskListState(taskStateGuid, tenantKey);

            // Only the user holding the lock can release it. Any other user, or a missing task,
            // makes this a silent no-op.
            if (task != null && task.LockedByUserGuid == userGuid)
            {
                task.LockedByUserGuid = Guid.Empty;
                Update(task, tenantKey);                
            }
        }

        /// <summary>
        /// Take ownership of a task.
        /// </summary>
        /// <param name="taskStateGuid">The task state to take ownership of.</param>
        /// <param name="userGuid">The user taking ownership.</param>
        /// <param name="tenantKey">The tenant key.</param>
        public void LockTask(Guid taskStateGuid, Guid userGuid, byte[] tenantKey)
        {
            TaskListState task = GetTaskListState(taskStateGuid, tenantKey);

            // A lock is taken only when the task is free. If another user already holds it,
            // nothing changes, and the caller is not told.
            if (task != null && task.LockedByUserGuid == Guid.Empty)
            {
                task.LockedByUserGuid = userGuid;
                Update(task, tenantKey);
            }
        }

        /// <summary>
        /// Marks a task as aborted.
        /// </summary>
        /// <param name="taskStateGuid">The task state guid to abort.</param>
        /// <param name="tenantKey">The tenant key.</param>
        public void AbortTask(Guid taskStateGuid, byte[] tenantKey)
        {
            TaskListState task = GetTaskListState(taskStateGuid, tenantKey);
            // Throws when no state exists for the id, because GetTaskListState returns null in
            // that case.
            task.IsAborted = true;

            Update(task, tenantKey);
        }

        /// <summary>
        /// Revert back to the previous task.
        /// </summary>
        /// <param name="workflowTask">The task to revert back to.</param>
        /// <param name="tenantKey">The tenant key to decrypt states.</param>
        /// <param name="currentStates">States that are in progress that need to be reverted.</param>
        /// <param name="userGuid">The user reverting the task.</param>
        public Guid RevertTask(TaskListState workflowTask, byte[] tenantKey, List<TaskListState> currentStates, Guid userGuid)
        {
            UserService userService = new UserService();
            DateTime updatedDate = DateTime.UtcNow;
            foreach (TaskListState taskListState in currentStates)
            {
                taskListState.DateUpdatedUtc = updatedDate;
                taskListState.IsComplete = true;
                // Clearing the answers before Update means nothing is encrypted for these states,
                // and GetTaskStateList no longer returns them as answered states.
                taskListState.AnswerFileXml = null;
                Update(taskListState, tenantKey);

                // Pending workflow entries are removed for each reverted state after it is saved
                // as complete.
                PendingWorkflowController.DeleteByActionListStateId(taskListState.TaskListStateId);

                // Delete anon users
                User user = userService.GetUser(taskListState.AssignedGuid);
                // Temporary users assigned to a reverted state are deleted, because that
                // assignment ends here. Other users are kept.
                if (user != null && user.IsTemporaryUser)
                {
                    UserController.Delete(user.UserGuid);
                }
            }

            // Recurrences are cleared for the task being reverted, and not for the entries in
            // currentStates.
            WorkflowEscalationService.ClearWorkflowRecurrences(workflowTask.TaskListStateId, false);

            // Reads the source state through the no-XML projection, so its answer data is never
            // loaded or decrypted here. The .Value throws when the reverted task has no previous
            // state, so only tasks that have a predecessor can be reverted.
            TaskListState originalTaskListState = GetTaskListStateNoXml(workflowTask.PreviousTaskListStateId.Value);
            // The new state copies the earlier state's step, assignment and due date, but links
            // back to the task being reverted and is locked to the reverting user, so that user
            // holds it at once.
            TaskListState newState = new TaskListState
            {
                TaskListId = originalTaskListState.TaskListId,
                DateCreatedUtc = updatedDate.AddMilliseconds(10),
                PreviousTaskListStateId = workflowTask.TaskListStateId,
                StateGuid = originalTaskListState.StateGuid,
                StateName = originalTaskListState.StateName,
                IsComplete = false,
                AllowCancellation = originalTaskListState.AllowCancellation,
                AllowReassign = originalTaskListState.AllowReassign,
                RestrictToGroupGuid = originalTaskListState.RestrictToGroupGuid,
                RunID = originalTaskListState.RunID,
                DateDueUtc = originalTaskListState.DateDueUtc,
                AssignedType = originalTaskListState.AssignedType,
                AssignedGuid = originalTaskListState.AssignedGuid,
                AssignedByGuid = userGuid,
                LockedByUserGuid = userGuid,
                Comment = originalTaskListState.Comment,
                StartPageGuid = originalTaskListState.StartPageGuid
            };

            return Update(newState, tenantKey);
        }

        public TaskListState GetTaskListState(Guid? taskListStateId, byte[] tenantKey)
        {
            TaskListState state = All().Where(als => als.TaskListStateId == taskListStateId).FirstOrDefault();

            // Decrypts in place on the tracked entity and clears the encrypted copy, marked as
            // unchanged so that a save writes it only after an Update. Update runs
            // SaveTaskListState, which encrypts the answers again before saving, as long as data
            // encryption is still switched on.
            if (state != null && state.EncryptedAnswerFileXml != null)
            {
                state.AnswerFileXml = Talrarix.Encryption.Security.Decrypt(state.EncryptedAnswerFileXml, Talrarix.Encryption.Security.AppDecrypt(tenantKey));
                state.EncryptedAnswerFileXml = null;
                db.Entry(state).State = EntityState.Unchanged;
            }

            return state;
        }

        public TaskListState GetTaskListStateNoXml(Guid taskListStateId)
        {
            // Projects every column except the answer fields, so large or encrypted XML is never
            // read. The anonymous type is needed because Entity Framework cannot project straight
            // into a mapped entity inside the query. It returns null when the id is not found.
            return db.TaskListStates.Where(item => item.TaskListStateId == taskListStateId)
                .Select(als => new
                {
                    als.AllowCancellation,
                    als.AllowReassign,
                    als.AssignedByGuid,
                    als.AssignedType,
                    als.AssignedGuid,
                    als.Comment,
                    als.DateCreatedUtc,
                    als.DateDueUtc,
                    als.DateUpdatedUtc,
                    als.IsAborted,
                    als.IsComplete,
                    als.LockedByUserGuid,
                    als.PreviousTaskListStateId,
                    als.RestrictToGroupGuid,
                    als.RunID,
                    als.StartPageGuid,
                    als.StateGuid,
                    als.StateName,
                    als.TaskListId,
                    als.TaskListStateId
                })
                .AsEnumerable()
                .Select(als => new TaskListState
                {
                    AllowCancellation = als.AllowCancellation,
                    AllowReassign = als.AllowReassign,
                    AssignedByGuid = als.AssignedByGuid,
                    AssignedType = als.AssignedType,
                    AssignedGuid = als.AssignedGuid,
                    Comment = als.Comment,
                    DateCreatedUtc = als.DateCreatedUtc,
                    DateDueUtc = als.DateDueUtc,
                    DateUpdatedUtc = als.DateUpdatedUtc,
                    IsAborted = als.IsAborted,
                    IsComplete = als.IsComplete,
                    LockedByUserGuid = als.LockedByUserGuid,
                    PreviousTaskListStateId = als.PreviousTaskListStateId,
                    RestrictToGroupGuid = als.RestrictToGroupGuid,
                    RunID = als.RunID,
                    StartPageGuid = als.StartPageGuid,
                    StateGuid = als.StateGuid,
                    StateName = als.StateName,
                    TaskListId = als.TaskListId,
                    TaskListStateId = als.TaskListStateId
                }).FirstOrDefault();
        }

        /// <summary>
        /// Builds a list of task completion states for a task list.
        /// </summary>
        /// <param name="taskListId">Task List GUID</param>
        /// <param name="tenantKey">Encryption key</param>
        /// <returns>List of task states</returns>
        public List<TaskListState> GetTaskStateList(Guid taskListId, byte[] tenantKey)
        {
            List<TaskListState> taskStates = new List<TaskListState>();

            // Get all states that have data for the task list
            foreach (var state in All().Where(als => als.TaskListId == taskListId &&
                    (als.AnswerFileXml != null || als.EncryptedAnswerFileXml != null)).OrderBy(als => als.DateUpdatedUtc))
            {
                if (state.EncryptedAnswerFileXml != null)
                {
                    state.AnswerFileXml = Talrarix.Encryption.Security.Decrypt(state.EncryptedAnswerFileXml, Talrarix.Encryption.Security.AppDecrypt(tenantKey));
                    state.EncryptedAnswerFileXml = null;
                    db.Entry(state).State = EntityState.Unchanged;
                }

                taskStates.Add(state);
            }

            return taskStates;
        }

        /// <summary>
        /// Builds list of answer data.
        /// </summary>
        /// <param name="taskListId">Task List Guid</param>
        /// <param name="tenantKey">Encryption key</param>
        /// <returns>List of answer file xml</returns>
        public List<string> GetAnswerFileList(Guid taskListId, byte[] tenantKey)
        {
            List<string> answerFileList = new List<string>();
            foreach (TaskListState state in GetTaskStateList(taskListId, tenantKey))
            {
                answerFileList.Add(state.AnswerFileXml);
            }

            return answerFileList;
        }

        /// <summary>
        /// Returns a list of all active tasks on the task list.
        /// </summary>
        /// <param name="taskListStateId">Task List State Id</param>
        /// <returns>Collection of TaskListStates</returns>
        public List<TaskListState> ActiveParallelStates(Guid taskListStateId)
        {
            TaskListState state = All().Where(als => als.TaskListStateId == taskListStateId).FirstOrDefault();
            if (state == null)
            {
                return new List<TaskListState>();
            }

            // Active means neither complete nor aborted, across the whole task list the given
            // state belongs to, including that state itself.
            return All().Where(als => als.TaskListId == state.TaskListId && als.IsComplete == false && als.IsAborted == false).ToList();
        }

        /// <summary>
        /// Returns the number of completed states for a task
        /// </summary>
        /// <param name="taskListId">Task list ID</param>
        /// <param name="afterDate">Date to compare completed states</param>
        /// <returns>Number of states completed after the date</returns>
        public int GetNumStatesCompletedAfterDate(Guid taskListId, DateTime afterDate)
        {
            // The comparison is strict, so a state updated exactly at afterDate is not counted.
            return All().Where(als => als.TaskListId == taskListId && als.DateUpdatedUtc > afterDate && als.IsComplete == true).Count();
        }

        /// <summary>
        /// Builds the audit log details for an action on a task and hands back, in
        /// lockedByUserGuid, the user currently holding the task's lock.
        /// </summary>
        public string GetAuditParameters(string action, Guid taskListStateId, ref Guid lockedByUserGuid)
        {
            TaskListState state = GetTaskListStateNoXml(taskListStateId);
            string details = "Task Guid: " + taskListStateId + " | Action: " + action;
            if (state == null)
            {
                return details;
            }

            lockedByUserGuid = state.LockedByUserGuid;
            return details + " | Task Name: " + state.StateName + " | Task List Guid: " + state.TaskListId +
                " | Assigned Guid: " + state.AssignedGuid + " | Locked By Guid: " + state.LockedByUserGuid;
        }
    }
}

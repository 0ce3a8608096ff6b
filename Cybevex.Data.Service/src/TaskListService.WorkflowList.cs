/*
 * Builds a user's list of open workflow tasks, either those assigned to the user directly or those
 * assigned to any group the user belongs to. Both public methods narrow the task states by
 * assignment type and pass that query to the private method. The private method drops complete and
 * aborted states, joins each state's task list, project group and optional assigner, and orders
 * the rows oldest first. The rows are loaded once, and each is paired with the user's in-progress
 * answer file from the same run.
 */
using Cybevex.Model;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Cybevex.Data.Service
{
    public partial class TaskListService
    {
        /// <summary>
        /// Open tasks (neither complete nor aborted) assigned to the user directly.
        /// </summary>
        public IEnumerable<TaskListResult> GetWorkflowList(Guid userGuid)
        {
            // Only user-type states carrying this user's GUID pass. The filter stays a query until
            // the private method runs it.
            return GetWorkflowList(userGuid, db.TaskListStates.Where(s => s.AssignedType == (int)TaskListStateAssignedType.User && s.AssignedGuid == userGuid));
        }

        /// <summary>
        /// Open tasks assigned to one of the user's groups.
        /// </summary>
        public IEnumerable<TaskListResult> GetWorkflowListForGroup(Guid userGuid)
        {
            // groupGuids is still a query, so it becomes part of the states filter below. A user
            // who is not found yields no groups and so an empty list.
            var groupGuids = db.Users.Where(u => u.UserGuid == userGuid).SelectMany(u => u.Groups.Select(g => g.GroupGuid));
            return GetWorkflowList(userGuid, db.TaskListStates.Where(s => s.AssignedType == (int)TaskListStateAssignedType.Group && groupGuids.Contains(s.AssignedGuid)));
        }

        private IEnumerable<TaskListResult> GetWorkflowList(Guid userGuid, IQueryable<TaskListState> states)
        {
            // The task-list and project-group joins are inner joins, so states without a matching
            // row are dropped. The assigner join is a left join, so a state with no matching
            // assigner still appears.
            var rows = (from state in states
                        where !state.IsComplete && !state.IsAborted
                        join taskList in db.TaskLists on state.TaskListId equals taskList.TaskListId
                        join projectGroup in db.ProjectGroups on taskList.ProjectGroupGuid equals projectGroup.ProjectGroupGuid
                        join assigner in db.Users on state.AssignedByGuid equals assigner.UserGuid into assigners
                        from assigner in assigners.DefaultIfEmpty()
                        orderby state.DateCreatedUtc
                        select new
                        {
                            // ToList runs the query once here, and the mapping below then works on
                            // these rows in memory.
                            state.TaskListStateId, state.DateCreatedUtc, state.Comment, state.StateName, state.StateGuid, state.RunID,
                            state.LockedByUserGuid, state.AssignedType, state.AllowReassign, state.AllowCancellation, state.DateDueUtc,
                            state.StartPageGuid, taskList.ProjectGroupGuid, TaskListCreatedUtc = taskList.DateCreatedUtc,
                            ProjectName = projectGroup.Content.Name, projectGroup.MatchProjectVersion,
                            AssignedBy = assigner.Username, AssignedByName = assigner.AddressDetails.FullName
                        }).ToList();
            // The user's in-progress answer files, the list Home's DeleteInProgress deletes from; a task's is the one of its run.
            var inProgress = Controller.AnswerFileController.GetInProgressAnswerFiles(userGuid);

            // A state with an empty RunID never matches an answer file, so its AnswerFileId is 0.
            // An unlocked task (Guid.Empty) is never counted as locked by someone else, and a null
            // StartPageGuid becomes Guid.Empty.
            return rows.Select(r => new TaskListResult
            {
                TaskListStateId = r.TaskListStateId,
                DateCreatedUtc = r.DateCreatedUtc,
                ProjectGroupGuid = r.ProjectGroupGuid,
                Comment = r.Comment,
                ProjectName = r.ProjectName,
                StateName = r.StateName,
                AssignedBy = r.AssignedBy,
                AssignedByName = r.AssignedByName,
                AssignedType = (TaskListStateAssignedType)r.AssignedType,
                // A group task is taken by locking it; the holder may give it back.
                AllowUnlock = r.AssignedType == (int)TaskListStateAssignedType.Group && r.LockedByUserGuid == userGuid,
                IsLockedBySomeoneElse = r.LockedByUserGuid != Guid.Empty && r.LockedByUserGuid != userGuid,
                LockedByUser = r.LockedByUserGuid,
                AllowReassign = r.AllowReassign,
                AllowCancellation = r.AllowCancellation,
                AnswerFileId = inProgress.FirstOrDefault(af => r.RunID != Guid.Empty && af.RunID == r.RunID)?.AnswerFileId ?? 0,
                DateDueUtc = r.DateDueUtc,
                StateGuid = r.StateGuid,
                RunID = r.RunID,
                MatchProjectVersion = r.MatchProjectVersion,
                FirstLaunchTimeUtc = r.TaskListCreatedUtc,
                StartPageGuid = r.StartPageGuid ?? Guid.Empty
            }).ToList();
        }
    }
}

Imports System.Net
Imports System.Net.Http
Imports System.Security.Claims
Imports System.Web
Imports System.Web.Http
Imports Talrarix.Model.Apis
Imports Cybevex.Auth
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.Generation
Imports Cybevex.Model
Imports Cybevex.QAWizard.Design

''' <summary>
''' Token-authorized Web API for workflow tasks. It lists tasks assigned to the caller or to the
''' caller's groups, edits comments, locks and answer-file XML on a task list state, cancels and
''' unlocks tasks, and adds new states to a task list. AnswerFileList, Post and Xml gate access with
''' TaskUserAuthenticationCheck, which compares the state's assignee with the caller or the caller's
''' group membership. Delete and Unlock instead require the task to appear in the caller's own or
''' group task lists.
''' </summary>
<TokenAuthorize()>
Public Class WorkflowController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' These services belong to one controller instance, which Web API creates per request. The
    ''' listing actions and the per-state actions share them, while Delete and Unlock create their
    ''' own.
    ''' </summary>
    Dim taskListDb As New TaskListService
    Dim taskListStateDb As New TaskListStateService

    ''' <summary>
    ''' The projection is a multi-line lambda, which Visual Basic cannot turn into an expression
    ''' tree, so Select runs as LINQ to Objects and AsQueryable only wraps the in-memory result.
    ''' LockedByUser becomes LockedByUserGuid and StateGuid becomes CurrentStateGuid.
    ''' </summary>
    <HttpGet>
    Public Function TaskList() As IQueryable(Of WorkflowTask)
        ' Get a list of workflow tasks
        Return taskListDb.GetWorkflowListWithoutPendingJobs(UserGuid(HttpContext.Current.User), Nothing).
            Select(Function(task)
                       Return New WorkflowTask() With {.TaskListStateId = task.TaskListStateId,
                                                       .DateCreatedUtc = task.DateCreatedUtc,
                                                       .ProjectGroupGuid = task.ProjectGroupGuid,
                                                       .Comment = task.Comment,
                                                       .ProjectName = task.ProjectName,
                                                       .StateName = task.StateName,
                                                       .AssignedBy = task.AssignedBy,
                                                       .AssignedByName = task.AssignedByName,
                                                       .AllowUnlock = task.AllowUnlock,
                                                       .IsLockedBySomeoneElse = task.IsLockedBySomeoneElse,
                                                       .LockedByUserGuid = task.LockedByUser,
                                                       .AssignedType = task.AssignedType,
                                                       .AllowReassign = task.AllowReassign,
                                                       .AllowCancellation = task.AllowCancellation,
                                                       .DateDueUtc = task.DateDueUtc,
                                                       .CurrentStateGuid = task.StateGuid,
                                                       .RunID = task.RunID}
                   End Function).AsQueryable()
    End Function

    ''' <summary>
    ''' Same projection as TaskList, but over tasks assigned to the caller's groups; keep both field
    ''' lists in step so the two endpoints return the same shape.
    ''' </summary>
    <HttpGet>
    Public Function TaskListForGroup() As IQueryable(Of WorkflowTask)
        ' Get a list of workflow tasks
        Return taskListDb.GetWorkflowListForGroup(UserGuid(HttpContext.Current.User)).
            Select(Function(task)
                       Return New WorkflowTask() With {.TaskListStateId = task.TaskListStateId,
                                                       .DateCreatedUtc = task.DateCreatedUtc,
                                                       .ProjectGroupGuid = task.ProjectGroupGuid,
                                                       .Comment = task.Comment,
                                                       .ProjectName = task.ProjectName,
                                                       .StateName = task.StateName,
                                                       .AssignedBy = task.AssignedBy,
                                                       .AssignedByName = task.AssignedByName,
                                                       .AllowUnlock = task.AllowUnlock,
                                                       .IsLockedBySomeoneElse = task.IsLockedBySomeoneElse,
                                                       .LockedByUserGuid = task.LockedByUser,
                                                       .AssignedType = task.AssignedType,
                                                       .AllowReassign = task.AllowReassign,
                                                       .AllowCancellation = task.AllowCancellation,
                                                       .DateDueUtc = task.DateDueUtc,
                                                       .CurrentStateGuid = task.StateGuid,
                                                       .RunID = task.RunID}
                   End Function).AsQueryable()
    End Function

    ''' <summary>
    ''' Lists the answer files of the task list that owns the given state. A caller who fails the
    ''' assignment check gets an empty list rather than an error status.
    ''' </summary>
    <HttpGet>
    Public Function AnswerFileList(id As Guid) As List(Of String)
        Dim tenantKey As Byte() = GetTenantKey()
        Dim taskListState As Model.TaskListState = taskListStateDb.GetTaskListState(id, tenantKey)

        If Not TaskUserAuthenticationCheck(taskListState.TaskListStateId) Then
            Return New List(Of String)
        End If

        ' Get a list of available answer files for a task
        Return taskListStateDb.GetAnswerFileList(taskListState.TaskListId, tenantKey)
    End Function

    ''' <summary>
    ''' Updates an existing state but answers 201 Created. The state is loaded before the permission
    ''' check, and a 403 returns before anything is changed.
    ''' </summary>
    Public Function Post(ByVal data As WorkflowTask) As HttpResponseMessage
        Dim tenantKey As Byte() = GetTenantKey()
        Dim taskListState As Model.TaskListState = taskListStateDb.GetTaskListState(data.TaskListStateId, tenantKey)

        If Not TaskUserAuthenticationCheck(data.TaskListStateId) Then
            Return New HttpResponseMessage(HttpStatusCode.Forbidden)
        End If

        ' A null or empty comment keeps the stored one, so this call cannot clear a comment.
        If Not String.IsNullOrEmpty(data.Comment) Then
            taskListState.Comment = data.Comment
        End If

        ' Any non-empty LockedByUserGuid counts as a lock request, and the lock is recorded for
        ' the caller, not for the supplied GUID. An unlocked state becomes the caller's and one
        ' the caller already holds is unchanged. One held by another user gives 409 with nothing
        ' saved, and an empty GUID never releases a lock.
        If data.LockedByUserGuid <> Guid.Empty Then
            If taskListState.LockedByUserGuid = Guid.Empty Then
                taskListState.LockedByUserGuid = UserGuid(HttpContext.Current.User)
            ElseIf taskListState.LockedByUserGuid <> UserGuid(HttpContext.Current.User) Then
                Return New HttpResponseMessage(HttpStatusCode.Conflict)
            End If
        End If

        ' Stamped on every successful post, even when neither the comment nor the lock changed.
        taskListState.DateUpdatedUtc = Date.UtcNow
        taskListStateDb.Update(taskListState, tenantKey)

        ' Add a new workflow task
        Return New HttpResponseMessage(HttpStatusCode.Created)
    End Function

    ''' <summary>
    ''' Looks the task up first among the caller's own tasks, then among the caller's group tasks.
    ''' Refusals are thrown as HttpResponseException with 403. An id found in neither list still
    ''' returns 204, so unknown ids look like success.
    ''' </summary>
    Public Function Delete(id As Guid) As HttpResponseMessage
        ' Work cancel workflow task
        Dim userId As Guid = UserGuid(HttpContext.Current.User)
        Dim tenantKey() = GetTenantKey()
        Dim taskListService As New TaskListService()
        Dim taskListStateService As New TaskListStateService()

        Dim task As TaskListResult = taskListService.GetWorkflowList(userId).
                FirstOrDefault(Function(s) s.TaskListStateId = id)
        If task IsNot Nothing Then
            If Not task.AllowCancellation Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden))
            End If

            taskListStateService.AbortTask(id, tenantKey)
            WorkflowEscalationService.ClearWorkflowRecurrences(id, False)
            Return New HttpResponseMessage(HttpStatusCode.NoContent)
        End If

        task = taskListService.GetWorkflowListForGroup(userId).
                FirstOrDefault(Function(s) s.TaskListStateId = id)
        If task IsNot Nothing Then
            ' Group tasks add a rule that own tasks lack: a task locked by another user cannot be
            ' cancelled. LockTask also makes the caller the holder before AbortTask runs.
            If Not task.AllowCancellation OrElse task.IsLockedBySomeoneElse Then
                Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.Forbidden))
            End If

            taskListStateService.LockTask(id, userId, tenantKey)
            taskListStateService.AbortTask(id, tenantKey)
            WorkflowEscalationService.ClearWorkflowRecurrences(id, False)
            Return New HttpResponseMessage(HttpStatusCode.NoContent)
        End If

        Return New HttpResponseMessage(HttpStatusCode.NoContent)
    End Function

    ''' <summary>
    ''' Releases the lock on a task from the caller's own or group lists. A task found in neither
    ''' returns 204 with no change.
    ''' </summary>
    <HttpPost>
    Public Function Unlock(id As Guid, <FromBody()> data As WorkflowTask) As HttpResponseMessage
        ' Give up the workflow task
        Dim userId As Guid = UserGuid(HttpContext.Current.User)
        Dim taskListService As New TaskListService

        Dim userWorkflows = taskListService.GetWorkflowList(userId).
                Select(Function(userWorkflow) userWorkflow)

        Dim groupWorkflows = taskListService.GetWorkflowListForGroup(userId).
                Select(Function(groupWorkflow) groupWorkflow)

        Dim task = userWorkflows.Union(groupWorkflows).
                FirstOrDefault(Function(tlr) tlr.TaskListStateId = id)

        If task Is Nothing Then
            Return New HttpResponseMessage(HttpStatusCode.NoContent)
        End If

        ' Only an unlocked task, or one the caller holds, may be released; a task held by another
        ' user returns 400.
        If task.LockedByUser <> Guid.Empty AndAlso task.LockedByUser <> userId Then
            Return New HttpResponseMessage(HttpStatusCode.BadRequest)
        End If

        Dim tslDb As New TaskListStateService
        ' The holder read from the task list, not the caller, is passed to UnlockTask.
        tslDb.UnlockTask(id, task.LockedByUser, GetTenantKey())

        Return New HttpResponseMessage(HttpStatusCode.NoContent)
    End Function

    ''' <summary>
    ''' Creates a state whose id is chosen by the client. If that id already exists, the call
    ''' returns 200 and changes nothing, so a retry does not duplicate the state.
    ''' </summary>
    <HttpPostOrRedirect()>
    Public Function CreateStateWithTaskListStateID(ByVal taskListStateId As Guid, <FromBody()> ByVal data As WorkflowTask) As HttpResponseMessage
        Dim tenantKey As Byte() = GetTenantKey()

        Dim taskListDb As New TaskListService
        Dim taskListId As Guid = Guid.Empty

        If taskListStateDb.All.Where(Function(x) x.TaskListStateId = taskListStateId).FirstOrDefault() IsNot Nothing Then
            Return New HttpResponseMessage(HttpStatusCode.OK)
        End If

        ' The owning task list is chosen case by case. The fixed start state with no previous
        ' state opens a new task list for the project group. A previous state must exist and be
        ' incomplete (otherwise 409) and must pass the assignment check (otherwise 403), and its
        ' task list is reused. Anything else, such as a non-start state with no previous state,
        ' leaves the id empty and ends in 400.
        If data.CurrentStateGuid = StartWorkflowState.FixedId AndAlso data.PreviousTaskListStateGuid = Guid.Empty Then
            taskListId = WorkflowGeneration.CreateNewTaskList(UserGuid(HttpContext.Current.User), data.ProjectGroupGuid).TaskListId
        ElseIf data.PreviousTaskListStateGuid <> Guid.Empty Then
            Dim previousTaskListState As Model.TaskListState = taskListStateDb.All().Where(Function(x) x.TaskListStateId = data.PreviousTaskListStateGuid).FirstOrDefault()
            If previousTaskListState Is Nothing OrElse previousTaskListState.IsComplete Then
                Return New HttpResponseMessage(HttpStatusCode.Conflict)
            End If

            If Not TaskUserAuthenticationCheck(data.PreviousTaskListStateGuid) Then
                Return New HttpResponseMessage(HttpStatusCode.Forbidden)
            End If

            taskListId = taskListStateDb.TaskListByTaskListStateId(data.PreviousTaskListStateGuid)
        End If

        If taskListId = Guid.Empty Then
            Return New HttpResponseMessage(HttpStatusCode.BadRequest)
        End If

        ' The remaining details, including the creation date and run id, are taken straight from
        ' the request body.
        WorkflowGeneration.CreateStateWithTaskListID(taskListId,
                                  taskListStateId,
                                  data.PreviousTaskListStateGuid,
                                  UserGuid(HttpContext.Current.User),
                                  data.CurrentStateGuid,
                                  data.StateName,
                                  data.DateCreatedUtc,
                                  tenantKey,
                                  data.Comment,
                                  data.RunID)

        Return New HttpResponseMessage(HttpStatusCode.Created)
    End Function

    ''' <summary>
    ''' After the assignment check, replaces the state's whole answer-file XML with the raw request
    ''' body. It answers 201 although an existing state is updated.
    ''' </summary>
    <HttpPostOrRedirect()>
    Public Function Xml(ByVal id As Guid, <FromBody()> ByVal data As String) As HttpResponseMessage
        Dim tenantKey As Byte() = GetTenantKey()

        If Not TaskUserAuthenticationCheck(id) Then
            Return New HttpResponseMessage(HttpStatusCode.Forbidden)
        End If

        Dim taskListState As Model.TaskListState = taskListStateDb.GetTaskListState(id, tenantKey)
        taskListState.AnswerFileXml = data
        taskListStateDb.Update(taskListState, tenantKey)

        ' Add a new workflow task
        Return New HttpResponseMessage(HttpStatusCode.Created)
    End Function

    ''' <summary>
    ''' Resolves a username to a reduced record holding only the id, GUID and username. If a group
    ''' name is given, the user is returned only when that group exists and the user belongs to it.
    ''' Every other case, including an unknown username, returns Nothing.
    ''' </summary>
    <HttpGet()>
    Public Function GetUser(username As String, groupname As String) As Talrarix.Model.Apis.User
        Dim foundUser = UserController.FindUserByUsername(username)

        If foundUser IsNot Nothing Then
            Dim apiUser = New Talrarix.Model.Apis.User() With {.UserId = foundUser.UserId, .UserGuid = foundUser.UserGuid, .Username = foundUser.Username}

            If String.IsNullOrEmpty(groupname) Then
                Return apiUser
            End If

            Dim group = GroupController.GroupByGroupName(groupname)
            If group IsNot Nothing Then
                If GroupController.UserMemberOfGroup(apiUser.UserGuid, group.GroupGuid) Then
                    Return apiUser
                End If
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the group exactly as the lookup gives it, with no membership check against the
    ''' caller.
    ''' </summary>
    <HttpGet()>
    Public Function GetGroup(groupname As String) As Talrarix.Model.Apis.ProjectGroup
        Return GroupController.GroupByGroupName(groupname)
    End Function

    ''' <summary>
    ''' Fails only when the state is assigned to a different user, or to a group the caller is not
    ''' in, so any other assignment type passes. For example, AssignedType Group with a caller
    ''' outside that group gives False, and AssignedType User naming the caller gives True.
    ''' </summary>
    Public Shared Function TaskUserAuthenticationCheck(ByVal taskGuid As Guid) As Boolean
        Dim taskListStateService As New TaskListStateService
        Dim tenantKey As Byte() = GetTenantKey()
        Dim tasklistState = taskListStateService.GetTaskListState(taskGuid, tenantKey)
        Dim assignedTaskListState = taskListStateService.GetTaskListState(tasklistState.TaskListStateId, tenantKey)

        If (tasklistState.AssignedType = TaskListStateAssignedType.User AndAlso
            tasklistState.AssignedGuid <> UserGuid(HttpContext.Current.User)) OrElse
           (assignedTaskListState.AssignedType = TaskListStateAssignedType.Group AndAlso
            Not GroupController.UserMemberOfGroup(UserGuid(HttpContext.Current.User), assignedTaskListState.AssignedGuid)) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Resolves the caller's business unit and then its tenant key on every call; the state service
    ''' needs that key to read and write task list states.
    ''' </summary>
    Private Shared Function GetTenantKey() As Byte()
        Return BusinessUnitController.GetTenantKey(BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User)))
    End Function
End Class

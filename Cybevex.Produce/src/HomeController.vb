' Hosts the home-area actions that resume or clear a user's unfinished form session, reassign a
' workflow task to an existing or a newly created temporary user, abort tasks, delete in-progress
' answer files, and redirect to home or to a project's wizard. Most actions end by redirecting to
' Index, or to the Wizard controller's Index when a non-empty projectGroupId is supplied. The
' reassignment actions share one access rule: the caller must be the current assignee of a task
' that allows reassignment, or must hold the Workflow permission. Identity, tenant and business
' unit come from UserSettings on every call.
Imports Cybevex.Common
Imports Cybevex.Common.Extensions
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.Extension.CustomQuestion
Imports Cybevex.Extension.Datasource
Imports Cybevex.Generation
Imports Cybevex.Model
Imports Cybevex.Worker
Imports Talrarix.MvcControllers
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Cookies
Imports Microsoft.Owin.Security.OpenIdConnect
Imports Newtonsoft.Json
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Web
Imports System.Web.Helpers
Imports System.Web.Mvc

''' <summary>
''' The class-level Authorize attribute requires an authenticated user for every action; individual
''' actions add guest, duplicate-login and anti-forgery checks on top.
''' </summary>
<Authorize()>
Public Class HomeController
    Inherits System.Web.Mvc.Controller

#Region "Form Hosting"
    <HttpPostOrRedirect()>
    <DuplicateLoginCheck()>
    Function ClearUnfinished() As ActionResult
        ' Returns a bare 200 with no body, so a script caller can only check whether the call
        ' succeeded.
        ProjectLogController.ClearUnfinished(UserSettings.UserGuid)
        Return New HttpStatusCodeResult(System.Net.HttpStatusCode.OK)
    End Function

    <HttpGet()>
    <DuplicateLoginCheck()>
    <RestrictGuest()>
    Function ContinueUnfinished() As ActionResult
        ' The last unfinished log is looked up by user and then loaded within the tenant. The
        ' redirect path-encodes the project group guid and query-encodes the log guid so the
        ' wizard resumes that session.
        Dim projectLogGuid = ProjectLogController.GetLastUnfinished(UserSettings.UserGuid)
        Dim projectLog = ProjectLogController.GetProjectLog(projectLogGuid, UserSettings.TenantKey)
        Return New RedirectResult("~/wizard/" & HttpUtility.UrlPathEncode(projectLog.ProjectGroupGuid.ToString()) & "/?logGuid=" & HttpUtility.UrlEncode(projectLog.LogGuid.ToString()))
    End Function
#End Region

    <DuplicateLoginCheck()>
    <HttpGet()>
    <RestrictGuest()>
    Public Function Reassign(id As Guid, Optional projectGroupId As Guid? = Nothing) As ActionResult
        ' Without the delegation module, reassignment is not offered, and the user goes back to
        ' the wizard or to home.
        If Not LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.ProduceDelegation) Then
            If IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty Then
                Return RedirectToAction("Index")
            End If
            Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
        End If

        Dim tlsService = New TaskListStateService
        Dim assignedState = tlsService.GetTaskListState(id, UserSettings.TenantKey)

        ' Example: the current user is the assignee, but AllowReassign is false and the user lacks
        ' Workflow permission, so they are redirected. An assignee whose task allows reassignment
        ' passes without needing the permission.
        If (assignedState.AssignedGuid <> UserSettings.UserGuid OrElse Not assignedState.AllowReassign) AndAlso Not ConfirmAccess(Permissions.Workflow) Then
            If IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty Then
                Return RedirectToAction("Index")
            End If

            ' Redirect to home
            Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
        End If

        ' Kept so the view can post projectGroupId back, letting the final redirect return to the
        ' same project wizard.
        ViewBag.ProjectGroupId = projectGroupId

        ' Without the temporary-users module, the standard search view is shown whatever kind of
        ' user holds the task.
        If Not LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.TemporaryUsers) Then
            Return View()
        End If

        Dim assignedUsr As User = (New UserService).GetUser(assignedState.AssignedGuid)
        ' A task held by a temporary user gets the temporary-reassign form, prefilled with that
        ' user's address-book email and full name.
        If assignedUsr.IsTemporaryUser Then
            Dim tc As AddressBookItem = AddressController.GetAddress(assignedUsr.AddressId)
            ViewBag.Email = tc.EmailAddress
            ViewBag.FullName = tc.FullName
            Return View("ReassignTemporary")
        Else
            Return View()
        End If
    End Function

    <DuplicateLoginCheck()>
    <ValidateInput(False)>
    <RestrictGuest()>
    Function ReassignSearch(id As Guid, userName As String, firstName As String, lastName As String) As JsonResult
        Dim userService = New UserService()
        Dim tlServce = New TaskListStateService()

        ' Candidates must match the username as a prefix and the first and last names as
        ' substrings. Guests and temporary users are excluded, and results are ordered by last
        ' name, then first name.
        Dim users = userService.GetUsersAi(UserSettings.BusinessUnit)
        Dim sortUsers = users.Where(Function(u) u.Username.StartsWith(userName) And u.FirstName.Contains(firstName) And u.LastName.Contains(lastName) And u.IsGuest = False And u.IsTemporaryUser = False).OrderBy(Function(u) u.LastName).ThenBy(Function(u) u.FirstName)

        Dim sortedUsers As IOrderedQueryable(Of UserAi) = sortUsers
        Dim fetchedState = tlServce.GetTaskListState(id, UserSettings.TenantKey)
        ' When the task state restricts assignment to a group, only users belonging to that group
        ' stay in the results.
        If fetchedState.RestrictToGroupGuid IsNot Nothing AndAlso fetchedState.RestrictToGroupGuid <> Guid.Empty Then
            sortedUsers = sortUsers.Where(Function(u) u.Groups.Any(Function(g) g.GroupGuid = fetchedState.RestrictToGroupGuid.Value))
        End If

        ' Only guid and name fields are sent to the client. AllowGet lets a GET request receive
        ' the JSON.
        Return Json(sortedUsers.Select(Function(u) New With {.userGuid = u.UserGuid, .userName = u.Username, .firstName = u.FirstName, .lastName = u.LastName}).ToList, JsonRequestBehavior.AllowGet)
    End Function

    <HttpPostOrRedirect()>
    <ValidateInput(False)>
    <DuplicateLoginCheck()>
    <RestrictGuest()>
    <ValidateAntiForgeryToken()>
    Function Reassign(id As Guid, userName As String, firstName As String, lastName As String, comment As String, selectedUser As Guid?, Optional projectGroupId As Guid? = Nothing) As ActionResult
        ' If no user was chosen, the form is redisplayed with the entered search terms, the
        ' comment and a message, and nothing is reassigned.
        If selectedUser Is Nothing OrElse selectedUser = Guid.Empty Then
            ViewBag.Message = Resources.Strings.SelectValidReassignUser
            ViewBag.UserName = userName
            ViewBag.FirstName = firstName
            ViewBag.Lastname = lastName
            ViewBag.Comment = comment
            ViewBag.ProjectGroupId = projectGroupId
            Return View()
        End If

        Dim tlsService = New TaskListStateService
        Dim assignedState = tlsService.GetTaskListState(id, UserSettings.TenantKey)

        ' The same access rule as the GET action is checked again here, because the POST can be
        ' sent without going through the form.
        If (assignedState.AssignedGuid <> UserSettings.UserGuid OrElse Not assignedState.AllowReassign) AndAlso Not ConfirmAccess(Permissions.Workflow) Then
            If IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty Then
                Return RedirectToAction("Index")
            End If

            Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
        End If

        Dim assignedGuid As Guid = CType(selectedUser, Guid)

        ' The selected user becomes the assignee as a User assignment. The current user is
        ' recorded as the one reassigning, along with the comment.
        Dim taskListId = WorkflowEscalationService.ReassignWorkflowState(assignedGuid, TaskListStateAssignedType.User, UserSettings.UserGuid, id, comment, UserSettings.TenantKey)

        If IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty Then
            Return RedirectToAction("Index")
        End If

        Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
    End Function

    <ValidateInput(False)>
    <HttpPost()>
    <DuplicateLoginCheck()>
    <RestrictGuest()>
    <ValidateAntiForgeryToken()>
    Public Function ReassignTemporary(id As Guid, email As String, fullName As String, comment As String, Optional projectGroupId As Guid? = Nothing) As ActionResult
        ' Both email and full name are required. If either is missing or empty, the form is
        ' redisplayed with the values entered.
        If String.IsNullOrEmpty(email) OrElse String.IsNullOrEmpty(fullName) Then
            ViewBag.Message = Resources.Strings.EnterEmailName
            ViewBag.Email = email
            ViewBag.FullName = fullName
            ViewBag.ProjectGroupId = projectGroupId
            Return View()
        End If

        Dim tlsService = New TaskListStateService
        Dim assignedState = tlsService.GetTaskListState(id, UserSettings.TenantKey)

        If (assignedState.AssignedGuid <> UserSettings.UserGuid OrElse Not assignedState.AllowReassign) AndAlso Not ConfirmAccess(Permissions.Workflow) Then
            If IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty Then
                Return RedirectToAction("Index")
            End If

            Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
        End If

        ' A new temporary user is created in the caller's business unit on each successful post,
        ' and the creation is written to the audit log.
        Dim newUser = DataObjects.User.CreateTemporaryUser(email, fullName, UserSettings.BusinessUnit)

        AuditLogger.LogEvent("Create Temporary User For Recovery", "User Guid: " & newUser.UserGuid.ToString & " | User Name: " & newUser.Username & " | Email: " & email & " | FullName: " & fullName)

        ' The access code is generated for the new user before the task is reassigned, and it is
        ' sent in the email below.
        Dim accessCode = WorkflowGeneration.GenerateRecoveryAccessCode(newUser.UserGuid)

        Dim taskListId = WorkflowEscalationService.ReassignWorkflowState(newUser.UserGuid, TaskListStateAssignedType.User, UserSettings.UserGuid, id, comment, UserSettings.TenantKey)
        Dim shortcode = BusinessUnitController.GetBusinessUnit(newUser.BusinessUnitGuid).IdentifyBusinessUnit
        ' The project group is resolved from the task list state so the link can name the project.
        ' The link combines the produce URL and short code of the new user's business unit, the
        ' group, the new task list id and the state name.
        Dim projectGroupGuid = (New TaskListService).ProjectGroupByTaskListStateId(assignedState.TaskListStateId)
        Dim link As New ProjectLink(GlobalOptionsController.GetProduceUrl(newUser.BusinessUnitGuid, False),
                                    shortcode,
                                    projectGroupGuid,
                                    ProjectGroupController.GetProjectGroup(projectGroupGuid, False, Nothing).Name,
                                    taskListId,
                                    assignedState.StateName,
                                    Nothing)

        ' The resource template receives, in order, the link, the access code and the comment.
        Dim emailContents = String.Format(Resources.Strings.ResetTemporaryUserPassword, link.ToString(""), accessCode, comment)

        ' A failed send is only audited. The temporary user and the reassignment remain, and the
        ' action still redirects normally.
        Try
            EmailHelper.SendEmail("Temporary User Recovery", newUser.UserGuid, Resources.Strings.ResetPassword, email, GlobalOptionsController.GetFromEmailAddress(UserSettings.BusinessUnit, False), GlobalOptionsController.GetSystemName(UserSettings.BusinessUnit, False), emailContents, UserSettings.BusinessUnit, projectGroupGuid)
        Catch ex As Exception
            AuditLogger.LogEvent("Temporary User Recovery Email Failed", "User Guid: " & newUser.UserGuid.ToString & " | Email: " & email & " | Task List State: " & id.ToString & " | Error: " & ex.Message)
        End Try

        If IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty Then
            Return RedirectToAction("Index")
        End If

        Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
    End Function

    <HttpPostOrRedirect()>
    <RestrictGuest()>
    <ValidateAntiForgeryToken()>
    Public Function AbortForm(id As Guid, Optional projectGroupId As Guid? = Nothing) As ActionResult
        Dim db As New CybevexCatalog
        Dim tlsService = New TaskListStateService
        Dim canCancel As TaskListResult
        Dim assignedState As Model.TaskListState

        ' First tier: a task on the user's own workflow list that allows cancellation is aborted
        ' directly, without locking.
        canCancel = GetWorkflowList(db, UserSettings.UserGuid).FirstOrDefault(Function(s) s.TaskListStateId = id)
        If Not canCancel Is Nothing AndAlso canCancel.AllowCancellation Then
            tlsService.AbortTask(id, UserSettings.TenantKey)
            WorkflowEscalationService.ClearWorkflowRecurrences(id, False)
            If IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty Then
                Return RedirectToAction("Index")
            End If
            Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
        End If

        ' Second tier: a task reached through the user's groups must allow cancellation and must
        ' not be locked by someone else. It is then locked to the current user before the abort.
        canCancel = GetWorkflowListForGroup(db, UserSettings.UserGuid).FirstOrDefault(Function(s) s.TaskListStateId = id)
        If Not canCancel Is Nothing AndAlso canCancel.AllowCancellation AndAlso Not canCancel.IsLockedBySomeoneElse Then
            tlsService.LockTask(id, UserSettings.UserGuid, UserSettings.TenantKey)
            tlsService.AbortTask(id, UserSettings.TenantKey)
            WorkflowEscalationService.ClearWorkflowRecurrences(id, False)
            If IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty Then
                Return RedirectToAction("Index")
            End If
            Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
        End If

        assignedState = tlsService.GetTaskListState(id, UserSettings.TenantKey)

        ' Last tier: only holders of the Workflow permission can abort a task outside their lists.
        ' Anyone else is redirected with no change.
        If ConfirmAccess(Permissions.Workflow) Then
            tlsService.LockTask(id, UserSettings.UserGuid, UserSettings.TenantKey)
            tlsService.AbortTask(id, UserSettings.TenantKey)
            ' Recurrences are cleared after every abort path so an aborted task does not come back
            ' on schedule.
            WorkflowEscalationService.ClearWorkflowRecurrences(id, False)
        End If

        If IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty Then
            Return RedirectToAction("Index")
        End If
        ' Redirect to home
        Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
    End Function

    <HttpPost()>
    <DuplicateLoginCheck()>
    <RestrictGuest()>
    <ValidateAntiForgeryToken()>
    Public Function DeleteInProgress(id As Integer, Optional projectGroupId As Guid? = Nothing) As ActionResult
        ' The integer id is matched only against the current user's in-progress list, so an id
        ' outside that list deletes nothing and the action still redirects.
        Dim file = DataBinding.BindInProgressList(UserSettings.UserGuid, "").FirstOrDefault(Function(af) af.AnswerFileId = id)
        If Not file Is Nothing Then
            Controller.AnswerFileController.Delete(file.AnswerFileGuid)
        End If
        If IsNothing(projectGroupId) OrElse projectGroupId = Guid.Empty Then
            Return RedirectToAction("Index")
        End If
        Return RedirectToAction("Index", "Wizard", New With {.id = projectGroupId})
    End Function

    <HttpGet()>
    Public Function GoToHome(logguid As System.Nullable(Of Guid)) As ActionResult
        If logguid.HasValue Then
            ' Clearing the wizard session for the given log keeps stale wizard state out of the
            ' session after leaving the form.
            General.RemoveWizardSession(Session, CType(logguid, System.Guid))
        End If

        ' The home destination comes from application settings rather than a fixed action.
        Return ApplicationSettings.HomePageActionResult()
    End Function

    <HttpGet()>
    <DuplicateLoginCheck()>
    Public Function GoToProject(projectGroupGuid As Guid, logguid As System.Nullable(Of Guid), portal As String, portalSave As String, wizardMode As String) As ActionResult
        If logguid.HasValue Then
            General.RemoveWizardSession(Session, CType(logguid, System.Guid))
        End If
        ' Each supplied value adds "name=value&", and the final character is then dropped.
        ' Example: only portal="a" gives "?portal=a&", which becomes "?portal=a". With no values,
        ' "?" becomes an empty string.
        Dim params As String = "?"
        If Not String.IsNullOrEmpty(portal) Then
            params &= "portal=" & portal & "&"
        End If
        If Not String.IsNullOrEmpty(portalSave) Then
            params &= "portalsave=" & portalSave & "&"
        End If
        If Not String.IsNullOrEmpty(wizardMode) Then
            params &= "wizardMode=" & wizardMode & "&"
        End If
        params = params.Substring(0, params.Length - 1)
        Return New RedirectResult("~/wizard/" & projectGroupGuid.ToString & params)
    End Function

    ''' <summary>
    ''' Tasks assigned to the user; AbortForm checks this list before the group list.
    ''' </summary>
    Private Function GetWorkflowList(db As CybevexCatalog, userGuid As Guid) As IEnumerable(Of TaskListResult)
        Return (New TaskListService()).GetWorkflowList(userGuid)
    End Function

    ''' <summary>
    ''' Tasks the user reaches through group membership, each carrying lock and cancellation flags.
    ''' </summary>
    Private Function GetWorkflowListForGroup(db As CybevexCatalog, userGuid As Guid) As IEnumerable(Of TaskListResult)
        Return (New TaskListService()).GetWorkflowListForGroup(userGuid)
    End Function

    <HttpGet()>
    Function Portal() As ActionResult
        Return View()
    End Function

    ''' <summary>
    ''' Permission checks in this controller go through UserSettings.HasAccess for the current user.
    ''' </summary>
    Public Function ConfirmAccess(area As Permissions) As Boolean
        Return UserSettings.HasAccess(area)
    End Function
End Class

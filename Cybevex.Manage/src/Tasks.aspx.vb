' Lists the business unit's workflow tasks, filtered by creation days, project and assignee, and
' lets the operator unlock or terminate a task from its row. The filter values pass through the
' session. The first load copies them into the controls, and every postback copies the controls
' back, so a filter survives leaving and returning to the page. Row commands run during postback
' event handling, and PreRender then rebinds the grid from the database. One catalog context
' serves the list query and the name lookups in GetAssignedToName.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cybevex.Data.Service
Imports Cybevex.Model
Imports System.Linq
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.DAL
Imports Cybevex.Library
Imports System.Globalization

Partial Public Class Tasks
    Inherits BasePage

    ''' <summary>
    ''' Created with each page instance, so a single context serves one request's list query and all
    ''' of its per-row lookups.
    ''' </summary>
    Dim m_db As CybevexCatalog = New CybevexCatalog

    Protected Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        ' Turning off browser autocomplete keeps the browser from suggesting earlier entries in
        ' the user name filter boxes.
        txtUser.Attributes.Add("autocomplete", "off")
        txtFirstName.Attributes.Add("autocomplete", "off")
        txtLastName.Attributes.Add("autocomplete", "off")
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Access is checked before anything else, also on the postbacks that unlock and abort.
        CType(Master, ManageMaster).ConfirmAccess(Permissions.Workflow)
        CType(Master, ManageMaster).SetPageContext(PageContexts.Tasks, "")
        Form.DefaultButton = btnSearch.UniqueID

        litUser.Text = String.Format(Resources.Strings.AssignedToUserName, General.GetUsernameText())

        If Not Page.IsPostBack Then
            ' Both dates default to today, so a first visit lists only tasks created during the
            ' current local day.
            If Session("TasksStartDate") Is Nothing Then
                Session("TasksStartDate") = UserSettings.GetToday
            End If

            If Session("TasksEndDate") Is Nothing Then
                Session("TasksEndDate") = UserSettings.GetToday
            End If

            dteFrom.Value = CDate(Session("TasksStartDate"))
            dteTo.Value = CDate(Session("TasksEndDate"))

            ' Session keys that were never set leave these filter boxes blank.
            txtProject.Text = CStr(Session("TasksProject"))
            txtUser.Text = CStr(Session("TasksUser"))
            txtFirstName.Text = CStr(Session("TasksFirstName"))
            txtLastName.Text = CStr(Session("TasksLastName"))

        Else
            ' Posted control values are copied into the session here, before row events and before
            ' the PreRender binding, so the session holds the same filter the list is built with.
            Session("TasksStartDate") = dteFrom.Value
            Session("TasksEndDate") = dteTo.Value

            Session("TasksProject") = txtProject.Text
            Session("TasksUser") = txtUser.Text
            Session("TasksFirstName") = txtFirstName.Text
            Session("TasksLastName") = txtLastName.Text

        End If

        ' Columns are addressed by position, so reordering them in the grid would put these
        ' headers on the wrong columns.
        grdTaskList.Columns(0).HeaderText = Cybevex.Manage.Resources.Strings.Created
        grdTaskList.Columns(1).HeaderText = Cybevex.Manage.Resources.Strings.LastAssignment
        grdTaskList.Columns(2).HeaderText = Cybevex.Manage.Resources.Strings.Project
        grdTaskList.Columns(3).HeaderText = Cybevex.Manage.Resources.Strings.History

    End Sub

    Private Sub Page_PreRender(sender As Object, e As EventArgs) Handles Me.PreRender
        ' Bound after the row commands, so they act on the rows as rendered and the list shows their result.
        BindTaskList()
    End Sub

    ''' <summary>
    ''' Builds the assignee text for a state. If no name is passed in, the group or user is looked
    ''' up by assignedGuid, and a missing record or empty name yields the Deleted text. A group name
    ''' that is passed in gets the locking user's username in front of it, for example "editor1
    ''' (Reviewers)". If that lookup throws, the plain group name is returned.
    ''' </summary>
    Public Function GetAssignedToName(ByVal assignedTo As String, assignedGuid As Guid, assignedType As TaskListStateAssignedType, lockedByUserGuid As Guid) As String
        If String.IsNullOrEmpty(assignedTo) Then
            If assignedType = TaskListStateAssignedType.Group Then
                assignedTo = (From g In m_db.Groups Where g.GroupGuid = assignedGuid Select g.Name).FirstOrDefault()

                If String.IsNullOrEmpty(assignedTo) Then
                    Return Resources.Strings.Deleted
                Else
                    Return assignedTo
                End If
            Else
                ' Any assigned type other than Group is treated as a user.
                Dim user As User = m_db.Users.Where(Function(u) u.UserGuid = assignedGuid).FirstOrDefault()
                If user IsNot Nothing Then
                    If user.IsTemporaryUser Then
                        assignedTo = General.TemporaryUserDisplayName(user)
                    Else
                        assignedTo = user.Username
                        assignedTo = General.DisplayName(assignedGuid, assignedTo)
                    End If
                End If

                If String.IsNullOrEmpty(assignedTo) Then
                    Return Resources.Strings.Deleted
                Else
                    Return assignedTo
                End If
            End If
        Else
            If assignedType = TaskListStateAssignedType.Group Then
                ' Guid.Empty means the group task is not locked by anyone.
                If lockedByUserGuid <> Guid.Empty Then
                    Try
                        Dim user = UserController.GetUser(lockedByUserGuid)
                        Return String.Format(CultureInfo.CurrentCulture, "{0} ({1})", user.Username, assignedTo)
                    Catch ex As Exception
                        Return assignedTo
                    End Try
                Else
                    Return assignedTo
                End If
            Else
                Return General.DisplayName(assignedGuid, assignedTo)
            End If
        End If
    End Function

    ''' <summary>
    ''' Lists the business unit's workflow tasks created within the chosen days (in the user's time zone),
    ''' newest first, each with its latest state. The project filter matches part of the project name;
    ''' the user and name filters match part of the assigned user's names, so they leave out tasks that
    ''' sit with a group. Terminated tasks are listed only when asked for.
    ''' </summary>
    Private Sub BindTaskList()
        Dim businessUnit As Guid = UserSettings.BusinessUnit
        ' The range is half-open, from local midnight of the From day to local midnight after the
        ' To day, converted to UTC. Choosing one day for both covers exactly that day's 24 hours.
        Dim fromUtc As Date = UserSettings.ToUniversalTime(dteFrom.Value.Date)
        Dim toUtc As Date = UserSettings.ToUniversalTime(dteTo.Value.Date.AddDays(1))
        Dim includeTerminated As Boolean = chkIncludeTerminated.Checked
        Dim projectText As String = txtProject.Text.Trim()

        ' The Let clause takes each task's newest state by creation time. Tasks with no state are
        ' dropped. Visibility follows only that latest state's aborted flag.
        Dim tasks = (From tl In m_db.TaskLists
                     Join pg In m_db.ProjectGroups On tl.ProjectGroupGuid Equals pg.ProjectGroupGuid
                     Join p In m_db.Projects On pg.ContentGuid Equals p.ProjectGuid
                     Let s = (From st In m_db.TaskListStates Where st.TaskListId = tl.TaskListId Order By st.DateCreatedUtc Descending).FirstOrDefault()
                     Where p.BusinessUnitGuid = businessUnit AndAlso tl.DateCreatedUtc >= fromUtc AndAlso tl.DateCreatedUtc < toUtc _
                         AndAlso s IsNot Nothing AndAlso (includeTerminated OrElse Not s.IsAborted) _
                         AndAlso (projectText = "" OrElse p.Name.Contains(projectText))
                     Order By tl.DateCreatedUtc Descending
                     Select tl.TaskListId, tl.DateCreatedUtc, ProjectName = p.Name, s.TaskListStateId, s.AssignedGuid, s.AssignedType,
                         s.LockedByUserGuid, s.IsAborted, s.IsComplete).ToList()

        ' The user and name filters run in memory row by row. Each row can cost up to three
        ' further queries, for the group, the user and the address.
        Dim rows As New List(Of Object)
        For Each t In tasks
            Dim assignedType = CType(t.AssignedType, TaskListStateAssignedType)
            Dim assignedGuid = t.AssignedGuid
            Dim assignedTo As String = Nothing
            ' For user assignments AssignedTo stays Nothing here, so the row carries only the GUID
            ' and type.
            If assignedType = TaskListStateAssignedType.Group Then
                assignedTo = (From g In m_db.Groups Where g.GroupGuid = assignedGuid Select g.Name).FirstOrDefault()
            End If

            ' Any non-blank user or name filter requires a user assignment. Group tasks and tasks
            ' whose user no longer exists are skipped.
            If txtUser.Text.Trim() <> "" OrElse txtFirstName.Text.Trim() <> "" OrElse txtLastName.Text.Trim() <> "" Then
                Dim user = If(assignedType = TaskListStateAssignedType.User, m_db.Users.FirstOrDefault(Function(u) u.UserGuid = assignedGuid), Nothing)
                If user Is Nothing Then Continue For
                Dim addressId = user.AddressId
                ' A user without an address record fails only a non-blank first-name or last-name
                ' filter.
                Dim address = m_db.Address.FirstOrDefault(Function(a) a.AddressId = addressId)
                If Not Matches(user.Username, txtUser.Text) _
                    OrElse Not Matches(If(address Is Nothing, Nothing, address.FirstName), txtFirstName.Text) _
                    OrElse Not Matches(If(address Is Nothing, Nothing, address.LastName), txtLastName.Text) Then
                    Continue For
                End If
            End If

            ' IsOpen is true only when the state is neither aborted nor complete.
            rows.Add(New With {t.TaskListId, t.TaskListStateId, .DateCreated = UserSettings.FormatLocalDate(t.DateCreatedUtc, "", False),
                               .AssignedTo = assignedTo, t.AssignedGuid, .AssignedType = assignedType, t.LockedByUserGuid, t.ProjectName,
                               t.IsAborted, .IsOpen = Not t.IsAborted AndAlso Not t.IsComplete})
        Next

        grdTaskList.DataSource = rows
        grdTaskList.DataBind()
    End Sub

    Private Shared Function Matches(value As String, filter As String) As Boolean
        ' A blank filter matches everything. Otherwise the trimmed filter must appear anywhere in
        ' the value, ignoring case, so " ann " matches "Joanne". A Nothing value never matches a
        ' non-blank filter.
        Return String.IsNullOrWhiteSpace(filter) OrElse (value IsNot Nothing AndAlso value.IndexOf(filter.Trim(), StringComparison.CurrentCultureIgnoreCase) >= 0)
    End Function

    ''' <summary>
    ''' Unlock and Terminate post the page back (its view state is bound to the session), and the task state
    ''' is the one the row was rendered with. A value that is not a GUID is ignored.
    ''' </summary>
    Private Sub grdTaskList_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles grdTaskList.RowCommand
        If e.CommandName = "Unlock" Then
            Dim taskState As Guid
            If Guid.TryParse(CStr(e.CommandArgument), taskState) Then
                Dim taskService As TaskListStateService = New TaskListStateService()
                Dim userGuid As Guid
                ' The audit description is gathered before the unlock, so it reflects the state as
                ' it was. Whatever userGuid holds after this call is what UnlockTask receives.
                Dim description As String = taskService.GetAuditParameters("unlock", taskState, userGuid)

                taskService.UnlockTask(taskState, userGuid, UserSettings.TenantKey)
                AuditLogger.LogEvent("Unlock Workflow Task", description)
            End If

        ElseIf e.CommandName = "Abort" Then
            Dim taskState As Guid
            If Guid.TryParse(CStr(e.CommandArgument), taskState) Then
                Dim userGuid As Guid
                Dim taskService As TaskListStateService = New TaskListStateService()

                ' Terminating one state aborts every active parallel state that
                ' ActiveParallelStates returns for it. Each one is described, aborted, logged and
                ' then has its recurrences cleared, in that order.
                For Each activeTask As Model.TaskListState In taskService.ActiveParallelStates(taskState)
                    Dim description As String = taskService.GetAuditParameters("abort", activeTask.TaskListStateId, userGuid)
                    taskService.AbortTask(activeTask.TaskListStateId, UserSettings.TenantKey)
                    AuditLogger.LogEvent("Terminate Workflow Task", description)
                    WorkflowEscalationService.ClearWorkflowRecurrences(activeTask.TaskListStateId, False)
                Next
            End If
        End If
    End Sub

    Private Sub grdTaskList_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdTaskList.RowCreated
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Rows rebuilt from view state on postback have no DataItem, which is why the null
            ' check is needed. The grid is rebound in every PreRender, so the rendered rows are
            ' the freshly bound ones and get the strike-through.
            If e.Row.DataItem IsNot Nothing AndAlso CBool(DataBinder.Eval(e.Row.DataItem, "IsAborted")) Then
                e.Row.Style.Add("text-decoration", "line-through")
            End If
        End If
    End Sub

End Class

' Web page that lets a user with workflow permission hand the task-list state named by the ID
' query value to another assignee. Page_Load checks the ID, loads the state and its current
' assignee, and switches the form between a user search grid (regular assignee) and e-mail and
' full-name fields (temporary assignee). On every postback the search and comment fields are
' copied into Session, and btnReassign_Click reads the e-mail and name from there.
' IsTaskStillCurrent re-reads the state on each load and again before reassigning, so a task that
' was completed, aborted or removed is not handed on.
Imports System.Web.UI.WebControls
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.Model

Public Class Reassign
    Inherits BasePage

    ''' <summary>
    ''' Parsed from the ID query value in Page_Load, which runs before the click handlers, so
    ''' BindUsers and btnReassign_Click can use it.
    ''' </summary>
    Private m_StateGuid As Guid

    ''' <summary>
    ''' Stays False when the state or its assignee is not found, so the regular search form is shown
    ''' in that case.
    ''' </summary>
    Private m_IsTemporaryUser As Boolean

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Permissions.Workflow)

        CType(Master, ManageMaster).SetPageContext(PageContexts.ReassignTask, "")

        Dim usernameText As String = General.GetUsernameText()
        Form.DefaultButton = btnSearch.UniqueID

        ' Response.Redirect(String) ends the response, so a missing or malformed ID never reaches
        ' the New Guid call below.
        If String.IsNullOrEmpty(Request("ID")) OrElse Not Guid.TryParse(Request("ID"), m_StateGuid) Then
            Response.Redirect("Tasks.aspx")
        End If

        Dim sTaskList As New TaskListStateService
        Dim sUser As New UserService

        Dim stateGuid As Guid = New Guid(Request("ID"))
        Dim state As TaskListState = sTaskList.GetTaskListStateNoXml(stateGuid)
        Dim CurrentUser As User = Nothing
        If state IsNot Nothing Then
            CurrentUser = sUser.GetUser(state.AssignedGuid)
        End If

        'Preserve Comment and Search fields when search button is clicked
        If Page.IsPostBack Then
            ' This runs before the fields are refilled from the stored address further down, so
            ' Session keeps the values the user posted.
            Session.Item("Email") = txtEmail.Text
            Session.Item("FullName") = txtFullname.Text
            Session.Item("Comment") = txtComments.Value
        End If

        If CurrentUser IsNot Nothing Then
            m_IsTemporaryUser = CurrentUser.IsTemporaryUser
        End If

        ' Each cell pair shows in only one mode: username and name search cells for a regular
        ' assignee, e-mail and full-name cells for a temporary one.
        tdUserNameTxt.Visible = Not m_IsTemporaryUser
        tdFirstNameTxt.Visible = Not m_IsTemporaryUser
        tdLastNameTxt.Visible = Not m_IsTemporaryUser
        tdUserName.Visible = Not m_IsTemporaryUser
        tdFirstName.Visible = Not m_IsTemporaryUser
        tdLastName.Visible = Not m_IsTemporaryUser
        tdEmailTxt.Visible = m_IsTemporaryUser
        tdFullnameTxt.Visible = m_IsTemporaryUser
        tdEmail.Visible = m_IsTemporaryUser
        tdFullname.Visible = m_IsTemporaryUser

        If m_IsTemporaryUser Then
            ' CurrentUser is not Nothing here, because m_IsTemporaryUser can only become True
            ' after CurrentUser was loaded.
            Dim address = AddressController.GetAddress(CurrentUser.AddressId)
            If address IsNot Nothing Then
                txtEmail.Text = address.EmailAddress
                txtFullname.Text = address.FullName
            End If

            btnSearch.Visible = False
        Else
            ' Prevent windows autocomplete on username fields
            txtUserName.Attributes.Add("autocomplete", "off")
            txtFirstName.Attributes.Add("autocomplete", "off")
            txtLastName.Attributes.Add("autocomplete", "off")

            litUserName.Text = usernameText
            ' Grid header text is set by column index, so reordering the grid columns means
            ' updating these indexes.
            grdUsers.Columns(1).HeaderText = usernameText
            grdUsers.Columns(2).HeaderText = Global.Cybevex.Manage.Resources.Strings.LastName
            grdUsers.Columns(3).HeaderText = Global.Cybevex.Manage.Resources.Strings.FirstName
        End If

        If Not IsTaskStillCurrent() Then
            ' The alert and redirect run only in the browser and the rest of the postback still
            ' runs, which is why btnReassign_Click checks again.
            Page.ClientScript.RegisterStartupScript([GetType](), "Modified", "<script type=""text/javascript"">alert('" & Global.Cybevex.Manage.Resources.Strings.WorkflowTaskModified & "');document.location='Tasks.aspx';</script>")
        End If
    End Sub

#Region "Methods"
    Private Sub BindUsers()
        Dim sUser As New UserService
        Dim sTaskList As New TaskListStateService

        Dim searchUsername As String = ""
        Dim searchFirstname As String = ""
        Dim SearchLastname As String = ""

        ' StartsWith("") and Contains("") are true, so an empty field matches every user. For
        ' example, username "jo" matches "john" but not "mjo", and first name "an" matches "Dan".
        searchUsername = CStr(IIf(Not String.IsNullOrEmpty(txtUserName.Text), txtUserName.Text.Trim, ""))
        searchFirstname = CStr(IIf(Not String.IsNullOrEmpty(txtFirstName.Text), txtFirstName.Text.Trim, ""))
        SearchLastname = CStr(IIf(Not String.IsNullOrEmpty(txtLastName.Text), txtLastName.Text.Trim, ""))

        ' Guest and temporary accounts are left out, and results are sorted by last name and then
        ' first name.
        Dim userList = From u As UserAi
                In sUser.GetUsersAi(Talrarix.MvcControllers.UserSettings.BusinessUnit)
                Where u.Username.StartsWith(searchUsername) And u.FirstName.Contains(searchFirstname) _
                    And u.LastName.Contains(SearchLastname) And u.IsGuest = False And u.IsTemporaryUser = False
                Order By u.LastName, u.FirstName

        Dim assignment As TaskListState = sTaskList.GetTaskListStateNoXml(m_StateGuid)
        If assignment Is Nothing Then Return

        ' When the assignment is limited to a non-empty group, only members of that group stay in
        ' the list.
        If assignment.RestrictToGroupGuid.HasValue AndAlso assignment.RestrictToGroupGuid <> Guid.Empty Then
            userList = From u In userList
                       Where u.Groups.Any(Function(g) g.GroupGuid = assignment.RestrictToGroupGuid)
        End If

        ' ToList runs the query once and binds the four projected fields.
        grdUsers.DataSource = (From u In userList
                               Select u.UserGuid, UserName = u.Username, u.FirstName, u.LastName).ToList()

        grdUsers.DataBind()
    End Sub

#End Region

#Region "Event Handlers"
    ''' <summary>
    ''' Shows the message box and picks the warning or normal CSS class.
    ''' </summary>
    Private Sub DisplayMessage(ByVal message As String, ByVal warning As Boolean)
        msg.Visible = True
        If (warning) Then
            msg.Attributes.Item("class") = "warningmsg"
        Else
            msg.Attributes.Item("class") = "msg"
        End If
        msg.InnerText = message
    End Sub

    Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        BindUsers()
    End Sub

    Private Sub btnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("Tasks.aspx")
    End Sub

    ''' <summary>
    ''' Hands the task to the user selected in the grid or, for a temporary assignee, to a new
    ''' temporary user for the e-mail address entered, then returns to the task list.
    ''' </summary>
    Private Sub btnReassign_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReassign.Click
        If Not IsTaskStillCurrent() Then Return

        Dim assignTo As Guid
        If m_IsTemporaryUser Then
            ' The address comes from Session, which Page_Load filled from the posted field on this
            ' same postback.
            If Not Cybevex.Common.Functions.IsValidEmailAddress(CStr(Session("Email"))) Then
                DisplayMessage(Global.Cybevex.Manage.Resources.Strings.ValidEmailAddress, True)
                Return
            End If
            ' A new temporary user is created in the current business unit for each reassignment,
            ' and the task goes to that user's Guid.
            assignTo = DataObjects.User.CreateTemporaryUser(CStr(Session("Email")).Trim, CStr(Session("FullName")).Trim, Talrarix.MvcControllers.UserSettings.BusinessUnit).UserGuid
        ElseIf grdUsers.SelectedDataKey IsNot Nothing Then
            ' The selected row's data key is turned into a Guid through its string form.
            assignTo = New Guid(grdUsers.SelectedDataKey.Value.ToString())
        Else
            DisplayMessage(Global.Cybevex.Manage.Resources.Strings.SelectValidReassignUser, True)
            Return
        End If

        ' The current user is recorded as the one who reassigns, along with the comment and the
        ' tenant key, and the task is assigned to a single user.
        WorkflowEscalationService.ReassignWorkflowState(assignTo, TaskListStateAssignedType.User, Talrarix.MvcControllers.UserSettings.UserGuid, m_StateGuid, txtComments.Value, Talrarix.MvcControllers.UserSettings.TenantKey)
        Response.Redirect("Tasks.aspx")
    End Sub

    ''' <summary>
    ''' Checks if the assignment sent to the default page was modified since the page was rendered through the user interface
    ''' </summary>
    ''' <returns>True if its current, false if its not</returns>
    ''' <remarks></remarks>
    Private Function IsTaskStillCurrent() As Boolean
        ' Check saved task has not been removed, aborted or completed since this page was last loaded
        Dim isCurrent As Boolean

        Dim sTaskList As New TaskListStateService
        ' The ID is parsed again from the request rather than taken from m_StateGuid, and
        ' Page_Load has already checked it.
        Dim stateGuid As Guid = New Guid(Request("ID"))
        Dim state As TaskListState = sTaskList.GetTaskListStateNoXml(stateGuid)

        ' A missing, completed or aborted state counts as not current. For example, a task that
        ' was completed in another session returns False.
        If (state Is Nothing OrElse state.IsComplete OrElse state.IsAborted) Then
            isCurrent = False
        Else
            isCurrent = True
        End If

        Return isCurrent
    End Function

#End Region
End Class

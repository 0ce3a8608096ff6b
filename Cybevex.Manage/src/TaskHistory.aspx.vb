' Shows the history of one workflow task: the name of the project the task belongs to and a grid
' of its states in creation order. The task guid comes from the ID request value, and a value that
' is not a guid sends the user back to Tasks.aspx. BindTaskHistory runs on every load and looks up
' user and group names for each state.
Imports System.Web.UI.WebControls
Imports Cybevex.Model
Imports Cybevex.Common

Partial Public Class TaskHistory
    Inherits BasePage

#Region "Members"
    ''' <summary>
    ''' Task id from the ID request value. When ID is absent it stays Guid.Empty and is queried as
    ''' is.
    ''' </summary>
    Private m_TaskGuid As Guid
#End Region

#Region "Page Methods"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Permissions.Workflow)
        CType(Master, ManageMaster).SetPageContext(PageContexts.TaskHistory, "")

        ' An absent ID is let through; only one that is present but not a guid redirects.
        If Not String.IsNullOrEmpty(Request("ID")) AndAlso Not System.Guid.TryParse(Request("ID"), m_TaskGuid) Then
            Response.Redirect("Tasks.aspx")
        End If

        ' Headers are set by column position, so reordering the grid columns in markup would
        ' mislabel them.
        grdTaskHistory.Columns(0).HeaderText = Resources.Strings.State
        grdTaskHistory.Columns(1).HeaderText = Resources.Strings.DateCreated
        grdTaskHistory.Columns(2).HeaderText = Resources.Strings.AssignedTo
        grdTaskHistory.Columns(3).HeaderText = Resources.Strings.DateCompleted

        BindTaskHistory()
    End Sub

#End Region

#Region "Display"
    ''' <summary>
    ''' Format the display assigned to user.
    ''' </summary>
    Public Function AssignedToDisplayName(ByVal assignedType As TaskListStateAssignedType, ByVal assignedToUsername As String, ByVal assignedToName As String, ByVal assignedToGroup As String, ByVal lockedByUsername As String, ByVal lockedByName As String) As String
        Dim name As String

        ' A state assigned to a user shows that user's name. Any other type is formatted from the
        ' group name together with the user holding the lock.
        If assignedType = TaskListStateAssignedType.User Then
            name = Functions.FormatDisplayName(assignedToName, assignedToUsername, True)
        Else
            name = Functions.FormatGroupUserName(assignedToGroup, lockedByName, lockedByUsername, True)
        End If

        Return name
    End Function

#End Region

#Region "Binding"
    ''' <summary>
    ''' Shows the project of the task and each of its states, oldest first. A task outside the user's
    ''' business unit shows nothing.
    ''' </summary>
    Private Sub BindTaskHistory()
        Dim db As New Cybevex.Data.Service.CybevexCatalog
        Dim businessUnit As Guid = UserSettings.BusinessUnit
        Dim taskGuid As Guid = m_TaskGuid

        ' The task reaches its project through the project group.
        Dim projectName = (From tl In db.TaskLists
                           Join pg In db.ProjectGroups On tl.ProjectGroupGuid Equals pg.ProjectGroupGuid
                           Join p In db.Projects On pg.ContentGuid Equals p.ProjectGuid
                           Where tl.TaskListId = taskGuid AndAlso p.BusinessUnitGuid = businessUnit
                           Select p.Name).FirstOrDefault()
        txtProjectName.Text = HttpUtility.HtmlEncode(projectName)

        Dim states As New List(Of TaskListState)
        ' States load only when that project was found in the user's business unit, which is what
        ' hides other units' tasks.
        If projectName IsNot Nothing Then
            states = (From s In db.TaskListStates Where s.TaskListId = taskGuid Order By s.DateCreatedUtc).ToList()
        End If

        ' Each state becomes an anonymous row, and each row runs its own user, address and group
        ' lookups.
        grdTaskHistory.DataSource = states.Select(
            Function(s)
                Dim assigned = UserNames(db, s.AssignedGuid)
                Dim lockedBy = UserNames(db, s.LockedByUserGuid)
                Dim assignedGuid = s.AssignedGuid
                ' A completion date appears only for a completed state that has an update time;
                ' that last update is taken as the completion.
                Return New With {s.StateName,
                    .DateCreated = UserSettings.FormatLocalDate(s.DateCreatedUtc, "", False),
                    .AssignedType = CType(s.AssignedType, TaskListStateAssignedType),
                    .AssignedToUsername = assigned(0), .AssignedToName = assigned(1),
                    .AssignedToGroup = (From g In db.Groups Where g.GroupGuid = assignedGuid Select g.Name).FirstOrDefault(),
                    .LockedByUsername = lockedBy(0), .LockedByName = lockedBy(1),
                    .DateCompleted = If(s.IsComplete AndAlso s.DateUpdatedUtc.HasValue, UserSettings.FormatLocalDate(s.DateUpdatedUtc.Value, "", False), "")}
            End Function).ToList()
        grdTaskHistory.DataBind()
    End Sub

    ''' <summary>
    ''' The user name and full name of a user; empty texts for none.
    ''' </summary>
    Private Shared Function UserNames(db As Cybevex.Data.Service.CybevexCatalog, userGuid As Guid) As String()
        ' Guid.Empty means no user and skips the query.
        Dim user = If(userGuid = Guid.Empty, Nothing, db.Users.FirstOrDefault(Function(u) u.UserGuid = userGuid))
        If user Is Nothing Then Return {"", ""}
        Dim addressId = user.AddressId
        Dim address = db.Address.FirstOrDefault(Function(a) a.AddressId = addressId)
        ' A user without an address still returns its username with an empty full name. Trim drops
        ' the stray space when one part is blank, so "Ann " becomes "Ann".
        Return {user.Username, If(address Is Nothing, "", (address.FirstName & " " & address.LastName).Trim())}
    End Function
#End Region

#Region "Button Handlers"

    Private Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("Tasks.aspx")
    End Sub

#End Region

End Class

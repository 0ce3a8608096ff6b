' Shows one project's details and lets a user with design permission move it to another content
' folder, delete or unlock it, or open related pages. Page_Load reads the project from the ID
' query string on every request, including postbacks, and checks the user's edit rights on its
' folder before any click handler runs. On the first load it fills the folder list before binding
' the project, so the project's folder can be preselected. The handlers re-read the project by ID
' rather than keeping it between requests, and most of them redirect to another page with the ID.
' Save and delete write an audit entry before redirecting.
Imports System.Web
Imports System.Web.UI.WebControls
Imports Cybevex.Common
Imports Cybevex.Model
Imports Talrarix.MvcControllers
Imports Cybevex.Controller

Public Class ProjectEdit
    Inherits BasePage

    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnDelete As Global.Cybevex.Manage.DeleteButton
    Protected WithEvents ImportDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnImport As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnExport As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnPublish As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnWebDesign As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnVersions As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnProjects As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnFolders As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnResponses As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnBack As Global.System.Web.UI.WebControls.Button
    Protected WithEvents msg As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblProjectName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectType As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtProjectType As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectID As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectGUID As Global.System.Web.UI.WebControls.Label
    Protected WithEvents trLockedBy As Global.System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents lblProjectLockedBy As Global.System.Web.UI.WebControls.Label
    Protected WithEvents txtProjectLockedBy As Global.System.Web.UI.WebControls.Label
    Protected WithEvents UnlockDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lnkUnlock As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents hfComment As Global.System.Web.UI.WebControls.HiddenField
    Protected WithEvents lblFolder As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lstFolder As Global.System.Web.UI.WebControls.DropDownList

    ''' <summary>
    ''' Set only when an ID is present and the user can edit its folder. A Nullable Guid with no
    ''' value gives an empty string from ToString, so Back then sends an empty folderguid.
    ''' </summary>
    Private m_FolderGuid As Guid?

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' The permission check runs before any project data is loaded.
        DirectCast(Master, Cybevex.Manage.ManageMaster).ConfirmAccess(Model.Permissions.Design)
        DirectCast(Master, Cybevex.Manage.ManageMaster).SetPageContext(PageContexts.ProjectEdit, "")

        ' Hidden on every request; DisplayMessage shows it again when it sets text.
        msg.Visible = False

        trLockedBy.Visible = False

        ' With no ID this blank project stands for a new one, and the empty-guid branch below
        ' hides delete and publish for it.
        Dim project As Project = New Project
        If Not String.IsNullOrEmpty(Request.QueryString("ID")) Then
            ' A malformed ID makes the Guid constructor throw a FormatException.
            project = ProjectController.GetProject(New Guid(Request.QueryString("ID")))

            ' Because Load runs before postback events, this folder check guards every button
            ' handler too.
            If Not ContentFolderController.UserCanEdit(project.FolderGuid, UserSettings.UserGuid) Then
                DirectCast(Master, Cybevex.Manage.ManageMaster).AccessDenied()
            Else
                m_FolderGuid = project.FolderGuid
            End If
        End If

        If Not Page.IsPostBack Then
            ' btnSave_Click redirects back here with Saved=1 so the confirmation appears after the
            ' reload.
            If Request.QueryString("Saved") = "1" Then
                DisplayMessage(Cybevex.Manage.Resources.Strings.MsgSaved, False)
            End If

            If project.ProjectGuid = Guid.Empty Then
                btnDelete.Visible = False
                btnPublish.Visible = False
            Else
                lblProjectGUID.Text = HttpUtility.HtmlEncode(project.ProjectGuid.ToString)

                'Only create a link to the web design page if we have a guid.
                btnWebDesign.Visible = True
                ' Appends the URL-encoded guid and a closing "')" to the onclick script already on
                ' the button, completing the call it starts.
                btnWebDesign.Attributes("onclick") &= HttpUtility.UrlEncode(project.ProjectGuid.ToString) & "')"
            End If

            ' BindFolder must come first because BindProject selects the project's folder from the
            ' items it adds.
            If project.ProjectGuid <> Guid.Empty Then
                BindFolder()
                BindProject(project)
            End If
        End If

        'Responses are not encrypted without an upgrade
        'So remove the option to view responses
        If GlobalOptionsController.GetEncryptData(False) Then
            ' Runs on every request, not only the first load, so the button stays hidden on
            ' postbacks.
            btnResponses.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Fills labels and sets which buttons are visible or enabled from the project's lock state and
    ''' type.
    ''' </summary>
    Private Sub BindProject(ByVal project As Project)
        lblName.Text = HttpUtility.HtmlEncode(project.Name)

        ' Reset here so that only the fragment types below show the projects button.
        btnProjects.Visible = False

        If Not String.IsNullOrEmpty(project.LockedBy) Then
            txtProjectLockedBy.Text = Microsoft.Security.Application.Encoder.HtmlEncode(project.LockedBy)
            trLockedBy.Visible = True

            ' lnkUnlock_Click uses this value to choose between unlocking in place and going to
            ' the unlock page.
            hfComment.Value = project.CurrentVersionComment

            'Check that the locked by user is not the current user
            If UserController.FindUserByUsername(Talrarix.MvcControllers.UserSettings.BusinessUnit, project.LockedBy)?.UserGuid <> Talrarix.MvcControllers.UserSettings.UserGuid Then
                ' Another user holds the lock, so delete, import and the web design link are
                ' blocked for this user.
                btnDelete.Enabled = False
                btnImport.Enabled = False
                btnWebDesign.Visible = False
            End If
        End If

        ' For example, a FragmentPage project shows the Fragment text, hides publish, folders and
        ' responses, and shows the projects button.
        Select Case project.ProjectTypeId
            Case Model.ProjectType.Content
                txtProjectType.Text = Cybevex.Manage.Resources.Strings.Form
            Case Model.ProjectType.Layout
                txtProjectType.Text = Cybevex.Manage.Resources.Strings.Layout
                btnPublish.Visible = False

            Case Model.ProjectType.FragmentPage, Model.ProjectType.FragmentPortion
                txtProjectType.Text = Cybevex.Manage.Resources.Strings.Fragment
                btnPublish.Visible = False

                btnFolders.Visible = False
                btnResponses.Visible = False

                btnProjects.Visible = True
            Case Model.ProjectType.Dashboard
                txtProjectType.Text = Cybevex.Manage.Resources.Strings.Dashboard
                btnResponses.Visible = False
        End Select

        ' Setting SelectedValue to a value that is not in the list would throw. If the folder is
        ' not among the user's folders, the None entry at index 0 stays selected.
        If lstFolder.Items.FindByValue(project.FolderGuid.ToString) IsNot Nothing Then
            lstFolder.SelectedValue = project.FolderGuid.ToString
        End If

    End Sub

    Private Sub BindFolder()
        lstFolder.Items.Clear()
        ' Only the folders returned for this user are offered, so a project can be moved only into
        ' one of them.
        lstFolder.DataSource = ContentFolderController.GetContentFoldersByUser(UserSettings.BusinessUnit, Talrarix.MvcControllers.UserSettings.UserGuid)
        lstFolder.DataTextField = "Name"
        lstFolder.DataValueField = "FolderGuid"
        lstFolder.DataBind()

        ' Inserted after DataBind so the binding does not remove it. Its empty-guid value is
        ' turned into Nothing (no folder) on save.
        lstFolder.Items.Insert(0, New ListItem(Cybevex.Manage.Resources.Strings.None, Guid.Empty.ToString()))
    End Sub

    Protected Sub btnExport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExport.Click
        ' Loads the project again only to build the download file name from its name.
        Dim selectedProject As Project = ProjectController.GetProject(New Guid(Request.QueryString("ID")))

        Response.Redirect("ProjectExport.ashx/" & Microsoft.Security.Application.Encoder.UrlEncode(Functions.MakeValidFileName(selectedProject.Name)) & ".ixpkg?id=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    Protected Sub btnImport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnImport.Click
        Response.Redirect("ProjectImport.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    Protected Sub btnBack_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnBack.Click
        ' Returns to the project list filtered to the folder found in Page_Load.
        Response.Redirect("Projects.aspx?folderguid=" & HttpUtility.UrlEncode(m_FolderGuid.ToString()))
    End Sub

    Protected Sub btnVersions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnVersions.Click
        Response.Redirect("ProjectVersions.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    Protected Sub btnFolders_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFolders.Click
        Response.Redirect("ProjectFolders.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    Protected Sub btnProjects_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnProjects.Click
        Response.Redirect("FragmentProjects.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        If Page.IsValid Then
            Dim ID As Guid = New Guid(Request.QueryString("ID"))
            Dim selectedProject As Project = ProjectController.GetProject(ID)
            ' The current folder is read before the update so the audit entry can record both the
            ' old and the new folder.
            Dim existingFolder = ContentFolderController.GetContentFolder(selectedProject.FolderGuid, UserSettings.UserGuid)

            Dim message As String = "Project Guid: " & Request.QueryString("ID") & " | Project Name: " & selectedProject.Name

            ' The None entry's empty-guid value becomes Nothing, and any other value is parsed as
            ' the new folder guid. The folder details are added to the audit text only when
            ' UpdateProjectFolder returns True.
            If ProjectController.UpdateProjectFolder(ID, If(lstFolder.SelectedValue = Guid.Empty.ToString(), CType(Nothing, Guid?), New Guid(lstFolder.SelectedValue))) Then
                message &= " Folder: " & lstFolder.SelectedItem.Text & " (" & lstFolder.SelectedValue & ") Old Folder: " & existingFolder.Name & " (" & existingFolder.FolderGuid.ToString() & ")"
            End If

            AuditLogger.LogEvent("Edit Project", message)

            ' Redirecting after the save means a browser refresh reloads the page instead of
            ' posting the form again. Saved=1 triggers the confirmation message.
            Response.Redirect("ProjectEdit.aspx?Saved=1&ID=" & HttpUtility.UrlEncode(selectedProject.ProjectGuid.ToString()))
        End If
    End Sub

    Protected Sub btnDelete_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelete.Click
        ' The lock is checked again on the server, because the disabled button from BindProject
        ' reflects the state when the page was first shown.
        Dim lockedBy = ProjectController.GetProject(New Guid(Request.QueryString("ID"))).LockedBy
        If Not String.IsNullOrEmpty(lockedBy) Then
            Dim lockingUser = UserController.FindUserByUsername(UserSettings.BusinessUnit, lockedBy)
            If lockingUser?.UserGuid <> UserSettings.UserGuid Then
                'Cannot delete, Project is locked by another User
                DisplayMessage(String.Format(Resources.Strings.ProjectLockedMsg, lockedBy), True)
                ' Leaves before deleting and before writing any audit entry.
                Exit Sub
            End If
        End If

        ProjectController.Delete(New Guid(Request.QueryString("ID")), False)

        ' lblName holds HTML-encoded text kept in view state since the first load, so it is
        ' decoded to log the plain project name.
        AuditLogger.LogEvent("Delete Project", "Project Guid: " & Request.QueryString("ID") & " | Project Name: " & HttpUtility.HtmlDecode(lblName.Text).Trim())

        Response.Redirect("Projects.aspx")
    End Sub

    ''' <summary>
    ''' InnerText encodes the message, so lock owner names passed in are shown as literal text.
    ''' </summary>
    Private Sub DisplayMessage(ByVal message As String, ByVal warning As Boolean)
        msg.Visible = True
        If warning Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If
        msg.InnerText = message
    End Sub

    Protected Sub btnPublish_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPublish.Click
        ' The project type is looked up again and passed to the publish page together with the ID.
        Response.Redirect("PublishProject.aspx?ProjectID=" & HttpUtility.UrlEncode(Request.QueryString("ID")) & "&Type=" & HttpUtility.UrlEncode(ProjectController.GetProject(New Guid(Request.QueryString("ID"))).ProjectTypeId.ToString()))
    End Sub

    Protected Sub btnResponses_Click(sender As Object, e As EventArgs) Handles btnResponses.Click
        Response.Redirect("Reports.aspx?ProjectID=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
    End Sub

    Private Sub lnkUnlock_Click(sender As Object, e As EventArgs) Handles lnkUnlock.Click
        ' hfComment is filled only when the project was locked on the first load, and its value
        ' comes back with each postback. A non-empty comment unlocks directly; otherwise the user
        ' is sent to the unlock page.
        If Not String.IsNullOrEmpty(hfComment.Value) Then
            'Unlock and stay on page
            ProjectController.UnlockProject(New Guid(Request.QueryString("ID")), String.Empty, UserSettings.UserGuid, True)
            ' Reloads this page so the lock row and buttons are bound again in the unlocked state.
            Response.Redirect("ProjectEdit.aspx?ID=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
        Else
            'Unlock and go to projects page
            Response.Redirect("UnlockProject.aspx?Type=Unlock&ID=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
        End If
    End Sub
End Class

' Lets a user with design permission review the projects in an uploaded package kept in session
' under "Upload", name them, pick a target folder and import them. On first load the folder list
' and a repeater of project names are bound. Each repeater text box carries the source project's
' guid, version and modified-date ticks as data attributes, and the import click reads them back
' to rebuild the project details. With an ID in the query string the page imports over that
' existing project, so overwrite is forced, the folder is locked and edit rights are checked again
' before importing. On success the upload leaves session, the project is unlocked with the
' comment, and the user goes to the project editor.
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Talrarix.MvcControllers

Partial Public Class ProjectImportDetail
    Inherits BasePage

    ''' <summary>
    ''' Guid of the existing project being imported over, parsed from the ID query value on every
    ''' request. It is Guid.Empty when there is none, and the repeater binding tests that to decide
    ''' whether to show the existing name.
    ''' </summary>
    Private m_EditProjectGuid As Guid

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Model.Permissions.Design)
        CType(Master, ManageMaster).SetPageContext(PageContexts.ProjectImport, "")

        litComment.Text = Resources.Strings.VersionComment

        ' Parsed before the postback check so that the import and binding handlers also see it; an
        ' ID that is not a guid throws here.
        If Request.QueryString("ID") <> "" Then
            m_EditProjectGuid = New Guid(Request.QueryString("ID"))
        End If

        If Not Page.IsPostBack Then
            BindFolder()

            If Request.QueryString("ID") <> "" Then
                Dim importProject As Project = ProjectController.GetProject(m_EditProjectGuid)

                ' Edit rights on the existing project's folder are required before the page shows
                ' anything for it.
                If Not ContentFolderController.UserCanEdit(importProject.FolderGuid, UserSettings.UserGuid) Then
                    CType(Master, ManageMaster).AccessDenied()
                End If

                ' Importing over a project always overwrites it in its current folder, so the user
                ' may change neither choice.
                chkOverwrite.Checked = True
                chkOverwrite.Enabled = False
                lstFolder.Enabled = False
                ' The folder is selected only when it is in the user's list; otherwise the
                ' selection is left as bound.
                If lstFolder.Items.FindByValue(importProject.FolderGuid.ToString) IsNot Nothing Then
                    lstFolder.SelectedValue = importProject.FolderGuid.ToString
                End If
            ElseIf Request.QueryString("FolderGuid") <> "" Then
                If lstFolder.Items.FindByValue(Request.QueryString("FolderGuid")) IsNot Nothing Then
                    lstFolder.SelectedValue = Request.QueryString("FolderGuid")
                End If
            End If

            ' Project names are read from the package bytes kept in session. The repeater rows
            ' built from them are the only source of project details when importing.
            Dim projectDetails As List(Of Model.ImportSettings.ProjectDetail) = ProjectController.GetProjectNames(CType(Session("Upload"), Byte()))
            rptFilenames.DataSource = projectDetails
            rptFilenames.DataBind()
        End If
    End Sub

    Protected Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        ' Imports can run long, so the script timeout is raised to 1200 seconds.
        Server.ScriptTimeout = 1200
        Dim settings As New ImportSettings()
        Dim projects As New List(Of Model.ImportSettings.ProjectDetail)

        ' Rebuilds each project's details from the attributes written in
        ' rptFilenames_ItemDataBound.
        For Each rptItem As RepeaterItem In rptFilenames.Items
            Dim projectName As TextBox = CType(rptItem.FindControl("txtProjectName"), TextBox)

            Dim project As New Model.ImportSettings.ProjectDetail() With {
                .SourceProjectGuid = New Guid(projectName.Attributes("data-projectguid")),
                .Name = projectName.Text.Trim(),
                .Version = projectName.Attributes("data-version")
            }
            ' The ticks written at binding become the same UTC instant again; an empty attribute
            ' gives Nothing.
            project.ImportModifiedDateUtc = If(String.IsNullOrEmpty(projectName.Attributes("data-date")),
                CType(Nothing, DateTime?),
                New Date(CLng(projectName.Attributes("data-date")), DateTimeKind.Utc))

            projects.Add(project)

            ' The first blank name stops the click with a required-field message before any import
            ' runs.
            If String.IsNullOrEmpty(project.Name) Then
                DisplayMessage(String.Format(Resources.Strings.RequiredField, Resources.Strings.ProjectName), True)
                Exit Sub
            End If
        Next

        settings.BusinessUnit = UserSettings.BusinessUnit
        settings.UserGuid = UserSettings.UserGuid
        settings.OverwriteContentItems = chkOverwriteContentItems.Checked
        settings.OverwriteProject = chkOverwrite.Checked
        settings.ProjectNames = projects
        settings.TenantKey = UserSettings.TenantKey

        settings.ImportComment = txtComment.Text

        ' The None entry carries Guid.Empty and maps to no folder (Nothing).
        settings.FolderGuid = If(lstFolder.SelectedValue = Guid.Empty.ToString(), CType(Nothing, Guid?), New Guid(lstFolder.SelectedValue))

        ' Edit rights are checked again here because the check in Page_Load runs only on first
        ' load. Setting ProjectGuid makes the import target that project.
        If Request.QueryString("Id") <> "" Then
            If Not ContentFolderController.UserCanEdit(ProjectController.GetProject(m_EditProjectGuid).FolderGuid, UserSettings.UserGuid) Then
                CType(Master, ManageMaster).AccessDenied()
                Exit Sub
            End If
            settings.ProjectGuid = New Guid(Request.QueryString("Id"))
        End If

        ' The caller's address and username are captured first so the audit callback passed to the
        ' import can log each event with them.
        Dim ipAddress As String = HttpContext.Current.Request.ServerVariables("REMOTE_ADDR")
        Dim currentUsername As String = UserController.GetUser(settings.UserGuid).Username
        Dim results As ImportResults = ProjectImportHelper.Import(settings, CType(Session("Upload"), Byte()),
            Sub(auditLog) AuditLogger.LogAdhocEvent(ipAddress, settings.UserGuid, currentUsername, auditLog.Message, auditLog.ExtraDetails), Resources.Strings.ImportedVersion)

        ' The upload is cleared only on success, so after a failure the user can correct names and
        ' retry with the same package.
        If results.IsSuccess Then
            Session.Remove("Upload")
            Controller.ProjectController.UnlockProject(results.ProjectGuid, txtComment.Text, UserSettings.UserGuid, True)
            Response.Redirect("ProjectEdit.aspx?ID=" & HttpUtility.UrlEncode(results.ProjectGuid.ToString()))
        Else
            Dim type As String = ""
            Select Case results.FailureType
                Case ImportFailure.InvalidFile
                    DisplayMessage(Resources.Strings.MsgProjectInvalidFile, True)

                Case ImportFailure.InvalidVersion
                    DisplayMessage(Resources.Strings.MsgProjectInvalidVersion, True)

                Case ImportFailure.TooManyDataSourcesForBasicLicence
                    DisplayMessage(Resources.Strings.TooManyDataSourcesForBasicLicence, True)

                ' For the remaining failures a first parameter of "True" picks the fragment
                ' wording, and the later parameters are filled into the already-exists or locked
                ' message.
                Case Else
                    type = If(results.FailureMsgParameters(0) = "True", Resources.Strings.Fragment, Resources.Strings.Project)
                    If results.FailureType = ImportFailure.ProjectAlreadyExists Then
                        DisplayMessage(String.Format(Resources.Strings.MsgProjectAlreadyExists, type, results.FailureMsgParameters(1)), True)
                    ElseIf results.FailureType = ImportFailure.ProjectLockedByAnotherUser Then
                        DisplayMessage(String.Format(Resources.Strings.MsgProjectLockedByAnotherUser, type, results.FailureMsgParameters(1), results.FailureMsgParameters(2)), True)
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Discards the uploaded package and returns to the project list, or to the project that was
    ''' being imported over.
    ''' </summary>
    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Session.Remove("Upload")
        If Request.QueryString("ID") = "" Then
            Response.Redirect("Projects.aspx")
        Else
            Response.Redirect("ProjectEdit.aspx?ID=" & HttpUtility.UrlEncode(Request.QueryString("ID")))
        End If
    End Sub

    ''' <summary>
    ''' Shows the message in the msg element, styled with the warning class or the plain message
    ''' class.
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

    ''' <summary>
    ''' Store the project details on the project name field.
    ''' </summary>
    Private Sub rptFilenames_ItemDataBound(ByVal sender As Object, ByVal e As RepeaterItemEventArgs) Handles rptFilenames.ItemDataBound
        If e.Item.DataItem IsNot Nothing Then
            Dim details As Model.ImportSettings.ProjectDetail = CType(e.Item.DataItem, Model.ImportSettings.ProjectDetail)
            Dim control As TextBox = CType(e.Item.FindControl("txtProjectName"), TextBox)
            control.Attributes.Add("data-projectguid", details.SourceProjectGuid.ToString)
            control.Attributes.Add("data-version", details.Version)
            control.Attributes.Add("data-date", If(details.ImportModifiedDateUtc.HasValue, details.ImportModifiedDateUtc.Value.Ticks.ToString, ""))

            ' When importing over a project, the first row shows the existing project's name as a
            ' fixed label. The hidden text box keeps that name, so the import posts it unchanged.
            If (m_EditProjectGuid <> Guid.Empty And e.Item.ItemIndex = 0) Then
                Dim lbl As Label = CType(e.Item.FindControl("lblProjectNameValue"), Label)
                Dim name As String = ProjectController.GetProject(m_EditProjectGuid).Name
                lbl.Text = name
                lbl.Visible = True
                control.Text = name
                control.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Bind Folder.
    ''' </summary>
    Private Sub BindFolder()
        ' Rebuilds the list from the folders the user may see, then puts None first with
        ' Guid.Empty as its value.
        lstFolder.Items.Clear()

        lstFolder.DataSource = ContentFolderController.GetContentFoldersByUser(UserSettings.BusinessUnit, UserSettings.UserGuid)
        lstFolder.DataTextField = "Name"
        lstFolder.DataValueField = "FolderGuid"
        lstFolder.DataBind()
        lstFolder.Items.Insert(0, New ListItem(Resources.Strings.None, Guid.Empty.ToString()))
    End Sub

End Class

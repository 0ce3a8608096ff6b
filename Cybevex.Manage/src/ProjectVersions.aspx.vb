' Lists the saved versions of the project named by the id query string, for users with the Design
' permission and edit rights on the project's folder. The grid is bound through a data source
' whose ProjectGuid parameter is set from that id. A row command either exports a version or
' restores it. Restore checks edit rights and the project lock, then restores the version and
' rebuilds the project from its definition to keep the stored name in step. It then rebinds the
' grid and writes an audit entry. GetComment builds the comment cell's HTML for the markup.
Imports System.Guid
Imports System.Web
Imports System.Web.UI.WebControls
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.QAWizard.Design
Imports Talrarix.MvcControllers
Imports System.Net
Imports Microsoft.Security.Application

Public Class ProjectVersions
    Inherits BasePage

    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).ConfirmAccess(Permissions.Design)
        CType(Master, ManageMaster).SetPageContext(PageContexts.ProjectVersions, "")
        msg.Visible = False
        If Not Page.IsPostBack Then
            BindVersions()
        End If
    End Sub

    Private Sub BindVersions()
        ' Without an id nothing is bound; QueryString lookups ignore case, so "id" and "ID" read
        ' the same value.
        If Request.QueryString("id") <> "" Then
            If Not ContentFolderController.UserCanEdit(ProjectController.GetProject(New Guid(Request.QueryString("ID"))).FolderGuid, UserSettings.UserGuid) Then
                CType(Master, ManageMaster).AccessDenied()
            End If
            odsVersions.SelectParameters("ProjectGuid").DefaultValue = Request.QueryString("id")
            grdVersions.DataBind()
        End If
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("ProjectEdit.aspx?id=" & HttpUtility.UrlEncode(Request.QueryString("id")))
    End Sub

    Protected Sub grdVersions_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles grdVersions.RowDataBound
        If Not e.Row.DataItem Is Nothing Then
            ' Only the first row decides whether column 4 is shown: when its LockedByUserGuid is
            ' null, empty or the current user. That row's own cell in the column is always
            ' emptied.
            If e.Row.RowIndex = 0 Then
                'Check lock
                e.Row.Cells(4).Controls.Clear()
                If e.Row.DataItem("LockedByUserGuid") Is DBNull.Value OrElse String.IsNullOrEmpty(e.Row.DataItem("LockedByUserGuid").ToString) OrElse CType(e.Row.DataItem("LockedByUserGuid"), Guid) = UserSettings.UserGuid Then
                    grdVersions.Columns(4).Visible = True
                End If
            End If

            ' The export link's text is the row's modified date, formatted for the user and
            ' HTML-encoded.
            CType(e.Row.FindControl("lnkExport"), LinkButton).Text = WebUtility.HtmlEncode(UserSettings.FormatLocalDate(CDate(e.Row.DataItem("Modified_Date")), "", False))

            If e.Row.DataItem("InUse") = 1 Then
                e.Row.FindControl("imgLock").Visible = True
            End If
        End If
    End Sub

    Protected Sub grdVersions_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles grdVersions.RowCommand
        ' Parsed for every command, so a missing or malformed id throws before either branch runs.
        Dim projectId = New Guid(Request.QueryString("id"))
        Dim proj = ProjectController.GetProject(projectId)
        If e.CommandName = "Restore" Then
            If Not ContentFolderController.UserCanEdit(proj.FolderGuid, UserSettings.UserGuid) Then
                CType(Master, ManageMaster).AccessDenied()
                Exit Sub
            End If

            ' A lock held under another user's name stops the restore with a warning instead of
            ' overwriting their work.
            If Not String.IsNullOrEmpty(proj.LockedBy) AndAlso UserController.FindUserByUsername(UserSettings.BusinessUnit, proj.LockedBy)?.UserGuid <> UserSettings.UserGuid Then
                DisplayMessage(String.Format(Cybevex.Manage.Resources.Strings.ProjectLockedMsg, proj.LockedBy), True)
                Exit Sub
            End If

            ' CommandArgument is the chosen version number, also put into the restore comment;
            ' proj.Version is the version current before the restore.
            ProjectController.RestoreVersion(projectId, e.CommandArgument, UserSettings.UserGuid, String.Format(Cybevex.Manage.Resources.Strings.RestoreVersionComment, e.CommandArgument), proj.Version)

            ' The definition is read back after the restore so the project record can take the
            ' restored version's name.
            Dim importWizard = New WizardController(UserSettings.BusinessUnit).CreateFromXTF(Cybevex.Controller.ProjectController.GetProjectDefinition(projectId, UserSettings.TenantKey), True)
            Dim auditMessage As String = "Project Name: " & importWizard.Name

            If proj.Name <> importWizard.Name Then
                auditMessage = auditMessage & " (Original Name : " & proj.Name & ")"
                proj.Name = importWizard.Name
                ProjectController.Update(proj)
            End If

            ' Rebinding shows the version list as it stands after the restore.
            BindVersions()
            DisplayMessage(Cybevex.Manage.Resources.Strings.MsgRestored, False)
            AuditLogger.LogEvent("Restore Project", "Project Guid: " & Request.QueryString("id") & " | " + auditMessage & " | Source Project Version: #" & e.CommandArgument)

        ElseIf e.CommandName = "Export" Then
            ' The export handler gets a file name made valid from the project name with an .ixpkg
            ' extension, plus the project id and version.
            Response.Redirect("ProjectExport.ashx/" & Encoder.UrlEncode(Cybevex.Common.Functions.MakeValidFileName(proj.Name)) & ".ixpkg?id=" & HttpUtility.UrlEncode(proj.ProjectGuid.ToString()) & "&version=" & HttpUtility.UrlEncode(e.CommandArgument))
        End If
    End Sub

    Private Sub DisplayMessage(message As String, warning As Boolean)
        msg.Visible = True

        If warning Then
            msg.Attributes("class") = "warningmsg"
        Else
            msg.Attributes("class") = "msg"
        End If

        msg.InnerText = message
    End Sub

    ''' <summary>
    ''' Example: comment "fix" with an import date gives "fix&lt;br /&gt;" followed by the label and
    ''' the date. A DBNull comment gives empty text, so only the date part appears.
    ''' </summary>
    Public Function GetComment(userComment As Object, importLastModifiedDate As Object) As String
        Dim comment As String = ""

        If Not String.IsNullOrEmpty(userComment.ToString) Then
            comment &= HttpUtility.HtmlEncode(userComment.ToString)
        End If

        If importLastModifiedDate IsNot Nothing AndAlso importLastModifiedDate IsNot DBNull.Value Then
            If Not String.IsNullOrEmpty(comment) Then comment &= "<br />"
            comment &= Resources.Strings.ImportedModifiedDate & " " & UserSettings.FormatLocalDate(CDate(importLastModifiedDate), "", False)
        End If

        Return comment
    End Function
End Class

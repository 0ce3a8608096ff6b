' Shows and edits one scheduled job definition, chosen by the JobDefinitionId query value, for
' users with publish permission. The first load fills the name, dates, owner and enabled flag from
' the controller. Save writes the name and enabled flag back, writes an audit entry, then
' redirects with Saved=1 so the reloaded page shows a confirmation. Delete and edit act on the
' same id, and queue rows get a messages link only when the queued job has messages.
Imports Cybevex.Manage.Resources
Imports Cybevex.Controller
Imports Talrarix.MvcControllers
Imports Cybevex.Model
Imports System.Web
Imports System.Web.UI.WebControls
Imports Microsoft.Security.Application

Public Class DefinitionDetails
    Inherits BasePage

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        DirectCast(Master, ManageMaster).ConfirmAccess(Permissions.Publish)
        DirectCast(Master, ManageMaster).SetPageContext(PageContexts.DefinitionDetails, "")

        ' Hidden on every request, so a message appears only on a load that calls DisplayMessage.
        msg.Visible = False
        valName.ErrorMessage = String.Format(Strings.RequiredField, Strings.Name)

        grdQueue.Columns(0).HeaderText = Strings.User
        grdQueue.Columns(1).HeaderText = Strings.Project
        grdQueue.Columns(2).HeaderText = Strings.StartDate
        grdQueue.Columns(3).HeaderText = Strings.Status
        grdQueue.Columns(4).HeaderText = Strings.Messages

        If Not Page.IsPostBack Then
            ' Saved=1 is set by the redirect at the end of btnSave_Click.
            If Request.QueryString("Saved") = "1" Then DisplayMessage(Strings.MsgSaved, False)
            BindDetails()
        End If

    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Stops when any page validator, including valName, reports invalid input.
        If Not Page.IsValid Then Return
        Dim jd As JobDefinition = JobController.GetJobDefinition(New Guid(Request.QueryString("JobDefinitionId")))
        ' The stored name is kept so the audit entry can record a rename.
        Dim oldName = jd.Name

        jd.Name = txtName.Text.Trim()

        jd.IsEnabled = chkEnabled.Checked

        JobController.Update(jd)

        ' Renaming "A" to "B" appends " | Old Job Name: A" to the audit text; an unchanged name
        ' appends nothing.
        oldName = If(String.Equals(oldName, jd.Name), "", " | Old Job Name: " + oldName)
        AuditLogger.LogEvent("Edit Project Schedule Definition", "Job Guid: " + Request.QueryString("JobDefinitionId") + " | Job Name: " + jd.Name + oldName)

        ' Redirecting after the post reloads the page with a plain request, which shows the saved
        ' message and rebinds fresh data.
        Response.Redirect("DefinitionDetails.aspx?Saved=1&JobDefinitionId=" + HttpUtility.UrlEncode(jd.JobDefinitionId.ToString()))
    End Sub

    Protected Sub btnBack_Click(sender As Object, e As EventArgs) Handles btnBack.Click
        Response.Redirect("Definitions.aspx")
    End Sub

    Protected Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        JobController.Delete(New Guid(Request.QueryString("JobDefinitionId")))

        ' The logged name is read from the text box after the record has been deleted.
        AuditLogger.LogEvent("Delete Project Schedule Definition", "Job Guid: " + Request.QueryString("JobDefinitionId") + " | Job Name: " + txtName.Text.Trim())

        Response.Redirect("Definitions.aspx")
    End Sub

    Protected Sub btnEdit_Click(sender As Object, e As EventArgs) Handles btnEdit.Click
        ' The id parsed from the definition's stored XML is passed, with the job definition id, to
        ' the scheduling page.
        Dim id = AnswerFileController.GetIdFromAnswerFile(JobController.GetJobDefinition(New Guid(Request.QueryString("JobDefinitionId"))).DefinitionXml)

        Response.Redirect("ScheduleProject.aspx?JobId=" + HttpUtility.UrlEncode(Request.QueryString("JobDefinitionId")) + "&id=" + HttpUtility.UrlEncode(id.ToString))
    End Sub

    Protected Sub grdQueue_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles grdQueue.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim qj As QueuedJob = DirectCast(e.Row.DataItem, QueuedJob)

            Dim lnkMessages As HyperLink = DirectCast(e.Row.FindControl("lnkMessages"), HyperLink)

            If qj.HasMessages Then
                ' Appends the job id to the NavigateUrl set in markup, followed by the definition
                ' id.
                lnkMessages.NavigateUrl += qj.JobId.ToString() + "&JobDefinitionId=" + Encoder.HtmlAttributeEncode(Request.QueryString("JobDefinitionId"))

            Else
                lnkMessages.Visible = False
            End If

        End If
    End Sub

    Private Sub BindDetails()
        Dim jd As JobDefinition = JobController.GetJobDefinition(New Guid(Request.QueryString("JobDefinitionId")))

        txtName.Text = jd.Name

        litDateCreated.Text = HttpUtility.HtmlEncode(UserSettings.FormatLocalDate(jd.DateCreatedUtc, "", False))
        litDateModified.Text = HttpUtility.HtmlEncode(UserSettings.FormatLocalDate(jd.DateModifiedUtc, "", False))
        ' Date.MinValue marks a definition with no next run, which is shown as unscheduled text
        ' rather than as a date.
        If jd.NextRunDateUtc = Date.MinValue Then
            litNextRunDate.Text = Strings.Unscheduled
        Else
            litNextRunDate.Text = HttpUtility.HtmlEncode(UserSettings.FormatLocalDate(jd.NextRunDateUtc, "", False))
        End If

        litOwner.Text = GetUserName(jd.OwnerGuid)

        chkEnabled.Checked = jd.IsEnabled

    End Sub
    ''' <summary>
    ''' A missing user yields the UnknownUser text; otherwise the username is HTML-encoded because
    ''' it is placed in a literal.
    ''' </summary>
    Public Function GetUserName(ByVal userGuid As Guid) As String
        Dim u As User = UserController.GetUser(userGuid)
        If u Is Nothing Then
            Return Strings.UnknownUser
        Else
            Return Encoder.HtmlEncode(u.Username)
        End If
    End Function

    ''' <summary>
    ''' Uses the "msg" class for information or "warningmsg" when warning is True; InnerText keeps
    ''' the message from being read as markup.
    ''' </summary>
    Private Sub DisplayMessage(ByVal message As String, ByVal warning As Boolean)
        msg.Visible = True
        If Not warning Then
            msg.Attributes.Item("class") = "msg"
        Else
            msg.Attributes.Item("class") = "warningmsg"
        End If
        msg.InnerText = message
    End Sub
End Class

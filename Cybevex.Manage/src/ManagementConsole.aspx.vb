' Shows a paged, filterable list of queued jobs for the current business unit and lets the user
' pause, resume or cancel every job or only the checked ones. The filter choices (date range,
' status, scheduled flag) and the grid page index are kept in session keys starting with "MC".
' They are written on search and at prerender, then read back on the first request, so returning
' to the page restores the last view. Page_Load passes the business unit and the UTC date range to
' odsQueue's select parameters. Each queue action goes through JobController and records an audit
' event.
Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Manage.Resources
Imports Cybevex.Model
Imports System.Web.UI.WebControls
Imports System.Web.UI

Public Class ManagementConsole
    Inherits BasePage

    ''' <summary>
    ''' Init runs before posted data is loaded, so on a postback the posted dates replace these
    ''' defaults of today.
    ''' </summary>
    Protected Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        dteFrom.Value = UserSettings.GetToday()
        dteTo.Value = UserSettings.GetToday()

        ' "0" and "-1" are filter values that are not JobStatus members. The other entries use the
        ' enum value as a string, and a status saved in session is matched against these values.
        ' Paused and Cancelled are not offered as filters.
        lstStatus.Items.Add(New ListItem(Strings.All, "0"))
        lstStatus.Items.Add(New ListItem(Strings.AllExceptPreview, "-1"))
        lstStatus.Items.Add(New ListItem(Strings.Queued, CType(JobStatus.Queued, String)))
        lstStatus.Items.Add(New ListItem(Strings.Started, CType(JobStatus.Started, String)))
        lstStatus.Items.Add(New ListItem(Strings.Failed, CType(JobStatus.Failed, String)))
        lstStatus.Items.Add(New ListItem(Strings.Completed, CType(JobStatus.Completed, String)))
        lstStatus.Items.Add(New ListItem(Strings.Previewed, CType(JobStatus.Previewed, String)))
        lstStatus.Items.Add(New ListItem(Strings.WorkflowStep, CType(JobStatus.WorkflowStep, String)))
        lstStatus.Items.Add(New ListItem(Strings.RunActionButton, CType(JobStatus.RunActionButton, String)))
        lstStatus.Items.Add(New ListItem(Strings.RunActionButtonFail, CType(JobStatus.RunActionButtonFail, String)))
    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The Console permission is checked before any query parameter is set.
        CType(Master, Manage.ManageMaster).ConfirmAccess(Model.Permissions.Console)
        CType(Master, ManageMaster).SetPageContext(PageContexts.ManagementConsole, "")

        ' Only columns 1 to 5 get localized headers; column 0 keeps its header from the markup.
        grdQueue.Columns(1).HeaderText = Strings.User
        grdQueue.Columns(2).HeaderText = Strings.Project
        grdQueue.Columns(3).HeaderText = Strings.StartDate
        grdQueue.Columns(4).HeaderText = Strings.Status
        grdQueue.Columns(5).HeaderText = Strings.Messages

        ' Pressing Enter in the form triggers a search.
        Form.DefaultButton = btnSearch.UniqueID

        If Not Page.IsPostBack Then
            ' Index 1 is "all except preview", the default filter. A saved status replaces it only
            ' if that value is still in the list.
            lstStatus.SelectedIndex = 1

            If Session("MCFrom") IsNot Nothing Then
                dteFrom.Value = CType(Session("MCFrom"), DateTime)
            End If
            If Session("MCTo") IsNot Nothing Then
                dteTo.Value = CType(Session("MCTo"), DateTime)
            End If
            ' A missing session entry compares equal to the empty string here, so it is skipped
            ' just like a blank one.
            If (Session("MCStatus") <> "") Then
                If lstStatus.Items.FindByValue(CType(Session("MCStatus"), String)) IsNot Nothing Then
                    lstStatus.SelectedValue = CType(Session("MCStatus"), String)
                End If
            End If
            ' btnSearch_Click stores a Boolean, and its string form "True" or "False" parses back.
            ' Anything unparseable leaves the box unchecked.
            If (Session("MCScheduled") IsNot Nothing) Then
                Dim includeScheduled As Boolean = False
                Boolean.TryParse(CType(Session("MCScheduled"), String), includeScheduled)
                chkIncludeScheduled.Checked = includeScheduled
            End If
            If (Session("MCPage") IsNot Nothing) Then
                ' Restores the page index saved by Page_PreRender.
                grdQueue.PageIndex = CType(Session("MCPage"), Integer)
            End If
        End If

        ' These are set on every request, after the dates hold their posted or restored values, so
        ' the data source always queries the current range converted to UTC.
        odsQueue.SelectParameters("BusinessUnitGuid").DefaultValue = UserSettings.BusinessUnit.ToString()
        odsQueue.SelectParameters("StartDate").DefaultValue = UserSettings.ToUniversalTime(dteFrom.Value).ToString()
        odsQueue.SelectParameters("FinishDate").DefaultValue = UserSettings.ToUniversalTime(dteTo.Value).ToString()

        ' Every load registers script that resets the client variable selectedState to 0.
        ClearSelected()
    End Sub

    ''' <summary>
    ''' For data rows, the job id is added to the end of whatever URL lnkMessages already has. Jobs
    ''' without messages get no visible link.
    ''' </summary>
    Protected Sub grdQueue_RowDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles grdQueue.RowDataBound
        If e.Row.RowType = DataControlRowType.DataRow Then
            Dim job As QueuedJob = CType(e.Row.DataItem, QueuedJob)

            Dim hyper As HyperLink = DirectCast(e.Row.FindControl("lnkMessages"), HyperLink)
            If job.HasMessages Then
                hyper.NavigateUrl &= job.JobId.ToString()
            Else
                hyper.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Page.IsValid includes valCompareDates, so an invalid range hides the grid. A valid search
    ''' saves the filters for later visits; the page index is saved separately at prerender.
    ''' </summary>
    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSearch.Click
        If Page.IsValid Then
            grdQueue.Visible = True

            Session("MCFrom") = dteFrom.Value
            Session("MCTo") = dteTo.Value
            Session("MCStatus") = lstStatus.SelectedValue

            'session variable used by odsQueue in Management Console aspx markup 
            Session("MCScheduled") = chkIncludeScheduled.Checked
        Else
            grdQueue.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The bulk actions call SetQueueStatus with no job id. Pause sets Paused, Cancel sets
    ''' Cancelled, and Resume sets Queued.
    ''' </summary>
    Protected Sub btnPauseAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPauseAll.Click
        If Page.IsValid Then
            grdQueue.Visible = True

            JobController.SetQueueStatus(JobStatus.Paused)

            'Log the pause all action
            AuditLogger.LogEvent("Pause All Running Projects", "")
        Else
            grdQueue.Visible = False
        End If
    End Sub

    Protected Sub btnCancelAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancelAll.Click
        If Page.IsValid Then
            grdQueue.Visible = True
            JobController.SetQueueStatus(JobStatus.Cancelled)

            'Log the cancel all action
            AuditLogger.LogEvent("Cancel All Running Projects", "")
        Else
            grdQueue.Visible = False
        End If
    End Sub

    Protected Sub btnResumeAll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnResumeAll.Click
        If Page.IsValid Then
            grdQueue.Visible = True
            JobController.SetQueueStatus(JobStatus.Queued)

            'Log the resume all action
            AuditLogger.LogEvent("Resume All Running Projects", "")
        Else
            grdQueue.Visible = False
        End If
    End Sub

    Protected Sub btnPause_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPause.Click
        Dim guidString As String = ""
        ' The checked chkSelect boxes post as one comma-joined string of job GUIDs. Each piece is
        ' parsed as a Guid.
        Dim selectedGUIDs As String() = Me.Request.Form("chkSelect").Split(CChar(","))
        Dim newStatus As JobStatus

        ' The first selected job alone decides the toggle for all of them. For example, if job A
        ' is Paused and job B is Started and both are checked, both are set to Queued.
        Dim job As QueuedJob = JobController.GetQueuedJob(New Guid(selectedGUIDs(0)))
        If job.Status = JobStatus.Paused Then
            'If first check box checked indicates paused, then it is being unchecked
            newStatus = JobStatus.Queued
        Else
            newStatus = JobStatus.Paused
        End If

        ' Each selected job gets the same new status, and its GUID is added to the audit text.
        For Each jobGuid In selectedGUIDs
            JobController.SetQueueStatus(newStatus, New Guid(jobGuid))
            guidString &= jobGuid & ", "
        Next

        'Log the pause selected action
        If Not String.IsNullOrEmpty(guidString) Then
            ' The text builds up as "g1, g2, ", and the last two characters are cut to give "g1,
            ' g2".
            AuditLogger.LogEvent("Pause selected Project(s)", "Job Guid(s): " &
                                 guidString.Substring(0, Len(guidString) - 2))
        End If
    End Sub

    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Dim guidString As String = ""
        ' Same comma-joined selection as btnPause_Click, but every selected job is simply set to
        ' Cancelled.
        Dim selectedGUIDs As String() = Me.Request.Form("chkSelect").Split(CChar(","))

        For Each jobGuid In selectedGUIDs
            JobController.SetQueueStatus(JobStatus.Cancelled, New Guid(jobGuid))
            guidString &= jobGuid & ", "
        Next

        'Log the cancel selected action
        If Not String.IsNullOrEmpty(guidString) Then
            AuditLogger.LogEvent("Cancel selected Project(s)", "Job Guid(s): " &
                                 guidString.Substring(0, Len(guidString) - 2))
        End If
    End Sub

    Private Sub ClearSelected()
        ScriptManager.RegisterStartupScript(Me, Me.GetType(), "Clear", "selectedState = 0;", True)
    End Sub

    Protected Sub btnDefinitions_Click(sender As Object, e As EventArgs) Handles btnDefinitions.Click
        ' Leaves the console for the definitions page.
        Response.Redirect("Definitions.aspx")
    End Sub

    ''' <summary>
    ''' The checks run in order: both dates malformed gives the combined message; then each date
    ''' alone; then a valid start with an empty finish passes without comparing. Only after all of
    ''' these are the dates compared.
    ''' </summary>
    Protected Sub valCompareDates_ServerValidate(source As Object, args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles valCompareDates.ServerValidate

        'Cover the situations when only one of TextBox is empty. In this situation, don't need to check the .CompareTo condition
        'Ex: only TextBox2 is empty
        'When do 2 direction - date when validating , in Javascript , the JS's DateTime of IE 7 will return 1/1/1999 ,
        'and that alway's large than any date at TextBox1 in different year
        'For IE 8 , if the TextBox2 is empty,then it alway's large than TextBox1
        If dteFrom.TextBoxValueIsEmpty = False AndAlso dteFrom.IsValidDate = False AndAlso _
                dteTo.TextBoxValueIsEmpty = False AndAlso dteTo.IsValidDate = False Then
            args.IsValid = False
            valCompareDates.ErrorMessage = Strings.InvalidStartFinishDate
            Exit Sub
        End If

        If dteFrom.TextBoxValueIsEmpty = False AndAlso dteFrom.IsValidDate = False Then
            args.IsValid = False
            valCompareDates.ErrorMessage = Strings.InvalidStartDate
            Exit Sub
        End If

        If dteTo.TextBoxValueIsEmpty = False AndAlso dteTo.IsValidDate = False Then
            args.IsValid = False
            valCompareDates.ErrorMessage = Strings.InvalidFinishDate
            Exit Sub
        End If

        If (dteFrom.TextBoxValueIsEmpty = False And dteFrom.IsValidDate = True) And dteTo.TextBoxValueIsEmpty = True Then
            args.IsValid = True
            Exit Sub
        End If

        ' CompareTo gives -1 only when the finish is earlier, so equal dates pass. A start one day
        ' after the finish gives -1, and the validation fails.
        args.IsValid = Not (dteTo.Value.CompareTo(dteFrom.Value) = -1)
        If Not args.IsValid Then
            valCompareDates.ErrorMessage = Strings.StartDateMustBeBeforeOrEqualToEndDate
        End If

    End Sub

    ''' <summary>
    ''' Turns a status into localized text. Values with no case fall back to the enum member name.
    ''' </summary>
    Public Function GetStatusString(ByVal status As JobStatus) As String
        Select Case status
            Case JobStatus.Cancelled
                Return Strings.Cancelled
            Case JobStatus.Completed
                Return Strings.Completed
            Case JobStatus.Failed
                Return Strings.Failed
            Case JobStatus.Paused
                Return Strings.Paused
            Case JobStatus.Queued
                Return Strings.Queued
            Case JobStatus.Started
                Return Strings.Started
            Case JobStatus.Previewed
                Return Strings.Previewed
            Case JobStatus.WorkflowStep
                Return Strings.WorkflowStep
            Case JobStatus.RunActionButton
                Return Strings.RunActionButton
            Case JobStatus.RunActionButtonFail
                Return Strings.RunActionButtonFail
            Case Else
                Return [System].[Enum].GetName(GetType(JobStatus), status)
        End Select
    End Function

    ''' <summary>
    ''' General.DisplayName resolves the name shown. An empty result is shown as the Deleted text.
    ''' Scheduled jobs get the localized Scheduled label in parentheses after the name.
    ''' </summary>
    Public Function GetUserName(userGuid As Guid, name As String, scheduled As Boolean) As String
        name = General.DisplayName(userGuid, name)

        If String.IsNullOrEmpty(name) Then
            Return Strings.Deleted
        Else
            Return name & If(scheduled, " (" & Strings.Scheduled & ")", String.Empty)
        End If
    End Function

    ''' <summary>
    ''' PreRender runs after postback events, including grid paging, so the saved index is the page
    ''' actually rendered. Page_Load restores it on the next first request.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles Me.PreRender
        Session("MCPage") = grdQueue.PageIndex
    End Sub

End Class

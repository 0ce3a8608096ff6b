Imports System.Linq
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.Model
Imports System.Web
Imports System.Web.UI.WebControls
Imports Microsoft.Extensions.Configuration
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports Microsoft.Practices.ServiceLocation
Imports System.Collections.Generic

Public Class ScheduleProject
    Inherits BasePage


    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        CType(Master, ManageMaster).SetPageContext(PageContexts.ScheduleProject, "")
        msg.Visible = False
        valName.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.Name)
        valFolder.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.Folder)
        valDataSource.ErrorMessage = String.Format(Resources.Strings.RequiredField, Resources.Strings.DataSource)
        valDeleteAfterWait.ErrorMessage = Resources.Strings.NumericType
        Dim configuration As IConfiguration = ServiceLocator.Current.GetInstance(Of IConfigurationRoot)()
        ' The comparison ignores case, so "true" or "TRUE" also enable watch folders; any other
        ' value or a missing setting leaves trFolderCheck as the markup defines it.
        If String.Equals(configuration("AppSettings:EnableWatchFolders"), "True", StringComparison.OrdinalIgnoreCase) Then
            trFolderCheck.Visible = True
        End If
        ' Binding only on the first request keeps values the user has entered, held in view state,
        ' from being overwritten by postbacks such as checkbox or file type changes.
        If Not Page.IsPostBack Then
            BindFileType()
            If Request.QueryString("JobId") <> "" Then
                BindJobDefinition()
            End If
        End If
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As System.EventArgs) Handles btnSave.Click
        If Page.IsValid Then
            Dim isEdit As Boolean = False
            Dim jobDef As JobDefinition
            'Tries to edit an existing jobDef
            If Request.QueryString("JobId") <> "" Then
                isEdit = True
                ' Editing loads the stored job named by the JobId query value and keeps its
                ' identity, creation time and enabled flag, changing only the modified time here.
                jobDef = JobController.GetJobDefinition(New Guid(Request.QueryString("JobId")))
                jobDef.DateModifiedUtc = DateTime.UtcNow
            Else
                jobDef = New JobDefinition()
                jobDef.JobDefinitionId = Guid.NewGuid
                jobDef.DateCreatedUtc = DateTime.UtcNow
                ' Reusing DateCreatedUtc makes both timestamps identical for a new job rather than
                ' two separate clock reads.
                jobDef.DateModifiedUtc = jobDef.DateCreatedUtc
                ' A new job needs the project group Guid in the "id" query value; a missing or
                ' malformed value makes the Guid constructor throw.
                jobDef.DefinitionXml = AnswerFileController.GetBlankAnswerFile(UserSettings.UserGuid, New Guid(Request.QueryString("id")))
                jobDef.IsEnabled = True
            End If

            ' Captured before the name is overwritten so the audit entry can record a rename.
            Dim oldJobName = jobDef.Name
            jobDef.Name = txtName.Text.Trim
            ' The date and time pickers hold the user's local time; for example a date at midnight
            ' plus a 14:30 time span gives 14:30 on that day, which ToUniversalTime then converts
            ' from the user's zone.
            jobDef.NextRunDateUtc = UserSettings.ToUniversalTime(dteStartDate.Value.Add(dteStartTime.Value))
            jobDef.OwnerGuid = UserSettings.UserGuid

            ' An empty box stores 0, which BindJobDefinition shows back as an empty box; the
            ' conversion relies on the numeric validator having passed.
            If txtDeleteAfterWait.Text <> "" Then
                jobDef.DeleteAfterDays = CType(txtDeleteAfterWait.Text, Integer)
            Else
                jobDef.DeleteAfterDays = 0
            End If

            ' The data source is kept only for file type "1" (data file); any other case stores
            ' Guid.Empty, which BindJobDefinition reads as the answer file type. The blank first
            ' list item also carries Guid.Empty.
            If chkWatch.Checked Then
                jobDef.WatchFolder = txtFolder.Text
                If (lstFileType.SelectedValue = "1" AndAlso lstDataSource.SelectedIndex > -1) Then
                    jobDef.DataSourceGuid = New Guid(lstDataSource.SelectedValue)
                Else
                    jobDef.DataSourceGuid = Guid.Empty
                End If
            Else
                jobDef.WatchFolder = ""
                jobDef.DataSourceGuid = Guid.Empty
            End If

            'Create or update the job definitions depending on situation
            If isEdit Then
                ' The job is saved before its recurrence pattern, which is keyed by the job's
                ' JobDefinitionId.
                JobController.Update(jobDef)
            Else
                JobController.CreateJob(jobDef)
            End If

            ' Becomes an audit suffix: empty for new jobs or unchanged names, while renaming
            ' "Weekly" to "Monthly" gives " | Old Job Name: Weekly".
            oldJobName = If(String.IsNullOrEmpty(oldJobName) OrElse String.Equals(oldJobName, jobDef.Name), "", " | Old Job Name: " & oldJobName)

            If chkRecurrence.Checked Then
                Dim pattern As RecurrencePattern = RecurPattern.RecurrencePattern
                If isEdit Then

                    ' Allows user to change a once off to recurrence
                    Dim existingPatterns As List(Of RecurrencePattern)
                    existingPatterns = RecurrencePatternController.GetRecurrencePatterns(New Guid(Request.QueryString("JobId")))
                    If existingPatterns.Count > 0 Then
                        ' Reusing the first stored pattern's id makes Update overwrite it, while a
                        ' once off job being given a recurrence gets a new id.
                        pattern.RecurrencePatternId = existingPatterns(0).RecurrencePatternId
                    Else
                        pattern.RecurrencePatternId = Guid.NewGuid
                    End If
                Else
                    pattern.RecurrencePatternId = Guid.NewGuid
                End If
                pattern.JobDefinitionId = jobDef.JobDefinitionId
                pattern.StartDateUtc = jobDef.NextRunDateUtc

                ' Get the user's timezone as this determines local time
                Dim tz As TimeZoneInfo = Nothing
                Dim tzUnix As TimeZoneInfo = Nothing
                ' GetUserTimezone fills both time zones by reference; only the Id of tz is stored
                ' with the pattern.
                UserController.GetUserTimezone(UserSettings.UserGuid, tz, tzUnix)
                pattern.Timezone = tz.Id
                RecurrencePatternController.Update(pattern)

            ElseIf isEdit Then
                ' Unchecking recurrence on an edit deletes the stored patterns, leaving a once off
                ' job; new jobs have none to delete.
                RecurrencePatternController.DeleteByJobId(New Guid(Request.QueryString("JobId")))
            End If
            AuditLogger.LogEvent(If(isEdit, "Edit", "Create") & " Project Schedule Definition", "Project Group Guid: " & Request.QueryString("id") & " | Job Guid: " & jobDef.JobDefinitionId.ToString & " | Job Name: " & jobDef.Name & oldJobName)

            ' Response.Redirect ends the request by default, so the audit entry must be written
            ' before it.
            Response.Redirect("DefinitionDetails.aspx?jobDefinitionId=" & HttpUtility.UrlEncode(jobDef.JobDefinitionId.ToString()))

        End If
    End Sub

    ''' <summary>
    ''' While creating, Back returns to PublishProject with FolderID, ID and type forwarded; while
    ''' editing, it returns to the job's details page.
    ''' </summary>
    Protected Sub btnBack_Click(sender As Object, e As System.EventArgs) Handles btnBack.Click
        If Request.QueryString("JobId") = "" Then
            Response.Redirect("PublishProject.aspx?FolderID=" & HttpUtility.UrlEncode(Request.QueryString("FolderID")) & "&ID=" & HttpUtility.UrlEncode(Request.QueryString("Id")) & "&type=" & HttpUtility.UrlEncode(Request.QueryString("type")))
        Else
            Response.Redirect("DefinitionDetails.aspx?jobDefinitionId=" & HttpUtility.UrlEncode(Request.QueryString("JobId")))
        End If
    End Sub

    Private Sub chkRecurrence_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkRecurrence.CheckedChanged
        trRecurPattern.Visible = chkRecurrence.Checked
    End Sub

    Private Sub valStartDate_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles valStartDate.ServerValidate

        args.IsValid = dteStartDate.Value <> Nothing

    End Sub

    Private Sub valStartTime_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles valStartTime.ServerValidate

        ' A zero-tick time span counts as missing, so 00:00 is rejected as a start time.
        args.IsValid = dteStartTime.Value.Ticks <> 0

    End Sub

    Private Sub valRecurrencePattern_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles valRecurrencePattern.ServerValidate

        ' The pattern control is only checked when recurrence is on.
        If chkRecurrence.Checked Then
            args.IsValid = RecurPattern.RecurrencePattern IsNot Nothing
        Else
            args.IsValid = True
        End If

    End Sub

    Private Sub valEndByBeforeStart_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles valEndByDate.ServerValidate

        ' Invalid only when all three hold. Because "And" does not short-circuit, EndByDate is
        ' read even with recurrence off. Comparing against EndByDate.Date lets an end-by date on
        ' the start day pass.
        If (dteStartDate.Value > RecurPattern.EndByDate.Date And chkRecurrence.Checked And RecurPattern.EndByDateSelected) Then
            args.IsValid = False
        Else
            args.IsValid = True
        End If
    End Sub

    Protected Sub chkWatch_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkWatch.CheckedChanged
        trFolder.Visible = chkWatch.Checked
    End Sub

    Protected Sub lstFileType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstFileType.SelectedIndexChanged
        ' Index 1 is the data file item added by BindFileType; the data source list is rebuilt on
        ' every change.
        trDatasource.Visible = lstFileType.SelectedIndex = 1
        BindDataSource()
    End Sub

    Private Sub BindFileType()
        lstFileType.Items.Clear()
        lstFileType.Items.Add(New ListItem(Resources.Strings.AnswerFile, "0"))
        lstFileType.Items.Add(New ListItem(Resources.Strings.DataFile, "1"))
    End Sub

    ''' <summary>
    ''' Collects the data services used by questions in every project definition of the "id" group.
    ''' The dictionary makes each service appear once, and Guid.Empty or services not found are
    ''' skipped. A failure inside one document, such as a malformed Guid, stops that document's
    ''' remaining questions but the loop moves on to the next document.
    ''' </summary>
    Private Sub BindDataSource()
        Dim dss As New Dictionary(Of System.Guid, DataService)()
        lstDataSource.Items.Clear()
        ' The blank first entry has value Guid.Empty, matching what btnSave_Click stores when no
        ' data source applies.
        lstDataSource.Items.Add(New ListItem("", Guid.Empty.ToString()))

        Dim proj = ProjectController.GetProjectDefinitionsByGroup(New Guid(Request.QueryString("id")), UserSettings.TenantKey, Date.MaxValue)

        For Each itm As XDocumentVersion In proj
            Try
                For Each elem As XElement In itm.Document.Root.XPathSelectElements("WizardInfo/BookmarkGroup/Question[@DataServiceGuid != '']")
                    Dim dsGuid = New Guid(elem.Attribute("DataServiceGuid").Value)
                    If dsGuid <> Guid.Empty AndAlso Not dss.ContainsKey(dsGuid) Then
                        Dim ds = DataServiceController.GetDataService(dsGuid, UserSettings.TenantKey)
                        If ds IsNot Nothing Then
                            dss.Add(dsGuid, ds)
                            lstDataSource.Items.Add(New ListItem(ds.Name, dsGuid.ToString()))
                        End If
                    End If
                Next
            Catch ex As Exception

            End Try
        Next

    End Sub

    ''' <summary>
    ''' Fills the form from the stored job. Only the first recurrence pattern is used. The start
    ''' date and time are shown only when a pattern exists; they are converted from UTC to the
    ''' user's zone, and seconds are dropped.
    ''' </summary>
    Private Sub BindJobDefinition()
        Dim isEnabled As Boolean
        Dim recurrences As List(Of RecurrencePattern)
        Dim jobDef As JobDefinition
        jobDef = JobController.GetJobDefinition(New Guid(Request.QueryString("JobId")))
        recurrences = RecurrencePatternController.GetRecurrencePatterns(jobDef.JobDefinitionId)

        txtName.Text = jobDef.Name
        txtDeleteAfterWait.Text = If(jobDef.DeleteAfterDays > 0, jobDef.DeleteAfterDays.ToString, "")

        If recurrences.Count > 0 Then
            Dim localStartTime As DateTime = Cybevex.Common.DateHelper.UtcToTimezone(recurrences(0).StartDateUtc, UserSettings.GetTimezone())
            chkRecurrence.Checked = True
            trRecurPattern.Visible = True
            RecurPattern.RecurrencePattern = recurrences(0)
            dteStartDate.Value = localStartTime.Date
            dteStartTime.Value = New TimeSpan(localStartTime.Hour, localStartTime.Minute, 0)
        End If

        If Not String.IsNullOrEmpty(jobDef.WatchFolder) Then
            ' The folder and data source rows become visible only when the watch folder feature is
            ' enabled, though the stored folder is still loaded.
            isEnabled = trFolderCheck.Visible
            chkWatch.Checked = True
            trFolder.Visible = isEnabled
            txtFolder.Text = jobDef.WatchFolder

            If jobDef.DataSourceGuid <> Guid.Empty Then
                lstFileType.SelectedValue = "1"
                trDatasource.Visible = isEnabled
                ' The list must be rebuilt before SelectedValue is set, so that the stored Guid
                ' exists as an item.
                BindDataSource()
                lstDataSource.SelectedValue = jobDef.DataSourceGuid.ToString
            End If
        End If

    End Sub

End Class

' Launches a questionnaire wizard for the QA action, building a WizardSession from whichever
' source the request identifies. The source is a prepared share, a saved answer file, an existing
' project log, a workflow task state, or a fresh launch. Each branch checks access, may fall back
' to read-only, fills a WizardLoadProperties and sets the resume page. Code after the branches
' replaces the run id when asked, finds or inserts the ProjectLog, sets timeout values and stores
' the session under the log guid before returning it as the partial view's model.
Imports System.Web.Mvc
Imports ActionResult = System.Web.Mvc.ActionResult
Imports System.Web.Security
Imports System.Threading.Tasks
Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Cybevex.Extension
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml
Imports System.Security.Claims
Imports Microsoft.Owin.Security.OpenIdConnect
Imports Microsoft.IdentityModel.Protocol.Extensions
Imports System.Linq

Partial Public Class WizardController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Sources are chosen by precedence: prepared first, then answerFileId or answerFileGuid, then
    ''' logGuid, then workflowId, else a fresh launch. A request carrying several of these takes
    ''' only the first matching branch.
    ''' </summary>
    <DuplicateLoginCheck>
    Async Function QA(id As Guid, answerFileId As Integer?, answerFileGuid As Guid?, logGuid As Guid?, prepared As Boolean?, workflowId As Guid?, runId As Guid?, resetRunId As Boolean?, readMode As Boolean?) As Task(Of ActionResult)
        ' Each data-source provider the project depends on is matched by name against the
        ' registered datasources. The first matching datasource that is unlicensed for the
        ' business unit ends the launch with a message. Provider names that match no registered
        ' datasource are not checked.
        For Each providerName In ProjectController.GetProjectDSProviderDependency(id)
            For Each datasource As KeyValuePair(Of String, Extension.Datasource.DatasourceConnector) In ExtensionService.ExtensionService.GetDatasources()
                If String.Equals(datasource.Key, providerName) Then
                    If Not datasource.Value.IsLicensed(UserSettings.BusinessUnit) Then
                        Trace.TraceWarning("Provider Licence missing - " & datasource.Key)
                        Return ApplicationSettings.HomePageResultScript(Url.Content("~/"), Resources.Strings.DSProviderLicenceMissing)
                    End If
                End If
            Next
        Next

        ' Any branch that returns early or throws leaves wizardSession as Nothing, and the check
        ' after the Try then redirects home.
        Dim wizardSession As WizardSession = Nothing
        ' Only the workflow branch clears this flag, and its value is passed to InsertAsync when a
        ' new ProjectLog is written.
        Dim isAuthenticatedUser = True
        Dim userGuid As Guid = UserSettings.UserGuid
        Dim userId As Integer = UserSettings.UserId
        Dim [readOnly] = False

        Dim userGroupId As Integer = 0
        ' The group id is kept in session state as text. It is converted only when non-empty, so a
        ' missing entry leaves 0.
        If Not String.IsNullOrEmpty(Session("UserGroup")) Then
            userGroupId = Session("UserGroup")
        End If
        ' A missing UserGroupGuid session entry falls back to Guid.Empty.
        Dim userGroup As Guid = If(Session("UserGroupGuid"), Guid.Empty)
        If userGroup <> Guid.Empty Then
            userGroup = CType(Session("UserGroupGuid"), Guid)
        End If

        Try
            ' A prepared launch reads a wizard session already held in session state, keyed by the
            ' logGuid text. A null logGuid throws here, and the general Catch then leaves
            ' wizardSession as Nothing.
            If prepared IsNot Nothing AndAlso prepared.Value Then
                ' Launching a public form and logGuid is the share guid
                If Not CheckHasAccess(id) AndAlso Not CheckHasAccessGuest(id) Then
                    Trace.TraceWarning("Form access check failed, redirect to home")
                    Return ApplicationSettings.HomePageResultScript(Url.Content("~/"))
                End If

                wizardSession = General.GetWizardSession(Session, logGuid.Value.ToString())
            ElseIf answerFileId IsNot Nothing OrElse answerFileGuid IsNot Nothing Then
                ' The integer id is preferred when both answer file identifiers are given.
                Dim answerFile As AnswerFile
                If answerFileId IsNot Nothing Then
                    answerFile = Controller.AnswerFileController.GetAnswerFile(answerFileId.Value, UserSettings.TenantKey)
                Else
                    answerFile = Controller.AnswerFileController.GetAnswerFile(answerFileGuid.Value, UserSettings.TenantKey)
                End If

                ' Access is refused when the file is missing, belongs to another user, or the
                ' project allows neither normal nor guest access. If the file exists and
                ' CheckReadOnly accepts its guid, the launch continues read-only instead.
                If answerFile Is Nothing OrElse answerFile.UserGuid <> userGuid OrElse Not (CheckHasAccess(id) OrElse CheckHasAccessGuest(id)) Then
                    If answerFile IsNot Nothing AndAlso CheckReadOnly(answerFile.AnswerFileGuid) Then
                        [readOnly] = True
                    Else
                        ' Temporary users are logged off instead of being sent home.
                        If UserSettings.IsTemporaryUser Then
                            Trace.TraceWarning("Access denied to answer file for temporary user, redirect to log out")
                            Return ApplicationSettings.LogOffResultScript("")
                        End If

                        Trace.TraceWarning("Access denied to answer file, redirect to home")
                        Return ApplicationSettings.HomePageResultScript(Url.Content("~/"))
                    End If
                End If

                Dim LoadProperties = New WizardLoadProperties With
                    {
                        .UserGroupGuid = userGroup,
                        .UserGuid = userGuid,
                        .UserId = userId,
                        .UserGroupId = userGroupId
                    }
                LoadProperties.AnswerFiles = New List(Of String) From {answerFile.AnswerString}
                LoadProperties.BusinessUnitGuid = UserSettings.BusinessUnit
                LoadProperties.ProjectGroupGuid = id
                LoadProperties.TenantKey = UserSettings.TenantKey
                ' The file's first launch time is passed as PublishedBy. A fresh launch passes
                ' Date.MaxValue instead.
                LoadProperties.PublishedBy = answerFile.FirstLaunchTimeUtc
                LoadProperties.ShowOptional = GlobalOptionsController.GetShowOptional(UserSettings.BusinessUnit, False)
                LoadProperties.ReadOnly = [readOnly]
                LoadProperties.EnableCommentsPurge = GlobalOptionsController.GetEnableCommentsPurge(UserSettings.BusinessUnit, False)
                LoadProperties.HasAnalyticsLicense = LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.Analytics)
                LoadProperties.Troubleshooting = ProjectGroupController.TroubleshootingMode(id, UserSettings.BusinessUnit)
                wizardSession = New WizardSession(LoadProperties)

                ' An in-progress file resumes at the page named by its HeaderInfo/CurrentGroup
                ' element. A finished file keeps its guid, and when editable it sets resetRunId so
                ' a new run id is issued after the Try.
                If answerFile.InProgress Then
                    Dim xmlAnswerFile As New XmlDocument
                    wizardSession.InProgressAnswerFileGuid = answerFile.AnswerFileGuid
                    ' The answer XML is read with the secure reader settings from
                    ' XmlSettingsHelper rather than the default XmlDocument loader.
                    Using xmlReader = System.Xml.XmlReader.Create(New StringReader(answerFile.AnswerString), XmlSettingsHelper.CreateSecureXmlReaderSettings)
                        xmlAnswerFile.Load(xmlReader)
                    End Using

                    Dim CurrentGroup =
                        DirectCast(xmlAnswerFile.SelectSingleNode("/AnswerFile/HeaderInfo/CurrentGroup"), XmlElement)

                    SetCurrentPageFromAnswerFile(wizardSession, CurrentGroup)
                Else
                    wizardSession.AnswerFileGuid = answerFile.AnswerFileGuid
                    If Not [readOnly] Then
                        resetRunId = True
                    End If
                End If
            ElseIf logGuid IsNot Nothing Then
                Dim projectLog As ProjectLog

                ' Guests cannot reopen project logs even when they own one.
                If UserSettings.IsGuest Then
                    Trace.TraceWarning("Guest access denied to project log, redirect to home")
                    Return ApplicationSettings.HomePageResultScript(Url.Content("~/"))
                End If

                Dim actionStateGuid = Guid.Empty
                projectLog = ProjectLogController.GetProjectLog(logGuid.Value, UserSettings.TenantKey)
                ' The rules match the answer-file branch except that guest access does not count.
                ' By the time execution passes this block, projectLog is known to be non-null,
                ' because a null log always leads to the redirect. When the caller owns the log,
                ' readMode downgrades to read-only only if CheckReadOnly agrees.
                If projectLog Is Nothing OrElse projectLog.UserGuid <> userGuid OrElse Not CheckHasAccess(id) Then
                    If projectLog IsNot Nothing AndAlso CheckReadOnly(logGuid.Value) Then
                        [readOnly] = True
                    Else
                        Trace.TraceWarning("Access denied to project log, redirect to home")
                        Return ApplicationSettings.HomePageResultScript(Url.Content("~/"))
                    End If
                ElseIf readMode IsNot Nothing AndAlso readMode.Value Then
                    [readOnly] = CheckReadOnly(logGuid.Value)
                End If

                Dim startTime = projectLog.StartTimeUtc

                ' For a log tied to a workflow state, the state's StateGuid and the owning task
                ' list's creation date replace the defaults. If either lookup finds nothing, First
                ' throws and the error is swallowed. The empty workflow state and the log's own
                ' start time are then kept.
                If projectLog.ActionListStateId <> Guid.Empty Then
                    Dim taskStates As New TaskListStateService
                    Dim taskList As New TaskListService
                    Try
                        Dim ts = taskStates.All.First(Function(a) a.TaskListStateId = projectLog.ActionListStateId)
                        actionStateGuid = ts.StateGuid
                        startTime = taskList.All.First(Function(a) a.TaskListId = ts.TaskListId).DateCreatedUtc
                    Catch
                        ' Ignore
                    End Try
                End If

                Dim taskListStateGuid = projectLog.ActionListStateId
                Dim enableCommentsPurge = GlobalOptionsController.GetEnableCommentsPurge(UserSettings.BusinessUnit, False)

                ' When editable and CompletionState is 2 or 3, the log is relaunched rather than
                ' resumed. The task list state link is cleared, and unless comment purging is
                ' enabled, the last-viewed comment markers are stripped from the answer XML before
                ' loading.
                If Not [readOnly] AndAlso
                    (projectLog.CompletionState = 3 Or projectLog.CompletionState = 2) Then

                    taskListStateGuid = Guid.Empty
                    If Not enableCommentsPurge Then
                        Dim answerFile As XDocument =
                                XDocument.Parse(projectLog.AnswerFile)

                        XmlHelper.RemoveAllCommentsLastViewedInAnswerFile(answerFile)
                        projectLog.AnswerFile = answerFile.ToString()
                    End If
                End If

                Dim LoadProperties = New WizardLoadProperties With
                {
                    .UserGroupGuid = userGroup,
                    .UserGuid = userGuid,
                    .UserId = userId,
                    .UserGroupId = userGroupId
                }
                LoadProperties.AnswerFiles = New List(Of String) From {
                    projectLog.AnswerFile}
                LoadProperties.TaskListStateGuid = taskListStateGuid
                LoadProperties.WorkflowState = actionStateGuid
                LoadProperties.BusinessUnitGuid = UserSettings.BusinessUnit
                LoadProperties.ProjectGroupGuid = id
                LoadProperties.TenantKey = UserSettings.TenantKey
                LoadProperties.PublishedBy = startTime
                LoadProperties.ShowOptional = GlobalOptionsController.GetShowOptional(UserSettings.BusinessUnit, False)
                LoadProperties.ReadOnly = [readOnly]
                LoadProperties.EnableCommentsPurge = enableCommentsPurge
                LoadProperties.HasAnalyticsLicense = LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.Analytics)
                LoadProperties.Troubleshooting = ProjectGroupController.TroubleshootingMode(id, UserSettings.BusinessUnit)
                wizardSession = New WizardSession(LoadProperties)

                ' The same two CompletionState values clear logGuid so that a new ProjectLog is
                ' inserted later, request a new run id, and leave the Try. Page restoration is
                ' skipped, so the session starts at whatever page WizardSession chose.
                If Not [readOnly] Then
                    If projectLog.CompletionState = 3 OrElse projectLog.CompletionState = 2 Then
                        logGuid = Nothing
                        resetRunId = True

                        Exit Try
                    End If
                End If

                ' The resume page is taken from LastPageGuid by position. For pages A, B and C
                ' with LastPageGuid equal to C, j counts 0, 1, 2 and CurrentPageIndex becomes 2.
                ' If no page matches, the index is left as WizardSession set it.
                If projectLog.LastPageGuid <> Guid.Empty Then
                    Dim j = -1
                    For Each page In wizardSession.Pages
                        j += 1
                        If page.PageGuid = projectLog.LastPageGuid Then
                            wizardSession.CurrentPageIndex = j
                            Exit For
                        End If
                    Next
                ElseIf Not String.IsNullOrEmpty(projectLog.AnswerFile) Then
                    Dim xmlProjectLog As New XmlDocument
                    Using xmlReader = System.Xml.XmlReader.Create(New StringReader(projectLog.AnswerFile), XmlSettingsHelper.CreateSecureXmlReaderSettings)
                        xmlProjectLog.Load(xmlReader)
                    End Using

                    Dim CurrentGroup = DirectCast(xmlProjectLog.SelectSingleNode("/AnswerFile/HeaderInfo/CurrentGroup"), XmlElement)

                    SetCurrentPageFromAnswerFile(wizardSession, CurrentGroup)
                End If
            ElseIf workflowId IsNot Nothing Then
                Dim taskList As New TaskListService
                Dim TaskListStateService As New TaskListStateService
                Dim currentTaskList As New TaskList
                Dim currentTaskListState As New Model.TaskListState
                Dim doFail = False
                ' Any lookup failure sets doFail, either a missing task list state or a task list
                ' that First cannot find. In that case currentTaskListState remains the empty
                ' instance created above.
                Try
                    currentTaskListState = TaskListStateService.GetTaskListState(workflowId, UserSettings.TenantKey)

                    currentTaskList = taskList.All.First(Function(a) a.TaskListId = currentTaskListState.TaskListId)
                Catch
                    doFail = True
                End Try

                ' The launch is refused under any of these conditions: a failed lookup, or the
                ' state being locked by someone else. It is also refused when the Workflow module
                ' is unlicensed, or the state is assigned to another user or to a group the user
                ' is not in. A completed or aborted state is refused as well.
                If doFail OrElse
                    ((currentTaskListState.LockedByUserGuid <> Guid.Empty AndAlso
                    currentTaskListState.LockedByUserGuid <> userGuid) OrElse
                    Not LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.Workflow) OrElse
                    (currentTaskListState.AssignedType = TaskListStateAssignedType.User AndAlso
                    currentTaskListState.AssignedGuid <> userGuid) OrElse
                    currentTaskListState.IsComplete OrElse currentTaskListState.IsAborted OrElse
                    (currentTaskListState.AssignedType = TaskListStateAssignedType.Group AndAlso
                    Not UserMemberOfGroup(userGuid, currentTaskListState.AssignedGuid))) Then

                    ' Read-only fallback needs a successful lookup, the Workflow licence and
                    ' CheckReadOnly on the workflow id.
                    If Not doFail AndAlso LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.Workflow) AndAlso CheckReadOnly(workflowId.Value) Then
                        [readOnly] = True
                    Else
                        If UserSettings.IsTemporaryUser Then
                            Trace.TraceWarning("Access denied to workflow for temporary user, redirect to log out")
                            Return ApplicationSettings.LogOffResultScript(Resources.Strings.WorkflowErrorMessage)
                        End If

                        Trace.TraceWarning("Access denied to workflow, redirect to home")
                        Return ApplicationSettings.HomePageResultScript(Url.Content("~/"), Resources.Strings.WorkflowErrorMessage)
                    End If
                ElseIf readMode IsNot Nothing AndAlso readMode.Value Then
                    [readOnly] = CheckReadOnly(workflowId.Value)
                End If

                ' An editable launch claims the state by writing the current user into
                ' LockedByUserGuid and saving it, unless the user already holds the lock.
                If Not [readOnly] AndAlso currentTaskListState.LockedByUserGuid <> userGuid Then
                    currentTaskListState.LockedByUserGuid = userGuid
                    TaskListStateService.Update(currentTaskListState, UserSettings.TenantKey)
                End If

                ' Every state of the task list contributes its answer XML, in the order
                ' GetTaskStateList returns them. Empty entries are included.
                Dim states = TaskListStateService.GetTaskStateList(currentTaskListState.TaskListId, UserSettings.TenantKey)
                Dim listAllAnswerFiles As New List(Of String)

                For Each ts In states
                    listAllAnswerFiles.Add(ts.AnswerFileXml)
                Next

                Dim laterDateCreated = currentTaskList.DateCreatedUtc

                ' Check to see if the current project is set to match the previous answer/project version information
                If ProjectGroupController.GetProjectGroup(currentTaskList.ProjectGroupGuid, False, Nothing).MatchProjectVersion Then
                    Try
                        ' Get the template from the first answer file in the list as we are not changing the version of the workflow
                        Dim firstLaunchTime = Convert.ToDateTime(XDocument.Parse(listAllAnswerFiles(0)).Root.Element("HeaderInfo").Element("TemplateInfo").Attribute("FirstLaunchTimeUtc").Value)
                        laterDateCreated = firstLaunchTime.ToUniversalTime
                    Catch ex As Exception
                    End Try
                End If

                ' The project group comes from the task list, not from the id parameter, for both
                ' the load and the troubleshooting lookup.
                Dim LoadProperties = New WizardLoadProperties With
                    {
                        .UserGroupGuid = userGroup,
                        .UserGuid = userGuid,
                        .UserId = userId,
                        .UserGroupId = userGroupId,
                        .TaskListStateGuid = workflowId.Value,
                        .WorkflowState = currentTaskListState.StateGuid
                    }
                LoadProperties.AnswerFiles = listAllAnswerFiles
                LoadProperties.BusinessUnitGuid = UserSettings.BusinessUnit
                LoadProperties.ProjectGroupGuid = currentTaskList.ProjectGroupGuid
                LoadProperties.TenantKey = UserSettings.TenantKey
                LoadProperties.PublishedBy = laterDateCreated
                LoadProperties.ShowOptional = GlobalOptionsController.GetShowOptional(UserSettings.BusinessUnit, False)
                LoadProperties.ReadOnly = [readOnly]
                LoadProperties.EnableCommentsPurge = GlobalOptionsController.GetEnableCommentsPurge(UserSettings.BusinessUnit, False)
                LoadProperties.HasAnalyticsLicense = LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.Analytics)
                LoadProperties.Troubleshooting = ProjectGroupController.TroubleshootingMode(currentTaskList.ProjectGroupGuid, UserSettings.BusinessUnit)

                wizardSession = New WizardSession(LoadProperties)

                ' The resume page comes only from the current state's own answer XML. Other
                ' states' files are loaded but do not affect the page.
                For Each ts In states
                    If ts.TaskListStateId = currentTaskListState.TaskListStateId AndAlso Not String.IsNullOrEmpty(ts.AnswerFileXml) Then
                        Dim xmlAnswerFile As New XmlDocument
                        Using xmlReader = System.Xml.XmlReader.Create(New StringReader(ts.AnswerFileXml), XmlSettingsHelper.CreateSecureXmlReaderSettings)
                            xmlAnswerFile.Load(xmlReader)
                        End Using

                        Dim CurrentGroup = DirectCast(xmlAnswerFile.SelectSingleNode("/AnswerFile/HeaderInfo/CurrentGroup"), XmlElement)
                        SetCurrentPageFromAnswerFile(wizardSession, CurrentGroup)
                        Exit For
                    End If
                Next

                isAuthenticatedUser = False
            Else
                ' Same access rule as the prepared launch.
                If Not CheckHasAccess(id) AndAlso Not CheckHasAccessGuest(id) Then
                    Trace.TraceWarning("Form access check failed, redirect to home")
                    Return ApplicationSettings.HomePageResultScript(Url.Content("~/"))
                End If

                ' A fresh launch has no answer files and is never read-only. It uses the same
                ' access rule as the prepared branch.
                Dim LoadProperties = New WizardLoadProperties With
                    {
                        .UserGroupGuid = userGroup,
                        .UserGuid = userGuid,
                        .UserId = userId,
                        .UserGroupId = userGroupId,
                        .BusinessUnitGuid = UserSettings.BusinessUnit,
                        .ProjectGroupGuid = id,
                        .TenantKey = UserSettings.TenantKey,
                        .PublishedBy = Date.MaxValue,
                        .ShowOptional = GlobalOptionsController.GetShowOptional(UserSettings.BusinessUnit, False),
                        .ReadOnly = False,
                        .EnableCommentsPurge = GlobalOptionsController.GetEnableCommentsPurge(UserSettings.BusinessUnit, False),
                        .HasAnalyticsLicense = LicenseController.HasModule(UserSettings.BusinessUnit, CybevexModule.Analytics),
                        .Troubleshooting = ProjectGroupController.TroubleshootingMode(id, UserSettings.BusinessUnit)
                    }

                wizardSession = New WizardSession(LoadProperties)
            End If
        Catch ex As CustomQuestionLaunchException
            Dim message As String = Resources.Strings.CustomQuestionCannotLaunch
            If ex.NoLicense Then
                message = Resources.Strings.CustomQuestionLicenseMissing
            End If
            Trace.TraceError(ex.ToString())

            Return ApplicationSettings.HomePageResultScript(Url.Content("~/"), message)
        Catch ex As FragmentMissingException
            Dim message As String = Resources.Strings.FragmentMissing
            Trace.TraceError(ex.ToString())

            Return ApplicationSettings.HomePageResultScript(Url.Content("~/"), message)
        Catch ex As Exception
            Trace.TraceError(ex.ToString())
        End Try

        If wizardSession Is Nothing Then
            Trace.TraceWarning("Wizard is null - failed to load, redirect to home")
            Return ApplicationSettings.HomePageResultScript(Url.Content("~/"))
        End If

        ' A new run id is issued when a branch asked for a reset or when any runId is passed; the
        ' runId value itself is not used. Both the old and the new id are handed to
        ' AssetStorageController.NewRunID.
        If resetRunId Or runId IsNot Nothing Then
            Dim oldRunId = wizardSession.Variables.RunId
            wizardSession.Variables.RunId = Guid.NewGuid
            AssetStorageController.NewRunID(oldRunId, wizardSession.Variables.RunId)
        End If

        wizardSession.BusinessUnitGuid = UserSettings.BusinessUnit

        ' The analytics code is set only for editable sessions.
        If Not wizardSession.ReadOnly Then
            wizardSession.GoogleAnalyticsCode = GlobalOptionsController.GetGoogleAnalytics(UserSettings.BusinessUnit, True)
        End If

        Dim taskListState = Guid.Empty
        ' The task list state guid is recorded on a new log only when the loaded form has a
        ' workflow.
        If wizardSession.Workflow.WorkflowModel.HasWorkflow Then
            taskListState = wizardSession.Workflow.TaskListStateGuid
        End If
        ' A new ProjectLog is inserted when no logGuid remains or it does not resolve to a stored
        ' log. This also covers a prepared launch whose share guid is not a log guid. Otherwise
        ' the existing log guid is reused.
        If logGuid Is Nothing OrElse ProjectLogController.GetProjectLog(logGuid.Value, UserSettings.TenantKey) Is Nothing Then
            Dim loginTimeUtc? As DateTime
            Dim latitude?, longitude? As Decimal
            ' The cookie coordinates and the login time are given to the helper, whose returned
            ' pair supplies the latitude and longitude that are stored.
            Me.GetLatitudeAndLongitudeFromCookies(latitude, longitude)
            Dim analyticsDeviceLogData = AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(loginTimeUtc, latitude, longitude)
            Dim projectLog As New ProjectLog With {
                    .LogGuid = Guid.NewGuid,
                    .StartTimeUtc = DateTime.UtcNow,
                    .ProjectGroupGuid = wizardSession.ProjectGroupGuid,
                    .UserGuid = userGuid,
                    .ActionListStateId = taskListState,
                    .RunID = wizardSession.Variables.RunId,
                    .LoginTimeUtc = loginTimeUtc,
                    .Latitude = analyticsDeviceLogData.Item1,
                    .Longitude = analyticsDeviceLogData.Item2
                }
            Await ProjectLogController.InsertAsync(projectLog, isAuthenticatedUser)

            wizardSession.ProjectLog = projectLog.LogGuid
        Else
            wizardSession.ProjectLog = logGuid.Value
        End If
        ' Timeout is allowed only when enabled in application settings, for non-guests, and for
        ' identities other than Windows identities.
        wizardSession.AllowTimeout = ApplicationSettings.AllowTimeout AndAlso Not UserSettings.IsGuest AndAlso Not TypeOf User.Identity Is System.Security.Principal.WindowsIdentity
        ' The shorter of the forms-authentication and session timeouts is converted from minutes
        ' to milliseconds. For example, 30 and 20 minutes give 20 × 60000 = 1,200,000.
        wizardSession.TimeoutPeriod = Math.Min(CInt(Math.Round(FormsAuthentication.Timeout.TotalMinutes)), Session.Timeout) * 60000
        ' Without timeout, the period is halved and capped at five minutes. For example, 1,200,000
        ' becomes 600,000 and is then capped to 300,000, while an 8-minute session gives 240,000.
        If Not wizardSession.AllowTimeout Then
            wizardSession.TimeoutPeriod = Math.Min(CInt(wizardSession.TimeoutPeriod / 2), 300000)
        End If

        ' The session is stored under the ProjectLog guid, so this must follow the ProjectLog
        ' assignment above.
        General.SetWizardSession(Session, wizardSession.ProjectLog, wizardSession)

        Return PartialView(wizardSession)
    End Function

End Class

' Starts document generation jobs from a posted answer file XML and lets callers poll them by job
' id. SubmitAsync reads the raw body, pulls the project group, first launch time, task list state
' and workflow state ids out of the XML, and resolves the caller's user record and tenant key.
' Unless the task list state blocks the run, it builds a wizard session, awaits a project log
' insert, then hands the session to a worker. The returned job id is the value CheckStatus and
' CheckJobStatus take, and both delegate to JobController.
Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip

Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Model.Apis

Imports System.Net
Imports System.Net.Http
Imports System.Web.Http
Imports Talrarix.MvcControllers

<TokenAuthorize()>
Public Class GenerateController
    Inherits ApiController

    <HttpGet()>
    Public Function CheckStatus(generateId As Guid) As Boolean
        ' Maps JobController.IsComplete straight to the response; an unknown id gets whatever
        ' IsComplete returns for it.
        If JobController.IsComplete(generateId) Then
            Return True
        Else
            Return False
        End If
    End Function

    <HttpGet()>
    Public Function CheckJobStatus(generateId As Guid) As Model.JobStatus
        Return JobController.GetJobStatus(generateId)
    End Function

    <HttpPostOrRedirect()>
    Public Async Function SubmitAsync(generateId As Guid?) As Threading.Tasks.Task(Of Guid)
        ' The caller's identity comes from the current HttpContext, which TokenAuthorize has
        ' populated. It is used both to load the user record and as the lock owner in the task
        ' list check.
        Dim user = System.Web.HttpContext.Current.User.UserGuid()

        ' A caller may pick its own job id, for example to poll before the response arrives. When
        ' none is passed, a new Guid becomes the job id.
        If generateId Is Nothing Then
            generateId = Guid.NewGuid()
        End If

        ' The body is read as a raw string rather than model-bound. This passes the exact XML text
        ' to the AnswerFileController parsers and to the wizard session.
        Dim xmlString = Request.Content.ReadAsStringAsync.Result

        ' The empty-body check sits outside the Try, so it reaches the client as a 400 with this
        ' message. Inside the Try it would become a bare 500.
        If String.IsNullOrEmpty(xmlString) Then
            Throw New HttpResponseException(New HttpResponseMessage(HttpStatusCode.BadRequest) With {
                                            .Content = New StringContent("Missing answer file xml body")
                                            })
        End If

        ' The log id is created before the Try so the Catch can report it even when parsing fails.
        Dim logGuid = Guid.NewGuid()

        Try
            Dim projectGroupGuid = Controller.AnswerFileController.GetIdFromAnswerFile(xmlString)

            Dim firstLaunchTimeUtc = Controller.AnswerFileController.GetFirstLaunchTimeFromAnswerFile(xmlString)

            Dim taskListStateGuid = Controller.AnswerFileController.GetTaskListStateGuidFromAnswerFile(xmlString)
            Dim workflowStateGuid = Controller.AnswerFileController.GetWorkflowStateGuidFromAnswerFile(xmlString)

            Dim userObj = UserController.GetUser(user)
            ' The tenant key belongs to the user's business unit. Both the task list state lookup
            ' and the wizard session need it.
            Dim tenantKey = BusinessUnitController.GetTenantKey(userObj.BusinessUnitGuid)

            Dim taskListStateService As New Data.Service.TaskListStateService()
            Dim taskListState = taskListStateService.GetTaskListState(taskListStateGuid, tenantKey)
            ' A missing task list state does not block the submission, and generation continues
            ' normally.
            If taskListState IsNot Nothing Then
                'Check if taskListState is finished or locked by another user
                If taskListState.IsComplete OrElse
                    (taskListState.AssignedType = Model.TaskListStateAssignedType.Group AndAlso
                    taskListState.LockedByUserGuid <> user AndAlso
                    taskListState.LockedByUserGuid <> Guid.Empty) Then
                    ' A complete task list, or one assigned to a group and locked by a different
                    ' non-empty user, returns the fixed finish workflow id instead of a job
                    ' id. No job is started and no project log is written.
                    Return QAWizard.Design.FinishWorkflowState.FixedId
                End If
            End If

            ' The posted XML is the session's only answer file. ForceWorkflowLoad is set so the
            ' workflow state id from the XML is applied.
            Dim wizardProperties As New QAWizard.WizardLoadProperties With {
                .UserGuid = userObj.UserGuid,
                .UserId = userObj.UserId,
                .AnswerFiles = New List(Of String) From {
                    xmlString
                },
                .BusinessUnitGuid = userObj.BusinessUnitGuid,
                .ProjectGroupGuid = projectGroupGuid,
                .TenantKey = tenantKey,
                .PublishedBy = firstLaunchTimeUtc,
                .TaskListStateGuid = taskListStateGuid,
                .WorkflowState = workflowStateGuid,
                .ForceWorkflowLoad = True,
                .EnableCommentsPurge = GlobalOptionsController.GetEnableCommentsPurge(userObj.BusinessUnitGuid, False)
            }
            Dim sess As New QAWizard.WizardSession(wizardProperties)

            Dim loginTimeUtc As DateTime?
            Dim analyticsDeviceLogData = AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(loginTimeUtc)
            ' The project log is awaited before the worker is created, so the log row keyed by
            ' logGuid exists before the handler receives that id.
            Await ProjectLogController.InsertAsync(New Model.ProjectLog() With {
                                    .UserGuid = user,
                                    .AnswerFile = sess.WizardToString(QAWizard.AnswerFileFormat.Full),
                                    .LogGuid = logGuid,
                                    .StartTimeUtc = DateTime.UtcNow,
                                    .ProjectGroupGuid = sess.ProjectGroupGuid,
                                    .RunID = sess.Variables.RunId,
                                    .LoginTimeUtc = loginTimeUtc,
                                    .Latitude = analyticsDeviceLogData.Item1,
                                    .Longitude = analyticsDeviceLogData.Item2
                                    }, False)

            ' JobGuid is set to the id returned to the caller. That link is what lets the status
            ' endpoints track this run.
            Dim handler As New Worker.Processing With {
                .LogGuid = logGuid,
                .JobGuid = generateId.Value,
                .Wizard = sess,
                .RunProviders = True,
                .ValidateWorkflow = True
            }

            ' RunTaskParallel is not awaited. SubmitAsync returns the job id as soon as the call
            ' returns, and clients then poll the status endpoints.
            handler.RunTaskParallel(analyticsDeviceLogData)
        Catch ex As Exception
            ' Every failure in the Try is logged with the job and log ids. It is then rethrown as
            ' a 500 with no body.
            EventLogController.LogException("SubmitAsync Generation Error: " _
                                        & "GenID: " & generateId.Value.ToString() _
                                        & " LogGuid: " & logGuid.ToString() _
                                        & " ", ex)
            Throw New HttpResponseException(HttpStatusCode.InternalServerError)
        End Try
        Return generateId.Value
    End Function
End Class

' Runs action buttons against an answer file posted as the raw request body, on behalf of the
' authenticated user. The body is read, rejected if empty, then parsed by AnswerFileController
' helpers for the project group, first launch time, task list state and workflow state. Those
' values, the user's business unit and its tenant key build a WizardSession. A Worker.Processing
' instance runs that session in preview mode, and its result is returned.
Imports System.Net.Http
Imports System.Web.Http
Imports Cybevex.Model

<TokenAuthorize()>
Public Class ActionController
    Inherits ApiController

    <HttpPostOrRedirect()>
    Async Function SubmitAsync(fragmentGuid As Guid,
                               objectId As Guid,
                               repeathPath As String,
                               logGuid As Guid,
                               jobGuid As Guid) As Threading.Tasks.Task(Of Model.Api.RunActionButtonResult)

        System.Web.HttpContext.Current.User.UserGuid()

        ' The whole body is the answer file text; `.Result` waits for the read to finish before
        ' going on.
        Dim answerFile = Request.Content.ReadAsStringAsync.Result
        ' A null or empty body ends the request with 400 and a plain-text message, before any user
        ' or answer file lookup.
        If String.IsNullOrEmpty(answerFile) Then
            Throw New HttpResponseException(New Net.Http.HttpResponseMessage(Net.HttpStatusCode.BadRequest) With {.Content = New StringContent("Missing answer file xml body")})
        End If

        ' The user's business unit feeds the tenant key, the session and the troubleshooting
        ' lookup.
        Dim user = Controller.UserController.GetUser(System.Web.HttpContext.Current.User.UserGuid)

        ' Each of these helpers parses the same answer file string separately.
        Dim projectGroupGuid = Controller.AnswerFileController.GetIdFromAnswerFile(answerFile)
        Dim publishedBy = Controller.AnswerFileController.GetFirstLaunchTimeFromAnswerFile(answerFile)
        Dim taskListState = Controller.AnswerFileController.GetTaskListStateGuidFromAnswerFile(answerFile)
        Dim workflowState = Controller.AnswerFileController.GetWorkflowStateGuidFromAnswerFile(answerFile)

        Dim tenantKey = Controller.BusinessUnitController.GetTenantKey(user.BusinessUnitGuid)

        ' `sessionNow` is passed in as Nothing, and its value is not read again in this method.
        Dim sessionNow As Nullable(Of DateTime) = Nothing
        Dim location = Talrarix.MvcControllers.AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(sessionNow)

        ' Only the one posted answer file is loaded, with workflow loading forced and comment
        ' purging turned off on every call.
        Dim session As New QAWizard.WizardSession(New QAWizard.WizardLoadProperties With {
                                                      .UserGuid = user.UserGuid,
                                                      .UserId = user.UserId,
                                                      .AnswerFiles = New List(Of String) From {answerFile},
                                                      .BusinessUnitGuid = user.BusinessUnitGuid,
                                                      .ProjectGroupGuid = projectGroupGuid,
                                                      .TenantKey = tenantKey,
                                                      .PublishedBy = publishedBy,
                                                      .TaskListStateGuid = taskListState,
                                                      .WorkflowState = workflowState,
                                                      .ForceWorkflowLoad = True,
                                                      .EnableCommentsPurge = False,
                                                      .Troubleshooting = Controller.ProjectGroupController.TroubleshootingMode(projectGroupGuid, user.BusinessUnitGuid)})

        ' `logGuid` is both set on the worker and passed to `RunActionsAsync`, and the last
        ' argument is always True.
        Dim runResult As Model.Api.RunActionButtonResult = Await New Worker.Processing With {.JobGuid = jobGuid,
                                                                                             .Wizard = session,
                                                                                             .GenType = GenerationType.Preview,
                                                                                             .Location = location,
                                                                                             .LogGuid = logGuid
                                                                                            }.RunActionsAsync(fragmentGuid, objectId, repeathPath, logGuid, True)

        ' The worker's result is returned unchanged for Web API to serialize.
        Return runResult
    End Function
End Class

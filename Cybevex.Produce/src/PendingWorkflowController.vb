' Serves an anonymous request that advances a pending workflow step without user interaction.
' Index loads the pending record, clears pending entries for its task list state, and checks that
' the state exists and is not complete. It then starts GenerateWorkflow on a background task and
' returns the view at once. GenerateWorkflow acts as the assigned user and rebuilds a wizard
' session from a snapshot of the project group taken at the task list's creation date. It then
' applies the stored answers, picks the next state and runs processing.
Imports System.Threading
Imports System.Web.Mvc
Imports ActionResult = System.Web.Mvc.ActionResult
Imports Talrarix.MvcControllers
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Cybevex.Worker

<ValidateInput(False)>
Public Class PendingWorkflowController
    Inherits System.Web.Mvc.Controller
    ' GET: PendingWorkflow
    <AllowAnonymous()>
    Function Index(id As Guid) As ActionResult
        Dim pendingWorkflow = Cybevex.Controller.PendingWorkflowController.GetPendingWorkflowById(id)
        If pendingWorkflow Is Nothing Then
            ViewBag.Message = Resources.Strings.MsgInvalidPendingWorkflow
            Return View()
        End If
        ' This runs before the state checks, so the pending entries are cleared even when the
        ' request then stops with a message. A repeated request then gets the invalid-workflow
        ' message.
        Cybevex.Controller.PendingWorkflowController.DeleteByActionListStateId(pendingWorkflow.TaskListStateId)

        ' The key comes from the workflow's business unit, not from the caller, because the
        ' request may be anonymous. Every later data call uses it.
        Dim tenantKey = BusinessUnitController.GetTenantKey(pendingWorkflow.BusinessUnitGuid)

        Dim tlsService As TaskListStateService = New TaskListStateService()
        Dim curState As Model.TaskListState = tlsService.GetTaskListState(pendingWorkflow.TaskListStateId, tenantKey)
        If curState Is Nothing Then
            ViewBag.Message = Resources.Strings.MsgInvalidPendingWorkflow
            Return View()
        End If

        If curState.IsComplete Then
            ViewBag.Message = Resources.Strings.WorkflowTaskAlreadyDone
            Return View()
        End If

        Dim comment As String = ""
        If pendingWorkflow.AllowCommenting Then
            ' The comment is read from the query string only when the record allows it. Otherwise
            ' it stays empty, and the workflow comment is left unchanged during processing.
            comment = Request.QueryString("comment")
        End If

        ' Fire-and-forget: the view returns before the step is processed. Exceptions inside the
        ' task never reach this request; they are written to the event log.
        System.Threading.Tasks.Task.Run(Function() GenerateWorkflow(curState, tenantKey, pendingWorkflow, comment)).ContinueWith(
            Sub(t) EventLogController.Log("Quick transition failed: " & t.Exception.ToString(), EventLevel.Errored),
            System.Threading.Tasks.TaskContinuationOptions.OnlyOnFaulted)

        Return View()
    End Function

    Private Async Function GenerateWorkflow(currentState As Model.TaskListState, tenantKey As Byte(), pendingWorkflow As PendingWorkflow, comment As String) As Threading.Tasks.Task
        Dim ts As TaskListService = New TaskListService()
        Dim tls As TaskListStateService = New TaskListStateService()
        ' First throws if no task list matches. Inside the background task, that fault reaches the
        ' event-log continuation in Index.
        Dim wf = ts.All().First(Function(wf1) wf1.TaskListId = currentState.TaskListId)
        ' Replaces the thread principal when nobody is logged in or the logged-in user is not the
        ' assignee. Code after this point then runs as the assignee.
        If Not UserSettings.IsLoggedIn OrElse UserSettings.UserGuid <> currentState.AssignedGuid Then
            'Impersonate the assigned user
            Thread.CurrentPrincipal = New System.Security.Claims.ClaimsPrincipal(Auth.SessionProperties.GetClaimsIdentity(
                        UserController.GuidToId(currentState.AssignedGuid), Nothing, False))
        End If

        Dim afList = tls.GetAnswerFileList(currentState.TaskListId, tenantKey)

        'Create snapshot wizard
        Dim projectGroupCtl As QAWizard.Design.WizardController = New QAWizard.Design.WizardController(pendingWorkflow.BusinessUnitGuid)
        ' The snapshot is built for the task list's creation date, and the session below loads
        ' with PublishedBy set to the same date. For that reason this call must come first.
        projectGroupCtl.CreateFromProjectGroup(wf.ProjectGroupGuid, tenantKey, wf.DateCreatedUtc)
        'Load wizard against the snapshot
        Dim wizardSession As QAWizard.WizardSession = New QAWizard.WizardSession(New WizardLoadProperties() _
                With {.UserGuid = currentState.AssignedGuid,
                .UserId = UserSettings.UserId,
                .AnswerFiles = afList,
                .TaskListStateGuid = currentState.TaskListStateId,
                .WorkflowState = currentState.StateGuid,
                .BusinessUnitGuid = pendingWorkflow.BusinessUnitGuid,
                .ProjectGroupGuid = wf.ProjectGroupGuid,
                .TenantKey = tenantKey,
                .PublishedBy = wf.DateCreatedUtc,
                .EnableCommentsPurge = GlobalOptionsController.GetEnableCommentsPurge(pendingWorkflow.BusinessUnitGuid, False)})
        For Each answer In pendingWorkflow.AnswersToUpdate
            Dim answerSplit = answer.Key.Split("."c)
            ' Keys are split on dots. The first part, minus its first character, names the
            ' question; the second part is the answer reference passed to FindAnswerByRef.
            Dim foundQuestion = wizardSession.FindQuestion(answerSplit(0).Substring(1), Nothing, Nothing)
            ' Only group-logic questions are updated. Unknown question names and other question
            ' types are skipped without any log entry.
            If foundQuestion IsNot Nothing AndAlso foundQuestion.QuestionModel.QuestionTypeID = Design.QuestionType.QuestionTypeEnum.GroupLogic Then
                Dim foundAnswer = AnswerExpressionBuilder.FindAnswerByRef(answerSplit(1), foundQuestion)
                If foundAnswer IsNot Nothing Then
                    Dim value = True
                    ' TryParse always overwrites value. It ends up True only for text that parses
                    ' as true, such as "true". For text like "yes", parsing fails and value
                    ' becomes False.
                    Boolean.TryParse(answer.Value, value)
                    ' With single selection, selecting one answer first clears all the others in
                    ' the question.
                    If value AndAlso TryCast(foundQuestion, GroupLogicQuestion).GroupLogicQuestionModel.SelectionType = Model.SelectionType.Single Then
                        'Reset previous answers
                        For Each prevAnswer As GroupLogicAnswer In foundQuestion.Answers
                            prevAnswer.Selected = False
                        Next
                    End If
                    foundAnswer.Selected = value
                End If
            End If
        Next

        ' A single available next state is taken directly. Otherwise the stored StateId picks the
        ' matching state. With no StateId, or no match, NextSelectedState keeps whatever the
        ' session set.
        If wizardSession.Workflow.AvailableNextStates.Count = 1 Then
            wizardSession.Workflow.NextSelectedState = wizardSession.Workflow.AvailableNextStates(0)
        Else
            'Attempt to determine what step to go into
            If Not pendingWorkflow.StateId = Nothing Then
                For Each nextState In wizardSession.Workflow.AvailableNextStates
                    If nextState.WorkflowStateModel.Id = pendingWorkflow.StateId Then
                        wizardSession.Workflow.NextSelectedState = nextState
                        Exit For
                    End If
                Next
            End If
        End If

        ' When no state was chosen, nothing is processed and only an information entry is logged.
        If wizardSession.Workflow.NextSelectedState Is Nothing Then
            EventLogController.Log(
                    "Unable to determine next state for quick transition. Project: " & wizardSession.WizardModel.Name,
                    EventLevel.Information)
        Else
            If Not String.IsNullOrEmpty(comment) Then
                wizardSession.Workflow.Comment = comment
            End If
            ' Processing is awaited inside this background task with providers enabled and without
            ' serializing the wizard. Each run gets a new job identifier.
            Await New Processing() With {.LogGuid = wizardSession.ProjectLog,
                .JobGuid = Guid.NewGuid,
                .Wizard = wizardSession,
                .RunProviders = True,
                .SerializeWizard = False}.RunTaskImmediate(New ValueTuple(Of Decimal?, Decimal?)(Nothing, Nothing))
        End If
    End Function
End Class

Option Strict On
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity
Imports System.Linq.Expressions
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web
Imports System.Web.Http
Imports System.Web.Mvc
Imports ActionResult = System.Web.Mvc.ActionResult
Imports AntiXssLibrary
Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports Cybevex.Common.Extensions
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.Extension.Services
Imports Cybevex.Generation
Imports Cybevex.Library
Imports Cybevex.Model
Imports Cybevex.Produce.Resources
Imports Cybevex.QAWizard
Imports Cybevex.QAWizard.Design
Imports Cybevex.Upgrade.Packaging
Imports Cybevex.ViewModel.Produce
Imports AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder

Partial Public Class WizardController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Reassignment entry point. The posted email and name go to Save with no in-progress guid, so
    ''' a save without a workflow always creates a new answer file here.
    ''' </summary>
    <HttpPostOrRedirect(), DuplicateLoginCheck(), AdHocLoginCheck()>
    Public Async Function TempUserReassign(<ModelBinder(GetType(WizardBinder))> ByVal wizard As WizardSession, hidSaveDescription As String, hidReassignEmail As String, hidReassignName As String) As Task(Of ActionResult)
        Return Await Save(wizard, hidSaveDescription, Nothing, hidReassignEmail, hidReassignName)
    End Function

    ''' <summary>
    ''' Plain save entry point. The empty reassign values mean only a temporary or guest session
    ''' turns this into a temporary-user save. A non-empty hidSavedInProgress makes a save without a
    ''' workflow update that answer file instead of creating one.
    ''' </summary>
    <HttpPostOrRedirect(), DuplicateLoginCheck(), AdHocLoginCheck()>
    Public Async Function SaveAnswerFile(<ModelBinder(GetType(WizardBinder))> ByVal wizard As WizardSession, hidSaveDescription As String, hidSavedInProgress As Guid?) As Task(Of ActionResult)
        Return Await Save(wizard, hidSaveDescription, hidSavedInProgress, String.Empty, String.Empty)
    End Function


    ''' <summary>
    ''' Shared save path. With a workflow, the answers go into a task-list state, which is created
    ''' on the first save and updated on later ones. Without a workflow, they go into an in-progress
    ''' answer file. Temporary, guest and reassign saves also get an access code and an email. Apart
    ''' from the early return for an invalid state, every path ends in RenderCurrentPage, whose
    ''' trailing flags choose showSavedMessage, showTaskCompletedMessage, showTempUserSaveMessage or
    ''' hasReassigned.
    ''' </summary>
    Private Async Function Save(ByVal wizard As WizardSession, hidSaveDescription As String, hidSavedInProgress As Guid?, hidReassignEmail As String, hidReassignName As String) As Task(Of ActionResult)
        Dim latitude As Decimal? = Nothing
        Dim longitude As Decimal? = Nothing

        ' Coordinates come from the user's cookies, and both stay Nothing when the cookies are
        ' absent.
        GetLatitudeAndLongitudeFromCookies(latitude, longitude)

        ' A non-Nothing result from CheckWizardState ends the save before anything is written.
        Dim invalidState = CheckWizardState(wizard, True)
        If invalidState IsNot Nothing Then Return invalidState

        If wizard.LogPageTransition Then ProjectLogController.InsertInteractionSave(wizard.ProjectLog, wizard.Pages(wizard.CurrentPageIndex).PageModel.Name, DateTime.UtcNow)

        ' userGuid starts as the wizard's own user. For guests and email reassignment it is
        ' replaced by a new temporary user's guid, and it then becomes the task creator and
        ' assignee or the answer file owner.
        Dim userGuid = wizard.UserGuid
        Dim isReassigningTask = False
        Dim tempUserSave = False
        Dim newestEmailAddress As String = String.Empty
        Dim newestName As String = String.Empty
        ' A failed code generation on an earlier save leaves the invalid-access-code text in
        ' AccessCode. Clearing it lets the check below generate a new code on this save.
        If Not String.IsNullOrEmpty(wizard.TemporaryUserSave.AccessCode) AndAlso wizard.TemporaryUserSave.AccessCode.Equals(Strings.ERRORInvalidAccessCode) Then
            wizard.TemporaryUserSave.AccessCode = ""
        End If
        ' Reassignment handling runs for temporary users, for guests, or whenever a reassign email
        ' was posted.
        If UserSettings.IsTemporaryUser OrElse UserSettings.IsGuest OrElse Not String.IsNullOrEmpty(hidReassignEmail) Then
            ' A code is made only when none exists and no task-list state has been created yet, or
            ' on every email reassignment. For example, a guest's second save of the same workflow
            ' task keeps the code from the first save.
            If (String.IsNullOrEmpty(wizard.TemporaryUserSave.AccessCode) AndAlso wizard.Workflow.TaskListStateGuid = Guid.Empty) OrElse Not String.IsNullOrEmpty(hidReassignEmail) Then
                Dim user = AddressController.GetUserAddress(wizard.UserID)
                newestEmailAddress = wizard.WizardModel.TemporaryUserSaveSettings.EmailTo
                ' Email precedence is the posted reassign email, then the user's stored address,
                ' then the configured EmailTo with its answer references evaluated.
                If Not String.IsNullOrEmpty(hidReassignEmail) Then
                    newestEmailAddress = hidReassignEmail
                ElseIf Not String.IsNullOrEmpty(user.EmailAddress) Then
                    newestEmailAddress = user.EmailAddress
                Else
                    newestEmailAddress = AnswerExpressionBuilder.EvaluateValidReferences(newestEmailAddress, wizard, Nothing, String.Empty, False)
                End If
                newestName = wizard.WizardModel.TemporaryUserSaveSettings.RecipientName
                ' The name follows the same precedence: the posted name, then the user's full
                ' name, then the configured RecipientName with its references evaluated.
                If Not String.IsNullOrEmpty(hidReassignName) Then
                    newestName = hidReassignName
                ElseIf Not String.IsNullOrEmpty(user.FullName) Then
                    newestName = user.FullName
                Else
                    newestName = AnswerExpressionBuilder.EvaluateValidReferences(newestName, wizard, Nothing, String.Empty, False)
                End If
                ' Guests and email reassignments get a brand-new temporary user. A signed-in
                ' temporary user keeps wizard.UserGuid, so the code is generated for them.
                If UserSettings.IsGuest OrElse Not String.IsNullOrEmpty(hidReassignEmail) Then
                    'For guest users, create a temporary user
                    Dim tempUser = Cybevex.DataObjects.User.CreateTemporaryUser(newestEmailAddress, newestName, UserSettings.BusinessUnit)
                    AuditLogger.LogEvent("Create Temporary User", "User Guid: " & tempUser.UserGuid.ToString() & " | User Name: " & tempUser.Username & " | Email: " & newestEmailAddress)
                    userGuid = tempUser.UserGuid
                End If

                ' The code is generated for userGuid. The literal error result is swapped for the
                ' localized invalid text, which the clearing step above detects and removes on the
                ' next save.
                wizard.TemporaryUserSave.AccessCode = WorkflowGeneration.GenerateAccessCode(userGuid, wizard)
                If wizard.TemporaryUserSave.AccessCode.Equals("ERROR_BAD_ACCESS_CODE") Then
                    wizard.TemporaryUserSave.AccessCode = Strings.ERRORInvalidAccessCode
                End If
            End If
            ' Both flags are set whenever this block runs, even when no new code was made above.
            tempUserSave = True
            isReassigningTask = True
        End If

        ' This is true only when a reassign email was posted and an access code is present.
        Dim isReassigningTaskToEmail As Boolean = (tempUserSave AndAlso Not String.IsNullOrEmpty(hidReassignEmail) AndAlso Not String.IsNullOrEmpty(wizard.TemporaryUserSave.AccessCode))

        If wizard.Workflow.WorkflowModel.HasWorkflow Then
            Dim tls = New TaskListService()
            Dim tlss As New TaskListStateService()
            Dim pageGuid = wizard.Pages(wizard.CurrentPageIndex).PageGuid
            ' On the first save in a workflow, a task list and its first task-list state are
            ' created.
            If wizard.Workflow.TaskListStateGuid = Guid.Empty Then
                Dim taskList = New TaskList() With {
                        .CreatorGuid = userGuid,
                        .DateCreatedUtc = DateTime.UtcNow,
                        .ProjectGroupGuid = wizard.ProjectGroupGuid
                    }
                tls.Update(taskList)

                Dim nextTaskDueTimeUtc As New Nullable(Of DateTime)
                Dim messageState = wizard.Workflow.CurrentState.WorkflowStateModel

                ' When a question is referenced, the due date comes from the date answer converted
                ' to UTC. Otherwise it is now plus DueAfter working or calendar days. For example,
                ' DueAfter 3 without WorkingDays gives now plus three days. A missing answer, or a
                ' DueType of None, leaves it Nothing.
                If messageState.DueType <> WorkflowStateDueType.None Then
                    If messageState.DueDateQuestionReference <> Guid.Empty Then
                        Dim dateAnswer = wizard.GetWorkflowQuestionReferenceValue(messageState.DueDateQuestionReference, messageState.DueDateAnswerReference, Nothing)

                        If dateAnswer IsNot Nothing Then
                            nextTaskDueTimeUtc = Convert.ToDateTime(dateAnswer).ToUniversalTime()
                        End If
                    Else
                        If messageState.WorkingDays Then
                            nextTaskDueTimeUtc = DateTime.UtcNow.AddWorkingDays(messageState.DueAfter)
                        Else
                            nextTaskDueTimeUtc = (DateTime.UtcNow).AddDays(messageState.DueAfter)
                        End If
                    End If
                End If

                ' For an email reassignment, the state is first assigned to the wizard's own user
                ' and then moved by ReassignWorkflowState below. Otherwise it goes straight to
                ' userGuid, which for a guest is the new temporary user.
                Dim newTask = New Model.TaskListState() With {
                    .TaskListId = taskList.TaskListId,
                    .AssignedGuid = If(isReassigningTaskToEmail, wizard.UserGuid, userGuid),
                    .AssignedByGuid = If(isReassigningTaskToEmail, wizard.UserGuid, userGuid),
                    .AssignedType = CInt(TaskListStateAssignedType.User),
                    .Comment = hidSaveDescription,
                    .DateCreatedUtc = DateTime.UtcNow,
                    .DateUpdatedUtc = DateTime.UtcNow,
                    .PreviousTaskListStateId = Guid.Empty,
                    .StateGuid = wizard.Workflow.CurrentState.Id,
                    .StateName = GetStateNameFormatted(wizard, messageState.Name),
                    .AllowCancellation = messageState.AllowCancellation,
                    .AnswerFileXml = wizard.WizardToString(True, pageGuid, False, True, AnswerFileFormat.Full),
                    .DateDueUtc = nextTaskDueTimeUtc,
                    .RunID = wizard.Variables.RunId
                }

                tlss.Update(newTask, UserSettings.TenantKey)

                ' Storing the new state's id on the wizard makes later saves in this session take
                ' the update branch.
                wizard.Workflow.TaskListStateGuid = newTask.TaskListStateId

                Dim loginTimeUtc As DateTime? = Nothing

                Dim analyticsDeviceLogData = AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(loginTimeUtc, latitude, longitude)

                ' The project log records the minimal answer XML, the current page and the new
                ' task-list state, with the coordinates returned by the analytics helper.
                Await ProjectLogController.UpdateAsync(
                    wizard.ProjectLog,
                    wizard.WizardToXml(AnswerFileFormat.Minimal),
                    wizard.Pages(wizard.CurrentPageIndex).PageGuid,
                    newTask.TaskListStateId,
                    UserSettings.TenantKey,
                    analyticsDeviceLogData.Item1,
                    analyticsDeviceLogData.Item2)

                WorkflowGeneration.CreateEscalations(wizard, newTask, wizard.Workflow.CurrentState, UserSettings.TenantKey, Nothing)
                NotifyStateProvidersOfSave(wizard, Nothing)

                If isReassigningTask Then
                    If isReassigningTaskToEmail Then
                        ' Get the temporary user task list state data
                        Dim temp = tlss.GetTaskListState(newTask.TaskListStateId, UserSettings.TenantKey)
                        ' The state is handed to the temporary user in userGuid and marked as
                        ' assigned by the signed-in user. The guid returned replaces the one
                        ' stored on the wizard.
                        wizard.Workflow.TaskListStateGuid = WorkflowEscalationService.ReassignWorkflowState(userGuid, TaskListStateAssignedType.User, UserSettings.UserGuid, newTask.TaskListStateId, newTask.Comment, UserSettings.TenantKey)
                        ' Using a newly created task causes too many variables to be reset, so just change the assigned values back
                        temp = tlss.GetTaskListState(wizard.Workflow.TaskListStateGuid, UserSettings.TenantKey)
                        ' The reassigned state is reloaded and given the answers, a timestamp 10
                        ' ms past now and any non-empty comment. The assignment email then goes
                        ' out with answer file id 0.
                        temp.AnswerFileXml = wizard.WizardToString(True, pageGuid, False)
                        temp.DateUpdatedUtc = DateTime.UtcNow.AddMilliseconds(10)
                        Dim comment = hidSaveDescription
                        If comment <> "" Then
                            temp.Comment = comment
                        End If
                        tlss.Update(temp, UserSettings.TenantKey)
                        'Send task assignment email
                        SendSaveEmail(wizard, newestEmailAddress, wizard.Workflow.TaskListStateGuid, wizard.Workflow.CurrentState.WorkflowStateModel.Name, 0, comment, newestName)

                        Return RenderCurrentPage(wizard, False, False, True, False, False, False, True)
                    Else
                        ' For a reassignment without an email, the email goes to the recipient
                        ' worked out above, and the page shows the temporary-user save message.
                        SendSaveEmail(wizard, newestEmailAddress, wizard.Workflow.TaskListStateGuid, wizard.Workflow.CurrentState.WorkflowStateModel.Name, 0, hidSaveDescription, newestName)
                        Return RenderCurrentPage(wizard, False, False, True, False, False, True, False)
                    End If
                Else
                    Return RenderCurrentPage(wizard, False, True, True, False, False, False, False)
                End If
            Else
                Dim existingTaskList = tlss.GetTaskListState(wizard.Workflow.TaskListStateGuid, UserSettings.TenantKey)
                ' A completed task is not written again, and the page shows the task-completed
                ' message instead.
                If HasTaskCompleted(existingTaskList, wizard.Workflow.TaskListStateGuid) Then
                    Return RenderCurrentPage(wizard, False, False, True, True, False, False, False)
                End If

                ' The format is Auto, except that it is Full while the task list still holds only
                ' its start-state record. For example, a task saved twice without moving on keeps
                ' Full, and once a second state exists, Auto is used.
                Dim fileFormat As AnswerFileFormat = Cybevex.QAWizard.AnswerFileFormat.Auto
                If existingTaskList.StateGuid = StartWorkflowState.FixedId AndAlso
                    tlss.All().Where(Function(als) als.TaskListId = existingTaskList.TaskListId).Select(Function(als) als).Count() = 1 Then
                    fileFormat = AnswerFileFormat.Full
                End If

                existingTaskList.AnswerFileXml = wizard.WizardToString(True, pageGuid, False, True, fileFormat)
                existingTaskList.DateUpdatedUtc = DateTime.UtcNow
                ' The stored comment is replaced only by a non-empty description, so a save with
                ' an empty description keeps the earlier comment.
                Dim comment = hidSaveDescription
                If comment <> "" Then
                    existingTaskList.Comment = comment
                End If
                tlss.Update(existingTaskList, UserSettings.TenantKey)
                NotifyStateProvidersOfSave(wizard, Nothing)

                If isReassigningTask Then
                    ' Reassignment here needs an access code. Without one, the save ends with the
                    ' saved message.
                    If Not String.IsNullOrEmpty(wizard.TemporaryUserSave.AccessCode) Then
                        If isReassigningTaskToEmail Then
                            ' The state moves from its current assignee to userGuid, and is then
                            ' reloaded and stamped as in the first-save path.
                            wizard.Workflow.TaskListStateGuid = WorkflowEscalationService.ReassignWorkflowState(userGuid, TaskListStateAssignedType.User, existingTaskList.AssignedGuid, existingTaskList.TaskListStateId, existingTaskList.Comment, UserSettings.TenantKey)
                            ' Using a newly created task causes too many variables to be reset, so just change the assigned values back
                            existingTaskList = tlss.GetTaskListState(wizard.Workflow.TaskListStateGuid, UserSettings.TenantKey)
                            existingTaskList.AnswerFileXml = wizard.WizardToString(True, pageGuid, False)
                            existingTaskList.DateUpdatedUtc = DateTime.UtcNow.AddMilliseconds(10)
                            If comment <> "" Then
                                existingTaskList.Comment = comment
                            End If
                            tlss.Update(existingTaskList, UserSettings.TenantKey)
                            'Send task assignment email
                            SendSaveEmail(wizard, newestEmailAddress, wizard.Workflow.TaskListStateGuid, wizard.Workflow.CurrentState.WorkflowStateModel.Name, 0, comment, newestName)

                            Return RenderCurrentPage(wizard, False, False, True, False, False, False, True)
                        Else
                            SendSaveEmail(wizard, newestEmailAddress, wizard.Workflow.TaskListStateGuid, wizard.Workflow.CurrentState.WorkflowStateModel.Name, 0, comment, newestName)
                            Return RenderCurrentPage(wizard, False, False, True, False, False, True, False)
                        End If
                    End If
                End If

                Return RenderCurrentPage(wizard, False, True, True, False, False, False, False)
            End If
        Else
            ' Without a workflow, nothing is stored unless there is a description, an in-progress
            ' answer file to update, or a reassignment. Otherwise the page renders with no saved
            ' message.
            If hidSaveDescription <> "" OrElse (hidSavedInProgress.HasValue AndAlso hidSavedInProgress.Value <> Guid.Empty) OrElse isReassigningTask Then
                Dim pageGuid As Guid = wizard.Pages(wizard.CurrentPageIndex).PageGuid
                Dim answerXml As String = wizard.WizardToString(True, pageGuid, False)
                Dim answerFile As AnswerFile
                Dim loginTimeUtc As DateTime? = Nothing

                Dim analyticsDeviceLogData = AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(loginTimeUtc, latitude, longitude)

                ' An existing in-progress file is loaded without its XML and overwritten.
                ' Otherwise a new one is made with a fresh guid.
                If hidSavedInProgress.HasValue AndAlso hidSavedInProgress.Value <> Guid.Empty Then
                    answerFile = Controller.AnswerFileController.GetAnswerFileNoXml(hidSavedInProgress.Value)
                Else
                    answerFile = New AnswerFile() With {
                        .AnswerFileGuid = Guid.NewGuid(),
                        .FirstLaunchTimeUtc = wizard.FirstLaunchTimeUtc
                    }
                End If

                ' A reassignment with no description uses the wizard's SaveAnswerFileName. An
                ' answer file that already has a description keeps it.
                If isReassigningTask AndAlso String.IsNullOrEmpty(hidSaveDescription) Then
                    hidSaveDescription = wizard.SaveAnswerFileName
                End If
                With answerFile
                    .AnswerString = answerXml
                    If .Description = "" Then
                        .Description = hidSaveDescription
                    End If
                    .RunDateUtc = DateTime.UtcNow
                    .ProjectGroupGuid = wizard.ProjectGroupGuid
                    .InProgress = True
                    .UserGuid = userGuid
                    .RunID = wizard.Variables.RunId
                    .LoginTimeUtc = loginTimeUtc
                    .Latitude = analyticsDeviceLogData.Item1
                    .Longitude = analyticsDeviceLogData.Item2
                End With

                Controller.AnswerFileController.Update(answerFile, UserSettings.TenantKey)

                ' The previous in-progress guid is kept so that an email reassignment can delete
                ' that older file once the email has been sent.
                Dim oldAnswerFileGuid = wizard.InProgressAnswerFileGuid
                wizard.InProgressAnswerFileGuid = answerFile.AnswerFileGuid
                NotifyStateProvidersOfSave(wizard, answerXml)

                If isReassigningTask Then
                    ' The stored record is read again, and its AnswerFileId and Description go
                    ' into the email.
                    answerFile = Controller.AnswerFileController.GetAnswerFileNoXml(answerFile.AnswerFileGuid)

                    If Not String.IsNullOrEmpty(wizard.TemporaryUserSave.AccessCode) Then
                        If Not String.IsNullOrEmpty(newestEmailAddress) Then
                            ' A failed send removes the temporary user made for this save, if one
                            ' was made, and shows FailedToReassignTask instead of a saved message.
                            If SendSaveEmail(wizard, newestEmailAddress, Nothing, String.Empty, answerFile.AnswerFileId, answerFile.Description, newestName) Then
                                If isReassigningTaskToEmail Then
                                    Controller.AnswerFileController.Delete(oldAnswerFileGuid)
                                End If
                            Else
                                If userGuid <> wizard.UserGuid Then UserController.Delete(userGuid)
                                wizard.LastValidationMessage = Strings.FailedToReassignTask
                                Return RenderCurrentPage(wizard, False, False, True, False, False, False, False)
                            End If
                        End If
                        ' A plain temporary-user save shows its own message, while an email
                        ' reassignment shows the reassigned state.
                        If String.IsNullOrEmpty(hidReassignEmail) Then
                            Return RenderCurrentPage(wizard, False, False, True, False, False, True, False)
                        Else
                            Return RenderCurrentPage(wizard, False, False, True, False, False, False, True)
                        End If
                    End If
                End If

                Return RenderCurrentPage(wizard, False, True, True, False, False, False, False)
            Else
                Return RenderCurrentPage(wizard, False, False, True, False, False, False, False)
            End If
        End If
    End Function

End Class

' Controller actions that move a user through a multi-page wizard session: reloading the page,
' stepping backward and forward through pages and repeated page instances, adding, copying and
' removing rows in repeated sections and pages, and submitting the wizard for generation. Each
' posted action first passes the bound session to CheckWizardState and returns that result when it
' is not Nothing. When the business unit has extension states registered, the target page and
' repeat index are announced through NotifiyStateProviderPrePageNav before the page changes; -1
' stands for "past the last page" or "no repeat row". Output is produced by RenderCurrentPage,
' RenderPage or ActivatePage, except generation, which starts a background Processing job and
' redirects the browser to a progress page.
Imports System.Diagnostics
Imports System.Web.Mvc
Imports ActionResult = System.Web.Mvc.ActionResult
Imports System.Web.SessionState
Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Cybevex.QAWizard.Design
Imports Cybevex.Worker
Imports Newtonsoft.Json
Imports Question = Cybevex.QAWizard.Question
Imports DatasourceQuestion = Cybevex.QAWizard.DatasourceQuestion
Imports AnswerExpressionBuilder = Cybevex.QAWizard.AnswerExpressionBuilder
Imports Section = Cybevex.QAWizard.Section

Partial Public Class WizardController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Re-renders the current page, or jumps to a page chosen by the client through hidden form
    ''' fields. On a jump, an answer-file snapshot is logged before rendering.
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Function ReloadPage(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession, liveRefresh As Boolean?) As ActionResult
        ' Any non-Nothing result from the state check ends the action with that result.
        Dim result = CheckWizardState(wizard, False)
        If result IsNot Nothing Then Return result

        ' A Nothing liveRefresh counts as false. When it is true, every datasource question on the
        ' current page drops its cached data, so the coming render fetches it again.
        If liveRefresh.HasValue AndAlso liveRefresh.Value Then
            For Each q As Question In wizard.Pages(wizard.CurrentPageIndex).GetAllChildQuestions()
                If TypeOf q Is DatasourceQuestion Then
                    CType(q, DatasourceQuestion).DataSource.ClearCacheAndExpectChange()
                End If
            Next
        End If

        ' With no hidNextGroup this is a plain reload; a non-empty hidValidate asks the render to
        ' show validation.
        If String.IsNullOrEmpty(Request.Form("hidNextGroup")) Then
            Return RenderCurrentPage(wizard, Not String.IsNullOrEmpty(Request.Form("hidValidate")), False, False, False, False, False, False)
        Else
            Dim nextIndex As Integer = wizard.CurrentPageIndex
            Dim nextRepeatIndex As Integer = 0
            Dim nextGroup As String = Request.Form("hidNextGroup")
            ' A 36-character value is read as a hyphenated GUID and matched against page GUIDs. If
            ' no page matches, nextIndex stays at the current page with repeat row 0. Any other
            ' value is parsed as a numeric page index, paired with hidNextRepeatIndex; CInt throws
            ' on non-numeric text.
            If nextGroup.Length = 36 Then
                Dim pageGuid As Guid = New Guid(nextGroup)

                For i As Integer = 0 To wizard.Pages.Count - 1
                    If wizard.Pages(i).PageGuid = pageGuid Then
                        nextIndex = i
                        Exit For
                    End If
                Next
            Else
                nextIndex = CInt(nextGroup)
                nextRepeatIndex = CInt(Request.Form("hidNextRepeatIndex"))
            End If

            ' A target at or beyond the page count is reported to the state providers as -1, -1.
            If ExtensionService.ExtensionService.GetStates(wizard.BusinessUnitGuid).Count > 0 Then
                If nextIndex < wizard.Pages.Count Then
                    NotifiyStateProviderPrePageNav(wizard, nextIndex, nextRepeatIndex)
                Else
                    NotifiyStateProviderPrePageNav(wizard, -1, -1)
                End If
            End If

            ' A target equal to Pages.Count (past the last page) is clamped only for logging. For
            ' example, with 5 pages, nextIndex 5 logs against page 4. Read-only sessions and
            ' negative indices skip the log.
            Dim pageIndex As Integer = nextIndex
            If pageIndex = wizard.Pages.Count Then pageIndex -= 1
            If pageIndex >= 0 AndAlso Not wizard.ReadOnly Then
                ' Builds a Full-format answer file of the whole session to store with the log
                ' entry.
                Dim answerFile As XDocument = wizard.WizardToXml(False, Guid.Empty, False, False, AnswerFileFormat.Full)

                Dim locLatitude As Decimal? = Nothing
                Dim locLongitude As Decimal? = Nothing
                ' The coordinates are filled by reference from cookies and are passed through even
                ' when they stay Nothing.
                GetLatitudeAndLongitudeFromCookies(locLatitude, locLongitude)
                SaveAnswerFileLog(answerFile, wizard.ProjectLog, wizard.Pages(pageIndex).PageGuid, wizard.Workflow.TaskListStateGuid, UserSettings.TenantKey, locLatitude, locLongitude)
            End If

            ' Renders the unclamped nextIndex, so a past-the-end index reaches RenderPage as is.
            Return RenderPage(nextIndex, nextRepeatIndex, False, wizard.ProjectLog, True, String.Empty, String.Empty, True)
        End If

    End Function

    ''' <summary>
    ''' Builds a project link, fills the configured save-email body and subject, resolves the
    ''' address, and sends the message. It returns False and records an error text when sending
    ''' throws, and True otherwise.
    ''' </summary>
    Private Function SendSaveEmail(wizard As WizardSession, email As String, workflowGuid As Guid, workflowStateName As String, answerFileId As Integer, comment As String, fullName As String) As Boolean
        Dim businessUnitId = BusinessUnitController.GetBusinessUnit(wizard.BusinessUnitGuid).IdentifyBusinessUnit
        Dim link As ProjectLink = New ProjectLink(GlobalOptionsController.GetProduceUrl(wizard.BusinessUnitGuid, False),
                   businessUnitId, wizard.ProjectGroupGuid, wizard.WizardModel.Name, workflowGuid, workflowStateName, answerFileId)

        ' Body and subject go through the same constant substitution, which includes the link,
        ' comment, group name, full name and access code. Both are then passed through reference
        ' evaluation at send time.
        Dim emailMessage As String = AnswerExpressionBuilder.ReplaceConstants(wizard.WizardModel.TemporaryUserSaveSettings.EmailBody, link, comment, wizard.WizardModel.ProjectGroupName, fullName, wizard.TemporaryUserSave.AccessCode, wizard)
        Dim emailSubject As String = AnswerExpressionBuilder.ReplaceConstants(wizard.WizardModel.TemporaryUserSaveSettings.EmailSubject, link, comment, wizard.WizardModel.ProjectGroupName, fullName, wizard.TemporaryUserSave.AccessCode, wizard)

        ' Clears any earlier error so that a successful send leaves no stale message on the save
        ' object.
        wizard.TemporaryUserSave.ErrorMessage = String.Empty
        ' The address setting may hold references to answers, so it is evaluated against the
        ' session to get the actual recipient.
        Dim emailAddress As String = AnswerExpressionBuilder.EvaluateValidReferences(email, wizard, Nothing, Resources.Strings.Save, False)

        Try
            EmailHelper.SendEmail("Temporary User Save In Progress", wizard.UserGuid, AnswerExpressionBuilder.EvaluateValidReferences(emailSubject, wizard, Nothing, Resources.Strings.Save, False), emailAddress, GlobalOptionsController.GetFromEmailAddress(wizard.BusinessUnitGuid, False), GlobalOptionsController.GetSystemName(wizard.BusinessUnitGuid, False), AnswerExpressionBuilder.EvaluateValidReferences(emailMessage, wizard, Nothing, Resources.Strings.Save, False), wizard.BusinessUnitGuid, wizard.ProjectGuid)
        Catch ex As Exception
            ' The failure text names the evaluated address. The exception itself is not kept.
            wizard.TemporaryUserSave.ErrorMessage = "Unable to send email to address: " & emailAddress
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Steps back one repeat row within a repeated page, or else to the previous page. When neither
    ''' applies, Nothing is returned.
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Function PreviousPage(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession) As ActionResult
        Dim result = CheckWizardState(wizard, True)
        If result IsNot Nothing Then Return result

        Dim pageIndex = wizard.CurrentPageIndex
        ' PreviousPage yields -1 when no earlier page is available, which the checks below rely
        ' on.
        Dim newPageIndex As Integer = wizard.PreviousPage(pageIndex)

        Dim pageResult As ActionResult = Nothing

        If ExtensionService.ExtensionService.GetStates(wizard.BusinessUnitGuid).Count > 0 Then
            ' Still inside a repeated page past its first row, the target is the prior row of the
            ' same page. Otherwise a repeated previous page is entered at its last row; for
            ' example, 3 rows gives index 2.
            If pageIndex < wizard.Pages.Count AndAlso wizard.Pages(pageIndex).PageModel.IsRepeated AndAlso wizard.CurrentPageRepeatIndex > 0 Then
                NotifiyStateProviderPrePageNav(wizard, pageIndex, wizard.CurrentPageRepeatIndex - 1)
            ElseIf newPageIndex > -1 Then
                Dim toPage = wizard.Pages(newPageIndex)
                If toPage.PageModel.IsRepeated Then
                    NotifiyStateProviderPrePageNav(wizard, newPageIndex, toPage.Rows.Count - 1)
                Else
                    NotifiyStateProviderPrePageNav(wizard, newPageIndex, -1)
                End If
            End If
        End If

        ' Repeats the notification's row test so that the activated row matches the one announced
        ' to the providers.
        If wizard.Pages.Count > pageIndex AndAlso wizard.Pages(pageIndex).PageModel.IsRepeated AndAlso wizard.CurrentPageRepeatIndex > 0 Then
            pageResult = ActivatePage(wizard, pageIndex, wizard.CurrentPageRepeatIndex - 1, False, True)
        Else
            ' Recomputes the previous page index. With no earlier page, pageResult stays Nothing.
            newPageIndex = wizard.PreviousPage(pageIndex)

            If newPageIndex > -1 Then
                pageResult = ActivatePage(wizard, newPageIndex, False, True)
            End If
        End If

        Return pageResult
    End Function

    ''' <summary>
    ''' Validates the current page first. An invalid page is re-activated at the same row with
    ''' validation flags set. A valid page advances to the next repeat row or the next page.
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Function NextPage(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession) As ActionResult
        Dim result = CheckWizardState(wizard, True)
        If result IsNot Nothing Then Return result

        Dim pageIndex = wizard.CurrentPageIndex
        Dim bIsValid As Boolean = ValidatePage(wizard, True)

        Dim pageResult As ActionResult
        If Not bIsValid Then
            ' These view flags tell the render that this is a validation reload and that focus has
            ' not yet been placed on a control.
            ViewData("ValidationReload") = True
            ViewData("ValidationFocusSet") = False
            If wizard.Pages(pageIndex).PageModel.IsRepeated Then
                pageResult = ActivatePage(wizard, pageIndex, wizard.CurrentPageRepeatIndex, False, False)
            Else
                pageResult = ActivatePage(wizard, pageIndex, False, False)
            End If
        Else
            ' NextPage yields -1 when no later page exists. That value is reported as -1, -1 and
            ' is later turned into Pages.Count.
            Dim newPageIndex As Integer = wizard.NextPage(pageIndex)

            If ExtensionService.ExtensionService.GetStates(wizard.BusinessUnitGuid).Count > 0 Then
                If newPageIndex <> -1 Then
                    ' A repeated page with rows remaining moves to the next row; for example, with
                    ' 3 rows, row 1 goes to row 2. From the last row it leaves the page, and a
                    ' repeated next page starts at row 0.
                    If wizard.Pages(pageIndex).PageModel.IsRepeated AndAlso wizard.CurrentPageRepeatIndex < wizard.Pages(pageIndex).Rows.Count - 1 Then
                        NotifiyStateProviderPrePageNav(wizard, pageIndex, wizard.CurrentPageRepeatIndex + 1)
                    ElseIf wizard.Pages(newPageIndex).PageModel.IsRepeated Then
                        NotifiyStateProviderPrePageNav(wizard, newPageIndex, 0)
                    Else
                        NotifiyStateProviderPrePageNav(wizard, newPageIndex, -1)
                    End If
                Else
                    NotifiyStateProviderPrePageNav(wizard, -1, -1)
                End If
            End If

            If wizard.Pages(pageIndex).PageModel.IsRepeated AndAlso wizard.CurrentPageRepeatIndex < wizard.Pages(pageIndex).Rows.Count - 1 Then
                pageResult = ActivatePage(wizard, pageIndex, wizard.CurrentPageRepeatIndex + 1, False, True)
            Else
                ' Maps "no next page" to one past the last index, so ActivatePage receives the
                ' past-the-end position.
                If newPageIndex = -1 Then newPageIndex = wizard.Pages.Count

                pageResult = ActivatePage(wizard, newPageIndex, False, True)
            End If
        End If

        Return pageResult
    End Function

    ''' <summary>
    ''' Runs only when the post came from the generateAction button. The session is bound by the
    ''' validating binder.
    ''' </summary>
    <HttpPostOrRedirect>
    <ActionName("WizardAction")>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    <OnlyIfPostedFromButton(SubmitButton:="generateAction")>
    Function GenerateProject(<ModelBinder(GetType(ValidatingWizardBinder))> wizard As WizardSession) As ActionResult
        Dim result = CheckWizardState(wizard, True)
        If result IsNot Nothing Then Return result

        Dim Latitude As Decimal? = Nothing
        Dim Longitude As Decimal? = Nothing
        ' A nullable Decimal with no value converts to an empty string, so missing coordinates
        ' reach the job as empty text.
        GetLatitudeAndLongitudeFromCookies(Latitude, Longitude)

        Return GenerateProjectResult(wizard, Latitude.ToString(), Longitude.ToString())
    End Function

    ''' <summary>
    ''' Runs the submission gates in order: per-page validation, workflow state checks, and
    ''' user-entered document names. Then it starts the generation job, deletes the in-progress
    ''' save, and returns a script that redirects to the progress page.
    ''' </summary>
    Private Function GenerateProjectResult(wizard As WizardSession, latitude As String, longitude As String) As ActionResult
        ' The job GUID is created up front so the same value can go both to the job and into the
        ' redirect URL.
        Dim jobGuid As Guid = Guid.NewGuid()

        wizard.ClearValidationMessages()

        If wizard.WizardModel.EnforceValidation Then
            For Each p In wizard.Pages
                If Not p.Validate(True) Then
                    ' Stops at the first page that fails and puts that page's name into the
                    ' [ErrorPage] placeholder.
                    wizard.LastValidationMessage = Replace(wizard.WizardModel.InvalidProjectText, "[ErrorPage]", p.PageModel.Name)
                    Return RenderPage(Nothing, Nothing, False, wizard.ProjectLog, False, latitude, longitude, True)
                End If
            Next
        End If

        If wizard.Workflow.WorkflowModel.HasWorkflow Then
            Dim WorkflowIsUpdated As Boolean = False

            ' AutoSelectNextState sets WorkflowIsUpdated by reference. The flag decides below
            ' whether the comment is reset.
            wizard.Workflow.AutoSelectNextState(wizard, WorkflowIsUpdated)

            Dim currentTaskListState = (New TaskListStateService).GetTaskListState(wizard.Workflow.TaskListStateGuid, UserSettings.TenantKey)
            ' A task already completed elsewhere blocks submission with a message instead of
            ' generating again.
            If HasTaskCompleted(currentTaskListState, wizard.Workflow.TaskListStateGuid) Then
                wizard.LastValidationMessage = Resources.Strings.WorkflowTaskAlreadyDone

                'Redirect to re-assign message page.
                Return RenderPage(Nothing, Nothing, False, wizard.ProjectLog, False, latitude, longitude, True)
            End If

            ' An aborted task sends the user to the home page with an abandonment message.
            If HasTaskAborted(currentTaskListState) Then
                Trace.TraceWarning("Form submission attempted on aborted task, redirect to home")
                Return ApplicationSettings.HomePageResultScript(Url.Content("~/"), Resources.Strings.TaskHasBeenAbandoned)
            End If

            ' If workflow validation fails, the workflow's own message is used when present.
            ' Otherwise the generic invalid text names Finish. The selected next state is cleared,
            ' and the comment is cleared when auto-selection changed the workflow, so the next
            ' attempt starts from a fresh choice.
            If Not wizard.Workflow.IsValid(wizard) Then
                If String.IsNullOrEmpty(wizard.Workflow.LastValidationMessage) Then
                    wizard.LastValidationMessage = Replace(wizard.WizardModel.InvalidProjectText, "[ErrorPage]", Resources.Strings.Finish)
                Else
                    wizard.LastValidationMessage = wizard.Workflow.LastValidationMessage
                End If

                wizard.Workflow.NextSelectedState = Nothing

                If WorkflowIsUpdated Then
                    wizard.Workflow.Comment = Nothing
                End If

                Return RenderPage(Nothing, Nothing, False, wizard.ProjectLog, False, latitude, longitude, True)
            End If
        End If

        ' Any document with an empty user-entered name re-renders the current page with
        ' validation, and nothing is generated.
        Dim names As Dictionary(Of Guid, String) = wizard.DocumentUserEnteredNames

        If names IsNot Nothing Then
            For Each key As Guid In names.Keys
                If String.IsNullOrEmpty(names(key)) Then
                    Return RenderCurrentPage(wizard, True, False, False, False, False, False, False)
                End If
            Next
        End If

        'This ensures that the Business Unit Guid of the user is used rather than the one stored in the wizardsession.
        wizard.BusinessUnitGuid = UserSettings.BusinessUnit

        Dim logDate As Date? = Nothing
        Dim analyticsDeviceLogData = AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(logDate, latitude, longitude)
        ' The wizard is marked for serialization unless session state is kept in process.
        Dim processingJob As Processing = New Processing With {
            .LogGuid = wizard.ProjectLog,
            .JobGuid = jobGuid,
            .Wizard = wizard,
            .RunProviders = True,
            .SerializeWizard = Not (Session.Mode = SessionStateMode.InProc)
        }
        ' The job is started before the in-progress answer file is deleted and before the redirect
        ' is built.
        processingJob.RunTaskParallel(analyticsDeviceLogData)

        If wizard.InProgressAnswerFileGuid <> Guid.Empty Then
            Controller.AnswerFileController.Delete(wizard.InProgressAnswerFileGuid)
        End If

        Dim processInProgress As Boolean = False
        ' The redirect carries workflow=1 when the selected next state is not Finish. It also does
        ' so for Finish inside a parallel section when more than one parallel state is still
        ' active; for example, finishing one of two live branches.
        If wizard.Workflow.WorkflowModel.HasWorkflow AndAlso wizard.Workflow.NextSelectedState IsNot Nothing Then
            If wizard.Workflow.NextSelectedState.Id = FinishWorkflowState.FixedId AndAlso wizard.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid <> Guid.Empty Then
                If (New TaskListStateService).ActiveParallelStates(wizard.Workflow.TaskListStateGuid).Count > 1 Then processInProgress = True
            ElseIf wizard.Workflow.NextSelectedState.Id <> FinishWorkflowState.FixedId Then
                processInProgress = True
            End If
        End If

        If processInProgress Then
            ' The URL is encoded for a JavaScript string because it is placed inside single
            ' quotes. The script clears the client's dirty flag before navigating.
            Return Content("<script type=""text/javascript"">wiz.formIsDirty=false;window.location='" & System.Web.HttpUtility.JavaScriptStringEncode(Url.Content("~/GenerateProgress?workflow=1&JobGuid=" & jobGuid.ToString & "&portal=" & Url.Encode(Request("portal")) & "&portalsave=" & Url.Encode(Request("portalsave")) & "&wizardmode=" & Url.Encode(Request("wizardmode")) & "&groupID=" & wizard.ProjectGroupGuid.ToString() & "&logGuid=" & wizard.ProjectLog.ToString())) & "'</script>")
        Else
            Return Content("<script type=""text/javascript"">wiz.formIsDirty=false;window.location='" & System.Web.HttpUtility.JavaScriptStringEncode(Url.Content("~/GenerateProgress?JobGuid=" & jobGuid.ToString & "&portal=" & Url.Encode(Request("portal")) & "&portalsave=" & Url.Encode(Request("portalsave")) & "&wizardmode=" & Url.Encode(Request("wizardmode")) & "&groupID=" & wizard.ProjectGroupGuid.ToString() & "&logGuid=" & wizard.ProjectLog.ToString())) & "'</script>")
        End If
    End Function

    ''' <summary>
    ''' The task counts as completed when its state record exists and IsComplete is set. With no
    ''' record, it counts as completed only for a non-empty GUID that ProjectLogController reports
    ''' as completed.
    ''' </summary>
    Private Function HasTaskCompleted(taskListState As Model.TaskListState, taskListStateGuid As Guid) As Boolean
        If taskListState IsNot Nothing AndAlso Not taskListState.IsComplete Then Return False
        If taskListState Is Nothing AndAlso (taskListStateGuid = Guid.Empty OrElse Not ProjectLogController.HasTaskCompleted(taskListStateGuid)) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A missing state record counts as not aborted.
    ''' </summary>
    Private Function HasTaskAborted(taskListState As Model.TaskListState) As Boolean
        If taskListState IsNot Nothing AndAlso taskListState.IsAborted Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Finds the section by fragment and object id in the current page's current row. A section
    ''' inside a layout repeat is resolved through the comma-separated repeatPath. A new row is then
    ''' appended at index Rows.Count.
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Function AddSectionRow(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession, fragmentGuid As Guid, objectId As Guid, repeatPath As String) As ActionResult
        Dim result = CheckWizardState(wizard, False)
        If result IsNot Nothing Then Return result

        Dim sec = CType(wizard.Pages(wizard.CurrentPageIndex).Rows(wizard.CurrentPageRepeatIndex).FindChildObjectDeep(fragmentGuid, objectId), Section)
        If sec.LayoutRepeatParent IsNot Nothing Then sec = CType(sec.WizardFragment.GetRepeatPathNode(sec, repeatPath.Split(","c)), Section)

        sec.AddRepeatedInstance(sec.Rows.Count)

        Return RenderCurrentPage(wizard, False, False, False, False, False, False, False)
    End Function

    ''' <summary>
    ''' An empty section gets a new blank row. Otherwise the last row is copied as a new instance.
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Function FillDown(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession, fragmentGuid As Guid, objectId As Guid, repeatPath As String) As ActionResult
        Dim result = CheckWizardState(wizard, False)
        If result IsNot Nothing Then Return result

        Dim sec = CType(wizard.Pages(wizard.CurrentPageIndex).Rows(wizard.CurrentPageRepeatIndex).FindChildObjectDeep(fragmentGuid, objectId), Section)
        If sec.LayoutRepeatParent IsNot Nothing Then sec = CType(sec.WizardFragment.GetRepeatPathNode(sec, repeatPath.Split(","c)), Section)

        If sec.Rows.Count = 0 Then
            sec.AddRepeatedInstance(sec.Rows.Count)
        Else
            sec.CopyRepeatedInstance(sec.Rows.Count - 1)
        End If

        Return RenderCurrentPage(wizard, False, False, False, False, False, False, False)
    End Function

    ''' <summary>
    ''' Selected row indices arrive as a comma-separated list in a form field named after the
    ''' section id plus "_chkSelect".
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Function DeleteSectionRow(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession, fragmentGuid As Guid, objectId As Guid, repeatPath As String) As ActionResult
        Dim result = CheckWizardState(wizard, False)
        If result IsNot Nothing Then Return result

        Dim sec = CType(wizard.Pages(wizard.CurrentPageIndex).Rows(wizard.CurrentPageRepeatIndex).FindChildObjectDeep(fragmentGuid, objectId), Section)
        If sec.LayoutRepeatParent IsNot Nothing Then sec = CType(sec.WizardFragment.GetRepeatPathNode(sec, repeatPath.Split(","c)), Section)

        Dim rows As String = Request.Form(ControlHtmlHelper.IdFor(sec, Nothing) & "_chkSelect")
        If Not String.IsNullOrEmpty(rows) Then
            Dim values() As String = Split(rows, ",")

            ' Works from the end of the list. With ascending values such as "1,3", row 3 is
            ' removed before row 1, so index 1 still points at its original row.
            For i As Integer = values.Count - 1 To 0 Step -1
                sec.RemoveRepeatedInstance(CInt(values(i)))
            Next
        End If

        Return RenderCurrentPage(wizard, False, False, False, False, False, False, False)
    End Function

    ''' <summary>
    ''' Performs only the state check and re-renders the current page.
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Function ExportSection(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession, fragmentGuid As Guid, objectId As Guid, repeatPath As String) As ActionResult
        Dim result = CheckWizardState(wizard, False)
        If result IsNot Nothing Then Return result

        Return RenderCurrentPage(wizard, False, False, False, False, False, False, False)
    End Function

    ''' <summary>
    ''' Validates the current instance, then inserts a new instance directly after it and moves to
    ''' it. For example, row 0 inserts at 1, and the repeat index becomes 1.
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Function AddPage(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession) As ActionResult
        Dim result = CheckWizardState(wizard, False)
        If result IsNot Nothing Then Return result

        Dim pageIndex = wizard.CurrentPageIndex
        If Not ValidatePage(wizard, False) Then
            'Instead of focusing on an individual control, just reload the page
            Return RenderCurrentPage(wizard, True, False, False, False, False, False, False)
        End If

        If ExtensionService.ExtensionService.GetStates(wizard.BusinessUnitGuid).Count > 0 Then
            ' Providers are told about the new row index before the instance exists.
            NotifiyStateProviderPrePageNav(wizard, pageIndex, wizard.CurrentPageRepeatIndex + 1)
        End If

        wizard.Pages(pageIndex).AddRepeatedInstance(wizard.CurrentPageRepeatIndex + 1)
        wizard.CurrentPageRepeatIndex += 1

        If wizard.LogPageTransition Then
            ProjectLogController.InsertInteractionPageFocus(wizard.ProjectLog, wizard.Pages(wizard.CurrentPageIndex).PageModel.Name, Date.UtcNow)
        End If

        Return RenderCurrentPage(wizard, True, False, True, False, False, False, False)
    End Function

    ''' <summary>
    ''' Removes the current repeated instance. When the last row is removed, focus moves to the
    ''' previous row. Otherwise the index stays put and now shows the following row; for example,
    ''' deleting row 0 of 3 stays at 0 and shows the former row 1.
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Function DeletePage(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession) As ActionResult
        Dim result = CheckWizardState(wizard, False)
        If result IsNot Nothing Then Return result

        Dim pageIndex = wizard.CurrentPageIndex
        Dim newRepeatIndex = wizard.CurrentPageRepeatIndex
        If wizard.CurrentPageRepeatIndex = wizard.Pages(pageIndex).Rows.Count - 1 Then newRepeatIndex -= 1

        If ExtensionService.ExtensionService.GetStates(wizard.BusinessUnitGuid).Count > 0 Then
            ' The notification uses the post-removal index and is sent before the row is actually
            ' removed.
            NotifiyStateProviderPrePageNav(wizard, pageIndex, newRepeatIndex)
        End If

        wizard.Pages(pageIndex).RemoveRepeatedInstance(wizard.CurrentPageRepeatIndex)
        wizard.CurrentPageRepeatIndex = newRepeatIndex

        If wizard.LogPageTransition Then
            ProjectLogController.InsertInteractionPageFocus(wizard.ProjectLog, wizard.Pages(wizard.CurrentPageIndex).PageModel.Name, Date.UtcNow)
        End If

        Return RenderCurrentPage(wizard, True, False, True, False, False, False, False)
    End Function

    ''' <summary>
    ''' Validates the current instance, logs page focus, copies the current instance, and moves
    ''' focus to the last row, Rows.Count - 1.
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Function FillDownPage(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession) As ActionResult
        Dim result = CheckWizardState(wizard, False)
        If result IsNot Nothing Then Return result

        Dim pageIndex = wizard.CurrentPageIndex
        If Not ValidatePage(wizard, False) Then
            'Reload invalid page
            Return RenderCurrentPage(wizard, True, False, False, False, False, False, False)
        End If
        If wizard.LogPageTransition Then
            ProjectLogController.InsertInteractionPageFocus(wizard.ProjectLog, wizard.Pages(wizard.CurrentPageIndex).PageModel.Name, Date.UtcNow)
        End If

        wizard.Pages(pageIndex).CopyRepeatedInstance(wizard.CurrentPageRepeatIndex)
        wizard.CurrentPageRepeatIndex = wizard.Pages(pageIndex).Rows.Count - 1

        Return RenderCurrentPage(wizard, True, False, True, False, False, False, False)
    End Function

    ''' <summary>
    ''' Notifies state providers of a save. With a workflow no answer text is passed; without one, a
    ''' Standard-format answer string for the current page is passed.
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Function SaveActionProvider(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession) As ActionResult
        Dim result = CheckWizardState(wizard, True)
        If result IsNot Nothing Then Return result

        ' Exceptions from the notification are caught and discarded, so the current page is
        ' rendered either way.
        Try
            If wizard.Workflow.WorkflowModel.HasWorkflow Then
                NotifyStateProvidersOfSave(wizard, Nothing)
            Else
                NotifyStateProvidersOfSave(wizard, wizard.WizardToString(True, wizard.Pages(wizard.CurrentPageIndex).PageGuid, False, True, AnswerFileFormat.Standard))
            End If
        Catch ex As Exception

        End Try

        Return RenderCurrentPage(wizard, False, False, False, False, False, False, False)
    End Function

    ''' <summary>
    ''' GET action that finds the session from the LogGuid query value. When there is none, it
    ''' returns a script closing the parent's fullscreen modal.
    ''' </summary>
    <HttpGet>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Function ZoomedInInkWindow(id As Guid, fragmentGuid As Guid, repeatPath As String) As System.Web.Mvc.ActionResult

        Dim wizard As WizardSession = General.GetWizardSession(Session, Request.QueryString("LogGuid"))
        If wizard Is Nothing Then
            Return Me.Content("<script type=""text/javascript"">parent.wiz.closeFullscreenModal();</script>")
        End If

        Dim IQ As QAWizard.InkQuestion
        ' Finds the ink question on the current page and resolves it through repeatPath when it
        ' sits inside a layout repeat, then shows it in zoomed-in mode.
        IQ = CType(wizard.Pages(wizard.CurrentPageIndex).FindQuestionDeep(fragmentGuid, id, Nothing), QAWizard.InkQuestion)
        If IQ.LayoutRepeatParent IsNot Nothing Then IQ = CType(IQ.WizardFragment.GetRepeatPathNode(IQ, repeatPath.Split(","c)), QAWizard.InkQuestion)

        Dim model As New InkViewModel(IQ)
        model.ZoomedIn = True
        Return Me.View(model)
    End Function

End Class

' Serves the wizard's question popups and the helpers that move between pages of a wizard held in
' session. Each popup action finds the wizard session from a log identifier and looks up the
' question on the current page. For a question inside a repeat layout, it then follows the
' comma-separated repeat path to the row instance before reading or changing it. The datasource
' popup answers with a script that writes key fields, the selected index and a summary text into
' controls of the parent page, then closes the modal. The private helpers validate and activate
' pages, notify state extensions before navigation and on save, and build the navigation pane
' list, which can end with a finish or transition entry.
Imports System.IO
Imports System.Web
Imports System.Web.Mvc
Imports ActionResult = System.Web.Mvc.ActionResult
Imports System.Xml
Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Cybevex.ViewModel.Core
Imports Microsoft.Security.Application

Partial Public Class WizardController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Shows the comments popup for one question. If the session cannot be found, it returns a
    ''' script that asks the parent window to close the draggable modal, so no error page is
    ''' rendered.
    ''' </summary>
    <HttpGet, DuplicateLoginCheck, AdHocLoginCheck>
    Public Function CommentsPopupWindow(id As Guid, fragmentGuid As Guid, repeatPath As String) As ActionResult
        Dim wizard As WizardSession = GetWizardSession(Session, Request.QueryString("LogGuid"))

        If wizard Is Nothing Then
            Return Content("<script type=""text/javascript"">parent.wiz.closeLargeDraggableModal();</script>")
        End If

        ' FindQuestionDeep searches only the current page, and its result is used without a null
        ' check, so id and fragmentGuid must name a question on that page.
        Dim q = wizard.Pages(wizard.CurrentPageIndex).FindQuestionDeep(fragmentGuid, id, Nothing)

        ' Inside a repeat layout, the found node is the question's template. GetRepeatPathNode
        ' follows repeatPath, for example "0,2", to the instance that owns that row's comments.
        ' repeatPath is only split in this branch, so it may be absent for questions that are not
        ' repeated.
        If q.LayoutRepeatParent IsNot Nothing Then
            q = CType(q.WizardFragment.GetRepeatPathNode(q, repeatPath.Split(","c)), Question)
        End If

        Return View(New QuestionViewModel(Of Question)(q))
    End Function

    ''' <summary>
    ''' Handles the post of the same popup, selected through ActionName. command chooses add, edit
    ''' or delete. The view is re-rendered with the question in every case, including an unknown
    ''' command.
    ''' </summary>
    <HttpPostOrRedirect, ActionName("CommentsPopupWindow"), DuplicateLoginCheck, AdHocLoginCheck>
    Public Function CommentsPopupWindowUpdate(id As Guid, fragmentGuid As Guid, repeatPath As String, command As String) As ActionResult
        Dim wizard As WizardSession = GetWizardSession(Session, Request.QueryString("LogGuid"))

        If wizard Is Nothing Then
            Return Content("<script type=""text/javascript"">parent.wiz.closeLargeDraggableModal();</script>")
        End If

        Dim q = wizard.Pages(wizard.CurrentPageIndex).FindQuestionDeep(fragmentGuid, id, Nothing)

        If q.LayoutRepeatParent IsNot Nothing Then
            q = CType(q.WizardFragment.GetRepeatPathNode(q, repeatPath.Split(","c)), Question)
        End If

        If command = "AddComment" Then
            ' Blank or whitespace-only text adds nothing, but the untrimmed text is what gets
            ' stored further down.
            If Not Request.Form("addComment").ToString().Trim() = "" Then
                Dim user As User = UserController.GetUser(UserSettings.UserGuid, wizard.BusinessUnitGuid)

                Dim comment As New Comment()
                comment.TimeStamp = DateTime.UtcNow
                comment.UserId = UserSettings.UserGuid
                comment.Id = Guid.NewGuid()

                ' When no user record is found, CommenterName stays unset. Otherwise FullName is
                ' used first, then first and last name joined by a space (for example "Ann" and ""
                ' give "Ann "), then Username.
                If user IsNot Nothing Then
                    Dim addr = AddressController.GetUserAddress(user.UserId)

                    If Not String.IsNullOrWhiteSpace(addr.FullName) Then
                        comment.CommenterName = addr.FullName
                    ElseIf Not String.IsNullOrWhiteSpace(addr.FirstName) OrElse Not String.IsNullOrWhiteSpace(addr.LastName) Then
                        comment.CommenterName = addr.FirstName & " " & addr.LastName
                    Else
                        comment.CommenterName = user.Username
                    End If
                End If

                ' With purging enabled, a new comment starts flagged Keep with today's flag date.
                ' Otherwise Keep is False and KeepFlagDate is Nothing.
                comment.Keep = wizard.EnableCommentsPurge
                comment.KeepFlagDate = If(wizard.EnableCommentsPurge, DateTime.UtcNow, Nothing)
                comment.Deleted = False
                comment.TimeStamp = DateTime.UtcNow

                comment.CommentText = Request.Form("addComment").ToString()

                'only Question has comment properties
                If q.HasComments Then
                    q.Comments.Add(comment)
                Else
                    q.Comments = New List(Of Comment)
                    q.Comments.Add(comment)
                End If
            End If

        ElseIf command = "SaveUpdate" Then
            If q.HasComments Then
                ' The posted id uses underscores in place of hyphens. The hyphens are restored so
                ' the value can be compared case-insensitively with Id.ToString. The edit box name
                ' is built the opposite way, so comment id "a1-b2" reads field
                ' "txtEditComment_a1_b2".
                Dim commentToUpdate = Request.Form("SelectedCommentId").Replace("_", "-") 'contains of comment guid
                For Each comment In q.Comments.Where(Function(x) x.Id.ToString.Equals(commentToUpdate, StringComparison.OrdinalIgnoreCase))
                    Dim commentText = Request.Form("txtEditComment_" & commentToUpdate.Replace("-", "_")).ToString.Trim()

                    ' Empty edited text leaves the comment unchanged, and the timestamp moves only
                    ' when the text is actually replaced.
                    If Not commentText = "" Then
                        comment.CommentText = commentText
                        comment.TimeStamp = DateTime.UtcNow
                    End If
                Next
            End If

        ElseIf command = "DoDelete" Then
            ' Deletion only sets the Deleted flag, so the comment stays in the list. If no id
            ' matches, nothing changes.
            If q.HasComments Then
                Dim commentToDelete = Request.Form("SelectedCommentId").Replace("_", "-") 'contains of comment guid
                Dim comment = q.Comments.Where(Function(x) x.Id.ToString.Equals(commentToDelete, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
                If comment IsNot Nothing Then
                    comment.Deleted = True
                End If
            End If
        End If

        Return View(New QuestionViewModel(Of Question)(q))

    End Function

    ''' <summary>
    ''' Toggles a comment's keep flag and answers in plain text: "False" when the session is
    ''' missing, otherwise "True", even when no comment matched commentId.
    ''' </summary>
    <HttpGet, DuplicateLoginCheck, AdHocLoginCheck>
    Public Function CommentKeep(id As Guid, fragmentGuid As Guid, repeatPath As String, logGuid As String, commentId As String) As ActionResult
        Dim wizard As WizardSession = GetWizardSession(Session, logGuid)

        If wizard Is Nothing Then
            Return Content("False")
        End If

        Dim q = wizard.Pages(wizard.CurrentPageIndex).FindQuestionDeep(fragmentGuid, id, Nothing)

        If q.LayoutRepeatParent IsNot Nothing Then
            q = CType(q.WizardFragment.GetRepeatPathNode(q, repeatPath.Split(","c)), Question)
        End If

        If q.HasComments Then
            ' Every matching comment has Keep inverted, and its flag date is refreshed on each
            ' toggle, whether the flag is being set or cleared.
            For Each comment In q.Comments.Where(Function(x) x.Id.ToString.Equals(commentId, StringComparison.OrdinalIgnoreCase))
                comment.Keep = Not (comment.Keep)
                comment.KeepFlagDate = DateTime.UtcNow
            Next
        End If

        Return Content("True")
    End Function

    ''' <summary>
    ''' Records when the user given by userGuid last viewed the question's comments. userGuid comes
    ''' from the request rather than from UserSettings, and the reply is plain "True" or "False"
    ''' like CommentKeep.
    ''' </summary>
    <HttpGet, DuplicateLoginCheck, AdHocLoginCheck>
    Public Function CommentViewUpdate(id As Guid, fragmentGuid As Guid, repeatPath As String, logGuid As String, userGuid As Guid) As ActionResult
        Dim wizard As WizardSession = GetWizardSession(Session, logGuid)

        If wizard Is Nothing Then
            Return Content("False")
        End If

        Dim q = wizard.Pages(wizard.CurrentPageIndex).FindQuestionDeep(fragmentGuid, id, Nothing)

        If q.LayoutRepeatParent IsNot Nothing Then
            q = CType(q.WizardFragment.GetRepeatPathNode(q, repeatPath.Split(","c)), Question)
        End If

        q.SetCommentsLastViewed(userGuid)

        Return Content("True")
    End Function

    ''' <summary>
    ''' Shows the datasource selection popup. A missing session closes the large modal through
    ''' closeLargeModal, not the draggable modal the comment popup uses.
    ''' </summary>
    <HttpGet, DuplicateLoginCheck, AdHocLoginCheck>
    Public Function DataPopupWindow(id As Guid, fragmentGuid As Guid, repeatPath As String) As ActionResult
        Dim wizard As WizardSession = GetWizardSession(Session, Request.QueryString("LogGuid"))

        If wizard Is Nothing Then
            Return Content("<script type=""text/javascript"">parent.wiz.closeLargeModal();</script>")
        End If

        ' The found question is assigned directly to DatasourceQuestion, so the id must name a
        ' datasource question. It is cast back to Question to reach the repeat properties.
        Dim q As DatasourceQuestion = wizard.Pages(wizard.CurrentPageIndex).FindQuestionDeep(fragmentGuid, id, Nothing)

        If CType(q, Question).LayoutRepeatParent IsNot Nothing Then
            q = CType(CType(q, Question).WizardFragment.GetRepeatPathNode(q, repeatPath.Split(","c)),
                DatasourceQuestion)
        End If

        Return View(q)
    End Function

    ''' <summary>
    ''' Builds one script that fills three parent controls whose ids come from the query string:
    ''' KeyFieldControl, Data and TextBox. Every id and value passes through JavaScriptEncode, which
    ''' produces a quoted script literal, so ids reach getElementById as strings.
    ''' </summary>
    <HttpPostOrRedirect, ActionName("DataPopupWindow"), DuplicateLoginCheck, AdHocLoginCheck>
    Public Function DataPopupWindowUpdate(fragmentGuid As Guid, id As Guid, repeatPath As String) _
        As ActionResult

        Dim reloadCode As String = ""
        Dim keyValues As String = ""

        Dim wizard As WizardSession = GetWizardSession(Session, Request.QueryString("LogGuid"))

        If wizard Is Nothing Then
            Return Content("<script type=""text/javascript"">parent.wiz.closeLargeModal();</script>")
        End If

        Dim q As DatasourceQuestion = wizard.Pages(wizard.CurrentPageIndex).FindQuestionDeep(fragmentGuid, id, Nothing)

        If CType(q, Question).LayoutRepeatParent IsNot Nothing Then
            'Walk path
            q = CType(CType(q, Question).WizardFragment.GetRepeatPathNode(q, repeatPath.Split(","c)),
                DatasourceQuestion)
        End If

        Dim dsQuestion As Design.DatasourceQuestion = CType(q.QuestionModel, Design.DatasourceQuestion)
        ' qId prefixes this question's popup form fields, such as "<qId>_hidSelectedIndex" and
        ' "<qId>_KeyField_<id>".
        Dim qId As String = ControlHtmlHelper.IdFor(q, Nothing)
        Dim selectedIndex As String

        selectedIndex = Request.Form.Item(qId & "_hidSelectedIndex")

        reloadCode &= "parent.document.getElementById(" & Encoder.JavaScriptEncode(Request.QueryString("KeyFieldControl")) &
            ").value = "
        ' keyIndex first holds each required key field's posted value and is later reused for the
        ' display text. keyValues is built as "KeyFieldId*value|". For example, fields 3 and 7
        ' with values "A" and "B" give "3*A|7*B", and no required fields give an empty string.
        Dim keyIndex = "-1"
        For Each kf In KeyFieldController.GetRequiredKeyFields(CType(q.QuestionModel, Design.DatasourceQuestion).DataObjectGuid)

            keyIndex = Request.Form.Item(qId & "_KeyField_" & kf.KeyFieldId).ToString()
            keyValues &= kf.KeyFieldId & "*" & keyIndex & "|"
        Next
        keyValues = keyValues.TrimEnd("|"c)
        reloadCode &= Encoder.JavaScriptEncode(keyValues) & ";"
        reloadCode &= "parent.document.getElementById(" & Encoder.JavaScriptEncode(Request.QueryString("Data")) & ").value = " &
            Encoder.JavaScriptEncode(selectedIndex) & ";"
        ' For single selection, "-1" or "" shows NoneSelected. Otherwise the row's display field
        ' is shown when a display field is set and it is either not the "[Answer]" placeholder or
        ' an AnswerDisplayField exists. Failing that, a generic count of one is shown.
        If q.QuestionModel.SelectionType = SelectionType.Single Then
            If selectedIndex = "-1" Or selectedIndex = "" Then
                keyIndex = Cybevex.Produce.Resources.Strings.NoneSelected
            Else
                If dsQuestion.DisplayField <> "" AndAlso
                    (Not dsQuestion.DisplayField.Equals("[Answer]", StringComparison.OrdinalIgnoreCase) OrElse
                    Not String.IsNullOrEmpty(dsQuestion.AnswerDisplayField)) Then

                    ' CInt needs selectedIndex to be numeric here. A missing value for that row
                    ' still falls back to NoneSelected.
                    Dim val = q.OutputValue(CInt(selectedIndex), CType(q.QuestionModel, Design.DatasourceQuestion).DisplayField, False)

                    If val IsNot Nothing Then
                        keyIndex = val.ToString()
                    Else
                        keyIndex = Cybevex.Produce.Resources.Strings.NoneSelected
                    End If
                Else
                    keyIndex = String.Format(Cybevex.Produce.Resources.Strings.NumberSelected, "1")
                End If
            End If

        Else
            ' For multiple selection, "None" means nothing is selected, and an empty index counts
            ' every datasource row through RowCount(False). A list is counted by its commas, so
            ' "0,3,5" shows a count of 3.
            If selectedIndex = "None" Then
                keyIndex = Cybevex.Produce.Resources.Strings.NoneSelected
            ElseIf selectedIndex = "" Then
                keyIndex = String.Format(Cybevex.Produce.Resources.Strings.NumberSelected,
                    q.DataSource.RowCount(False))
            Else
                keyIndex = String.Format(Cybevex.Produce.Resources.Strings.NumberSelected,
                    Split(selectedIndex, ",").Length)
            End If
        End If

        reloadCode &= "parent.document.getElementById(" & Encoder.JavaScriptEncode(Request.QueryString("TextBox")) & ").value = " &
            Encoder.JavaScriptEncode(keyIndex) & ";"

        Dim realtimeScript = ""
        ' For a realtime parent question, the parent wizard is reloaded after the modal closes so
        ' that dependent questions refresh.
        If q.IsRealtimeParentQuestion Then
            realtimeScript &= "parent.wiz.reload();"
        End If

        ' The order matters: the values are written into the parent controls first, then the modal
        ' closes, then the optional reload runs.
        Return Content("<script type=""text/javascript"">" & reloadCode & "parent.wiz.closeLargeModal();" &
            realtimeScript & "</script>")
    End Function

    ''' <summary>
    ''' Tells each state extension of the business unit about a coming page change through
    ''' ChangingPage. The current index may equal Pages.Count (the finish position), so OldPage is
    ''' set only when it is in range. A newPageIndex or newPageRepeatIndex of -1 means no target
    ''' page or row. A failing extension becomes a fatal message while the others still run, and any
    ''' other exception is swallowed so navigation goes on.
    ''' </summary>
    Private Sub NotifiyStateProviderPrePageNav(wizard As WizardSession, newPageIndex As Integer,
        newPageRepeatIndex As Integer)

        Try
            Dim currentPageIndex As Integer = wizard.CurrentPageIndex
            Dim e As New PageChangeArguments

            If currentPageIndex < wizard.Pages.Count Then
                e.OldPage = wizard.Pages(currentPageIndex)
                If wizard.Pages(currentPageIndex).PageModel.IsRepeated Then
                    e.OldRepeatIndex = wizard.CurrentPageRepeatIndex
                End If
            End If

            If newPageIndex <> -1 Then
                e.NewPage = wizard.Pages(newPageIndex)
                If newPageRepeatIndex <> -1 Then e.NewRepeatIndex = CInt(newPageRepeatIndex)
            End If

            Dim props = New StateProperties(wizard, Nothing)

            For Each act In Cybevex.ExtensionService.ExtensionService.GetStates(wizard.BusinessUnitGuid)
                Try
                    'Call each extension
                    act.ChangingPage(props, e)
                Catch ex As Exception
                    wizard.AddMessage(New Message(act.ExtensionIdentity.Name & " Failure: " & ex.Message,
                        MessageLevel.Fatal))
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Passes the answer file text to each state extension's AnswerFileSaving. StateProperties is
    ''' built only when extensions exist. Each extension failure becomes a fatal message, but unlike
    ''' the pre-navigation notice, exceptions outside the loop are not caught here.
    ''' </summary>
    Private Sub NotifyStateProvidersOfSave(wizard As WizardSession, answerFile As String)
        Dim stateActions = Cybevex.ExtensionService.ExtensionService.GetStates(wizard.BusinessUnitGuid)
        If stateActions.Count > 0 Then
            Dim props = New StateProperties(wizard, answerFile)
            For Each act In stateActions
                Try
                    'Call each extension
                    act.AnswerFileSaving(props)
                Catch ex As Exception
                    wizard.AddMessage(New Message(act.ExtensionIdentity.Name & " Failure: " & ex.Message,
                        MessageLevel.Fatal))
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Resolves answer references inside a state name against the wizard's current answers.
    ''' </summary>
    Private Function GetStateNameFormatted(wizard As WizardSession, stateName As String) As String
        Return AnswerExpressionBuilder.EvaluateValidReferences(stateName, wizard, Nothing, False)
    End Function

    ''' <summary>
    ''' Chooses the repeat index: the first row (0) for a repeated page, and -1 otherwise, which
    ''' includes the finish position at Pages.Count.
    ''' </summary>
    Private Function ActivatePage(wizard As WizardSession, pageIndex As Integer, validate As Boolean,
        logRenderPage As Boolean) As ActionResult

        If pageIndex < wizard.Pages.Count AndAlso wizard.Pages(pageIndex).PageModel.IsRepeated Then
            Return ActivatePage(wizard, pageIndex, 0, validate, logRenderPage)
        Else
            Return ActivatePage(wizard, pageIndex, -1, validate, logRenderPage)
        End If
    End Function

    Private Function ActivatePage(wizard As WizardSession, pageIndex As Integer, repeatIndex As Integer,
        validate As Boolean, logRenderPage As Boolean) As ActionResult

        ' Validation runs only for a real page. A repeatIndex of -1 validates the whole page, and
        ' a row index on a page that is not repeated skips validation.
        If validate AndAlso pageIndex < wizard.Pages.Count Then
            If repeatIndex = -1 Then
                wizard.Pages(pageIndex).Validate(True)
            Else
                If wizard.Pages(pageIndex).PageModel.IsRepeated Then
                    wizard.Pages(pageIndex).Validate(repeatIndex, False, True)
                End If
            End If
        End If

        wizard.CurrentPageIndex = pageIndex
        ' CurrentPageRepeatIndex goes back to 0 for pages that are not repeated and for the finish
        ' position, so a stale row index is not carried over.
        If pageIndex < wizard.Pages.Count AndAlso wizard.Pages(pageIndex).PageModel.IsRepeated Then
            wizard.CurrentPageRepeatIndex = repeatIndex
        Else
            wizard.CurrentPageRepeatIndex = 0
        End If

        ' The page is rendered before the log is written, so rendering already sees the new
        ' current page.
        Dim result = RenderCurrentPage(wizard, True, False, True, False, logRenderPage, False, False)

        ' At the finish position pageIndex equals Pages.Count, so the last page's guid is logged
        ' instead. For example, with 5 pages an index of 5 logs page 4. With no pages the index
        ' becomes -1 and nothing is logged, and read-only sessions never log.
        Dim viewedPageIndex = pageIndex

        If pageIndex = wizard.Pages.Count Then
            viewedPageIndex -= 1
        End If

        If viewedPageIndex >= 0 AndAlso Not wizard.ReadOnly Then
            Dim answerFilePackage As XDocument = wizard.WizardToXml(True, wizard.Pages(viewedPageIndex).PageGuid,
                False, True, AnswerFileFormat.Minimal)

            Dim Latitude? As Decimal, Longitude? As Decimal
            ' Latitude and Longitude remain Nothing unless GetLatitudeAndLongitudeFromCookies
            ' fills them.
            GetLatitudeAndLongitudeFromCookies(Latitude, Longitude)

            SaveAnswerFileLog(answerFilePackage, wizard.ProjectLog, wizard.Pages(viewedPageIndex).PageGuid,
                wizard.Workflow.TaskListStateGuid, UserSettings.TenantKey, Latitude, Longitude)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Validates the current row on a repeated page and the whole page otherwise. At the finish
    ''' position (index at or beyond Pages.Count) it returns True without validating.
    ''' </summary>
    Private Function ValidatePage(wizard As WizardSession, isNextAction As Boolean) As Boolean
        Dim pageIdx As Integer = wizard.CurrentPageIndex
        If pageIdx < wizard.Pages.Count Then
            If wizard.Pages(pageIdx).PageModel.IsRepeated Then
                If Not wizard.Pages(pageIdx).Validate(wizard.CurrentPageRepeatIndex, isNextAction, True) Then
                    Return False
                End If
            Else
                If Not wizard.Pages(pageIdx).Validate(True) Then
                    Return False
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Builds the navigation pane and returns an empty list when the pane is hidden. Each visible
    ''' page adds one item, and a repeated page adds a header item with RepeatIndex -2 followed by
    ''' one item per row. Index counts hidden pages too, so it stays aligned with wizard.Pages.
    ''' </summary>
    Private Function LoadWizardSteps(wizard As WizardSession, runValidation As Boolean) As List(Of PageListItem)
        Dim list As New List(Of PageListItem)

        If Not wizard.WizardModel.HideNavigationPane Then
            Dim pageIdx = -1
            Dim currentPageIdx = wizard.CurrentPageIndex
            Dim currentPageRepeatIdx = wizard.CurrentPageRepeatIndex
            Dim pageValid As Boolean
            Dim maxPageVisited = wizard.MaximumVisitedPageIndex

            For Each p In wizard.Pages
                pageIdx += 1
                If p.IsVisible Then
                    ' Validation runs only for pages before the maximum visited index. Earlier
                    ' pages are marked validated and report their stored IsValid. The current page
                    ' and later pages are re-checked only if already validated, and their
                    ' validation is then cleared so building the pane leaves no visible messages.
                    If runValidation AndAlso pageIdx < maxPageVisited Then
                        If pageIdx < currentPageIdx Then
                            'Page been visited
                            p.HasValidated = True
                            pageValid = p.IsValid
                        Else
                            If p.HasValidated Then
                                pageValid = p.Validate(False)
                                p.ClearValidation()
                            Else
                                pageValid = True
                            End If
                        End If
                    Else
                        pageValid = True
                    End If

                    ' A repeated page is sortable only when its rows are unlocked. The
                    ' non-short-circuit And evaluates both parts.
                    Dim isSortable As Boolean = p.PageModel.IsRepeated And p.IsRepeatUnlocked
                    list.Add(New PageListItem With
                        {
                            .Name = Encoder.HtmlEncode(p.PageModel.Name),
                            .Index = pageIdx.ToString(System.Globalization.CultureInfo.InvariantCulture),
                            .IsValid = pageValid,
                            .IsCurrentPage = pageIdx = currentPageIdx,
                            .RepeatIndex = If(p.PageModel.IsRepeated, -2, -1),
                            .IsVisited = pageIdx <= maxPageVisited,
                            .IsSortable = isSortable
                        })
                    If p.PageModel.IsRepeated Then
                        For i = 0 To p.Rows.Count - 1
                            ' A row shows as valid without checking when validation is off, when
                            ' the page lies beyond the maximum visited index, or when it is the
                            ' current page's current row or a later row not yet reached.
                            If Not runValidation Or pageIdx > maxPageVisited Then
                                pageValid = True
                            ElseIf pageIdx = currentPageIdx And i >= currentPageRepeatIdx Then
                                pageValid = True
                            Else
                                ' Rows before the last are validated with a final argument of
                                ' False. The last row uses True and must also pass
                                ' IsMinMaxRepeatValid, so a row-count violation shows on the last
                                ' row.
                                If i <> p.Rows.Count - 1 Then
                                    pageValid = p.Validate(i, False, False)
                                Else
                                    pageValid = p.Validate(i, False, True)
                                    If pageValid Then
                                        pageValid = p.IsMinMaxRepeatValid()
                                    End If
                                End If
                            End If

                            list.Add(New PageListItem With
                                {
                                    .Name = Encoder.HtmlEncode("(" & i + 1 & ") " &
                                        CType(p.Rows(i), PageRepeatRow).RepeatTitleFormatted),
                                    .Index = pageIdx.ToString(System.Globalization.CultureInfo.InvariantCulture),
                                    .IsValid = pageValid,
                                    .IsCurrentPage = pageIdx = currentPageIdx AndAlso i = currentPageRepeatIdx,
                                    .RepeatIndex = i,
                                    .IsSortable = isSortable
                                })
                        Next
                    End If
                End If
            Next

            ' The finish entry is added for sessions that are not read-only, in either of two
            ' cases. The first needs no workflow, or a next state of finish outside any parallel
            ' section, together with a visible finish page whose conditions hold. The second is a
            ' workflow that has a visible transition page.
            If Not wizard.ReadOnly AndAlso
                (((Not wizard.Workflow.WorkflowModel.HasWorkflow OrElse
                    (wizard.Workflow.IsNextStateFinish() AndAlso
                    wizard.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid = Guid.Empty)) AndAlso
                wizard.WizardModel.FinishPageVisible AndAlso wizard.FinishPageConditions.CheckCondition(False)) _
                OrElse
                (wizard.Workflow.WorkflowModel.HasWorkflow AndAlso wizard.Workflow.HasVisibleTransitionPage())) Then

                Dim title As String = Nothing
                ' With a workflow whose next state is not finish, the title comes from the
                ' selected next state if it is still available, otherwise from the only available
                ' state. With several states and no valid selection, the title falls back to
                ' FinishTitle, with the Finish resource as the default.
                If wizard.Workflow.WorkflowModel.HasWorkflow AndAlso Not wizard.Workflow.IsNextStateFinish() Then
                    Dim nextTrans As StateTransition = Nothing
                    If wizard.Workflow.NextSelectedState IsNot Nothing AndAlso
                        wizard.Workflow.AvailableNextStates.Contains(wizard.Workflow.NextSelectedState) Then

                        nextTrans = wizard.Workflow.CurrentState.Transitions.Find(
                            Function(x) x.StateId = wizard.Workflow.NextSelectedState.Id)
                    ElseIf wizard.Workflow.AvailableNextStates.Count = 1 Then
                        'Show as only one available
                        nextTrans = wizard.Workflow.CurrentState.Transitions.Find(
                            Function(x) x.StateId = wizard.Workflow.AvailableNextStates(0).Id)
                    End If

                    If nextTrans IsNot Nothing Then
                        title = Encoder.HtmlEncode(AnswerExpressionBuilder.EvaluateValidReferences(
                            nextTrans.StateTransitionModel.PageTitle, wizard, Nothing, Cybevex.Produce.Resources.Strings.Finish, False))
                    End If
                End If

                If title Is Nothing Then
                    title = Encoder.HtmlEncode(AnswerExpressionBuilder.EvaluateValidReferences(
                        wizard.WizardModel.FinishTitle, wizard, Nothing, Cybevex.Produce.Resources.Strings.Finish, False))
                End If

                ' The finish item uses Pages.Count as its index, matching the finish position in
                ' ActivatePage. After the loop pageIdx is Pages.Count - 1, so pageIdx + 1 marks it
                ' current exactly at that position.
                list.Add(New PageListItem With
                    {
                    .Name = title,
                    .Index = wizard.Pages.Count.ToString(System.Globalization.CultureInfo.InvariantCulture),
                    .IsValid = True,
                    .IsCurrentPage = (pageIdx + 1) = currentPageIdx,
                    .RepeatIndex = -1
                })
            End If
        End If

        Return list
    End Function

    ''' <summary>
    ''' Restores the current page from an answer file node and does nothing for a null node. The
    ''' numeric CurrentGroupId attribute is preferred and matched against PageModel.ID. Otherwise
    ''' CurrentGroupGuid must be present and parse as a guid to be matched against PageGuid. With no
    ''' match, CurrentPageIndex keeps its previous value.
    ''' </summary>
    Private Sub SetCurrentPageFromAnswerFile(wizard As WizardSession, currentPageNode As XmlElement)
        If currentPageNode IsNot Nothing Then
            Dim fragmentCount = -1
            Dim lastGroupId As Integer
            Dim lastGroupGuid As Guid
            If currentPageNode.HasAttribute("CurrentGroupId") Then
                lastGroupId = Integer.Parse(currentPageNode.Attributes("CurrentGroupId").Value)
                For Each p In wizard.Pages
                    fragmentCount += 1
                    If p.PageModel.ID = lastGroupId Then
                        wizard.CurrentPageIndex = fragmentCount
                        Exit For
                    End If
                Next
            Else
                lastGroupGuid = Guid.Parse(currentPageNode.Attributes("CurrentGroupGuid").Value)
                For Each p In wizard.Pages
                    fragmentCount += 1
                    If p.PageModel.PageGuid = lastGroupGuid Then
                        wizard.CurrentPageIndex = fragmentCount
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks ProjectGroupController whether the signed-in user may open the project group.
    ''' </summary>
    Private Function CheckHasAccess(projectGroupGuid As Guid) As Boolean
        Return ProjectGroupController.HasAccess(projectGroupGuid, UserSettings.UserGuid)
    End Function

    ''' <summary>
    ''' The guest check uses the session's business unit instead of a user guid.
    ''' </summary>
    Private Function CheckHasAccessGuest(projectGroupGuid As Guid) As Boolean
        Return ProjectGroupController.HasAccessGuest(projectGroupGuid, UserSettings.BusinessUnit)
    End Function

    ''' <summary>
    ''' Asks ProjectGroupController whether the project is read-only for the signed-in user.
    ''' </summary>
    Private Function CheckReadOnly(id As Guid) As Boolean
        Return ProjectGroupController.CheckReadOnly(id, UserSettings.UserGuid)
    End Function

    ''' <summary>
    ''' Polled to keep a wizard alive. Looking up the session is the point of the call, and its
    ''' result is discarded. The response is marked no-cache and kept out of browser history so each
    ''' poll reaches the server, and it returns the current UTC time as plain text.
    ''' </summary>
    <HttpGet, DuplicateLoginCheck, AdHocLoginCheck>
    Public Function KeepAlive(id As String) As ActionResult
        Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache)
        Response.Cache.SetAllowResponseInBrowserHistory(False)

        GetWizardSession(Session, id)

        Return Content(DateTime.UtcNow.ToString(), "text/plain")
    End Function
End Class

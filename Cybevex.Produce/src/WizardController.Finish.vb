Imports System.Xml.Linq
Imports System.Web
Imports Cybevex.Auth
Imports Cybevex.Common
Imports Cybevex.Common.Web
Imports Cybevex.ExtensionService
Imports Cybevex.Produce.Resources
Imports Cybevex.QAWizard
Imports Microsoft.Security.Application
Imports System.Web.Mvc
Imports ActionResult = System.Web.Mvc.ActionResult
Imports System.Web.UI
Imports System.Security.Claims
Imports Cybevex.Model
Imports Cybevex.Controller
Imports System.Data.SqlClient
Imports Cybevex.Data.Service
Imports Talrarix.MvcControllers
Imports System.Text
Imports Cybevex.Generation
Imports System.IO

Partial Public Class WizardController

    Inherits System.Web.Mvc.Controller

#Region "Wizard State Based Functions"

    ''' <summary>
    ''' Moves one repeated row to a new position and then redraws the current page. If custAction
    ''' splits on underscores into exactly three parts, it reads as pageIndex_oldIndex_newIndex and
    ''' moves a repeated page row. Otherwise it reads as
    ''' parentGuid_layoutPath_oldIndex_newIndex_objectGuid and moves a row of a section inside the
    ''' current page row.
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Public Function ChangeSort(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession,
                               custAction As String) As ActionResult

        ' With abortedCheck left False, this only returns a result when the bound wizard session
        ' is missing. In that case the user is sent home before custAction is parsed.
        Dim result = CheckWizardState(wizard)
        If result IsNot Nothing Then
            Return result
        End If

        Dim actionParts = custAction.Split("_"c)
        ' Exactly three parts selects the page-row move. Any other count is read as the section
        ' form, which needs at least five parts. The numeric parts convert implicitly to Integer,
        ' so a non-numeric part throws.
        If actionParts.Length = 3 Then
            'Move a section on a form
            Dim pageIndex As Integer = actionParts(0)
            Dim oldIndex As Integer = actionParts(1)
            Dim newIndex As Integer = actionParts(2)

            ' This keeps CurrentPageRepeatIndex on the same row after the move. The moved row
            ' takes newIndex, and rows in between shift by one. Moving 1 to 4 with current 3 gives
            ' current 2. Moving 4 to 1 with current 2 gives current 3. Moving 1 to 4 with current
            ' 1 gives 4.
            If wizard.CurrentPageIndex = pageIndex Then
                If wizard.CurrentPageRepeatIndex = oldIndex Then
                    wizard.CurrentPageRepeatIndex = newIndex
                ElseIf (wizard.CurrentPageRepeatIndex >= Math.Min(oldIndex, newIndex) AndAlso
                    wizard.CurrentPageRepeatIndex <= Math.Max(oldIndex, newIndex)) Then
                    If (oldIndex < newIndex) Then
                        wizard.CurrentPageRepeatIndex -= 1
                    Else
                        wizard.CurrentPageRepeatIndex += 1
                    End If
                End If
            End If

            ' The move applies to the page named by pageIndex. When that is not the current page,
            ' the current repeat index was left untouched above.
            wizard.Pages(pageIndex).Rows.MoveState(oldIndex, newIndex)
        Else
            'Move section based on identifier
            Dim parentGuid = New Guid(actionParts(0))
            Dim layoutPath As String = actionParts(1)
            Dim oldIndex As Integer = actionParts(2)
            Dim newIndex As Integer = actionParts(3)

            Dim objectGuid = New Guid(actionParts(4))

            ' The search starts only from the current page's current repeat row, using the object
            ' GUID and its parent GUID. The result is assigned to a Section variable.
            Dim repeatSection As Section = wizard.Pages(wizard.CurrentPageIndex).Rows(wizard.CurrentPageRepeatIndex).FindChildObjectDeep(objectGuid, parentGuid)

            ' A section under a layout repeat is resolved by GetRepeatPathNode, using the
            ' comma-separated layoutPath. The row move then applies to the rows of the node it
            ' returns.
            If repeatSection.LayoutRepeatParent IsNot Nothing Then
                repeatSection = repeatSection.WizardFragment.GetRepeatPathNode(repeatSection, layoutPath.Split(","c))
            End If

            repeatSection.Rows.MoveState(oldIndex, newIndex)
        End If


        ' SelectTab redraws with the same flags, so both postbacks render the current page the
        ' same way.
        Return RenderCurrentPage(wizard, True, False, False, False, False, False, False)

    End Function

    ''' <summary>
    ''' Changes the active tab of a tab group on the current page, then redraws. custAction is
    ''' parentGuid_layoutPath_selectedIndex_controlGuid, split on underscores. It uses the same GUID
    ''' and layout-path parts as the section form of ChangeSort.
    ''' </summary>
    <HttpPostOrRedirect>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Public Function SelectTab(<ModelBinder(GetType(WizardBinder))> wizard As WizardSession,
                              custAction As String) As ActionResult

        Dim result = CheckWizardState(wizard)
        If result IsNot Nothing Then
            Return result
        End If

        Dim actionParts = custAction.Split("_"c)
        'Select tab - from GetPageTabs function call
        Dim parentGuid = New Guid(actionParts(0))
        Dim layoutPath As String = actionParts(1)
        Dim selectedIndex = actionParts(2)
            Dim controlGuid = New Guid(actionParts(3))

            ' The tab group is found under the current page row, just as sections are in
            ' ChangeSort. Inside a layout repeat it is resolved to the node for layoutPath.
            Dim tabs As TabGroup = wizard.Pages(wizard.CurrentPageIndex).Rows(wizard.CurrentPageRepeatIndex).FindChildObjectDeep(controlGuid, parentGuid)

            If tabs.LayoutRepeatParent IsNot Nothing Then
                tabs = tabs.WizardFragment.GetRepeatPathNode(tabs, layoutPath.Split(","c))
            End If

        ' A non-numeric index leaves the active tab unchanged, and the value is only written when
        ' it differs. The page is redrawn in either case.
        If IsNumeric(selectedIndex) AndAlso tabs.ActivePage <> CInt(selectedIndex) Then
            tabs.ActivePage = CInt(selectedIndex)
        End If

        Return RenderCurrentPage(wizard, True, False, False, False, False, False, False)

    End Function

    ''' <summary>
    ''' Builds the finish page model. If the session still holds the wizard for logGuid, the page
    ''' picks workflow or document mode, writes action UI and troubleshooting text, completes the
    ''' project log and removes the session. Without a wizard, it rebuilds from posted form fields
    ''' and replays the actions that the first call saved in Session("ActionInfo").
    ''' </summary>
    <DuplicateLoginCheck>
    <AdHocLoginCheck>
    Public Function Finish(hasError As String) As ActionResult

        Dim m As FinishViewModel = New FinishViewModel

        ' Any non-empty hasError returns the error view at once. That view hides logout, home and
        ' downloads, and nothing below runs.
        If Not String.IsNullOrEmpty(hasError) Then
            m.LogoutVisible = False
            m.GoHomeVisible = False
            m.AllowDocumentDownload = False
            m.ErrorMessageVisible = True

            Return View(m)
        End If

        ' Or evaluates both settings. Either one hides the whole header, and then the guest,
        ' temporary-user and NoLogout checks are not reached.
        If ApplicationSettings.PortalMode Or ApplicationSettings.PortalSaveMode Then
            m.HeaderVisible = False
        ElseIf UserSettings.IsGuest Or UserSettings.IsTemporaryUser Then
            m.LogoutVisible = False
        Else
            ' For signed-in users who are neither guests nor temporary, a NoLogout claim on the
            ' current principal hides the logout link.
            If ClaimsPrincipal.Current.HasClaim(Function(c) c.Type = "NoLogout") Then
                m.LogoutVisible = False
            End If
        End If

        ' Home is hidden in wizard mode, for temporary users, and for guests who have no home-page
        ' dashboard.
        If ApplicationSettings.WizardMode Or UserSettings.IsTemporaryUser Then
            m.GoHomeVisible = False
        ElseIf UserSettings.IsGuest AndAlso ProjectGroupController.GetHomePageDashboard(UserSettings.UserGuid) Is Nothing Then
            m.GoHomeVisible = False
        End If

        ' JobGuid and GroupID must be valid GUID strings in the query. A missing or malformed
        ' value throws here, before the view is built.
        m.JobGuid = New Guid(Request.QueryString("JobGuid"))
        m.CreatedDocuments = Controller.DocumentController.GetDocumentsByJobId(m.JobGuid, UserSettings.UserGuid, True)

        Dim projectGroup As ProjectGroup = ProjectGroupController.GetProjectGroup(New Guid(Request.QueryString("GroupID")), False, Nothing)
        Dim projectLink As ProjectLink = Nothing
        ' Nothing here marks a later postback from the finish page itself, because the first call
        ' removes the wizard session near the end of this method.
        Dim completedWizard As WizardSession = General.GetWizardSession(Session, Request.QueryString("logGuid"))
        If completedWizard Is Nothing Then
            ' Without a posted ShowWorkflow value the user is redirected to the default page. The
            ' posted title and text are sanitized before they reach the model.
            If String.IsNullOrEmpty(Request.Form("ShowWorkflow")) Then ApplicationSettings.RedirectToDefault()
            m.ShowWorkflow = Convert.ToBoolean(Request.Form("ShowWorkflow"))
            m.PageTitle = HtmlParsing.Sanitize(Request.Form("PageTitle"))
            m.PostGenerateText = HtmlParsing.Sanitize(Request.Form("PostGenerateText"))
        Else
            m.GoogleAnalyticsCode = completedWizard.GoogleAnalyticsCode
            m.PageTitle = HtmlParsing.Sanitize(completedWizard.DownloadPageTitleFormatted)

            If completedWizard.LogInteractions Then
                m.LogInteractions = completedWizard.LogInteractions
                ' This line only runs when LogInteractions is true, so the If always takes the
                ' GUID from the logGuid query value.
                m.LogGuid = If(completedWizard.LogInteractions, New Guid(Request.QueryString("logGuid")), New Guid())
            End If

            Dim taskListWizardQuestion As String = Nothing
            ' Having a chosen next state puts the page in workflow mode. That state's name, with
            ' answer references evaluated, becomes the question text passed to ProjectLink.
            If completedWizard.Workflow.NextSelectedState IsNot Nothing Then
                taskListWizardQuestion = AnswerExpressionBuilder.EvaluateValidReferences(completedWizard.Workflow.NextSelectedState.WorkflowStateModel.Name, completedWizard, Nothing, False)
                m.ShowWorkflow = True

                'We need to check if the taskList is complete or not.
                If completedWizard.Workflow.NextSelectedState.Id.ToString() = "99999999-9999-9999-9999-999999999999" Then
                    ' For that specific next-state id, workflow mode is turned off when there is
                    ' no task-list state or no parallel states remain active. The document finish
                    ' is then shown instead.
                    Dim taskListStateService As New TaskListStateService()
                    If completedWizard.Workflow.TaskListStateGuid = Guid.Empty OrElse
                        taskListStateService.ActiveParallelStates(completedWizard.Workflow.TaskListStateGuid).Count = 0 Then
                        m.ShowWorkflow = False
                    End If
                End If
            End If

            ' The variable named businessUnitGuid holds the Integer from IdentifyBusinessUnit.
            ' ProjectLink receives it together with the next task-list state GUID.
            Dim businessUnitGuid As Integer = BusinessUnitController.GetBusinessUnit(completedWizard.BusinessUnitGuid).IdentifyBusinessUnit
            projectLink = New ProjectLink(ApplicationSettings.ProduceUrl, businessUnitGuid, completedWizard.ProjectGroupGuid, completedWizard.WizardModel.Name, completedWizard.Workflow.NextTaskListStateGuid, taskListWizardQuestion, Nothing)
            ' The group name is HTML-encoded once and reused. For a group named A&B, ProjectName
            ' is A&amp;B and DefaultTitle is A&amp;B, a dash, then the Finish string.
            Dim defaultTitle As String = Microsoft.Security.Application.Encoder.HtmlEncode(completedWizard.WizardModel.ProjectGroupName)
            m.ProjectName = defaultTitle

            m.DefaultTitle = String.Concat(defaultTitle, " - ", Strings.Finish)

            Dim projectData As String = Microsoft.Security.Application.Encoder.HtmlEncode(completedWizard.WizardModel.ProjectGroupName)

            ' For workflows, ProjectData appends where the task goes next. That is the parallel
            ' section's name when the move enters a different parallel section. Otherwise it is
            ' the state's formatted name, falling back to the evaluated state name when that is
            ' empty.
            If completedWizard.Workflow.WorkflowModel.HasWorkflow Then
                Dim taskListInfo As String = ""
                If completedWizard.Workflow.NextSelectedState.WorkflowStateModel.ParallelSectionGuid <> completedWizard.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid AndAlso
                    completedWizard.Workflow.WorkflowModel.IsEnteringParallel(completedWizard.Workflow.CurrentState.WorkflowStateModel, completedWizard.Workflow.NextSelectedState.WorkflowStateModel) Then
                    taskListInfo = completedWizard.Workflow.WorkflowModel.GetSection(completedWizard.Workflow.NextSelectedState.WorkflowStateModel.ParallelSectionGuid).Name
                Else
                    taskListInfo = completedWizard.Workflow.NextSelectedState.StateNameFormatted
                    If String.IsNullOrEmpty(taskListInfo) Then taskListInfo = AnswerExpressionBuilder.EvaluateValidReferences(completedWizard.Workflow.NextSelectedState.WorkflowStateModel.Name, completedWizard, Nothing, False)
                End If

                If Not String.IsNullOrEmpty(taskListInfo) Then
                    projectData = String.Concat(projectData, " - ", taskListInfo)
                End If
            End If

            m.ProjectData = projectData

            ' In document mode, a formatted online-redirect message sends the user home at once.
            ' The action rendering, log completion and session removal below then do not run.
            If Not m.ShowWorkflow Then
                Dim redirectResult = DoRedirect(completedWizard, completedWizard.OnlineRedirectMessageFormatted)
                If redirectResult IsNot Nothing Then
                    Return redirectResult
                End If
            End If

            ' The post-generate text comes from the project group, with answer references filled
            ' from the wizard, and is sanitized. In workflow mode it is not set here.
            If Not m.ShowWorkflow Then m.PostGenerateText = HtmlParsing.Sanitize(AnswerExpressionBuilder.EvaluateValidReferences(projectGroup.PostGenerateText, completedWizard, Nothing, False))
        End If

        ' Workflow mode shows the workflow finish block. Document mode shows the document block,
        ' with restart allowed as the project group says.
        If m.ShowWorkflow Then
            m.WorkflowFinishVisible = True
        Else
            m.DocFinishVisible = True
            m.AllowRestart = projectGroup.AllowRestart

            ' When completedWizard is Nothing, ?. yields Nothing, which the If treats as False. So
            ' a postback never counts downloads and turns AllowDocumentDownload off.
            If completedWizard?.WizardModel.AllowDocumentDownload Then
                ' Only documents that are not action-only are counted. For example, three
                ' documents with one action-only give DownloadCount 2 and the plural heading.
                For Each doc In m.CreatedDocuments
                    If Not doc.ActionOnly Then
                        m.DownloadCount += 1
                    End If
                Next

                If m.DownloadCount > 0 Then
                    m.DefaultTitle = String.Concat(m.ProjectName, " - ", m.PageTitle)

                    If m.DownloadCount = 1 Then
                        m.FileSummaryHeading = String.Format(Strings.FileToDownload, m.DownloadCount)
                    Else
                        m.FileSummaryHeading = String.Format(Strings.FilesToDownload, m.DownloadCount)
                    End If
                End If
            Else
                m.AllowDocumentDownload = False
            End If
        End If

        ' One ActionProperties is shared by every ActionWriteHtml call below, and its Action is
        ' replaced before each call. On a postback its wizard and project link are Nothing.
        Dim props As ActionProperties = New ActionProperties(UserSettings.BusinessUnit, UserSettings.UserGuid, m.JobGuid, m.CreatedDocuments, completedWizard, projectLink)

        Dim wizardActions As List(Of Action)

        ' Run-for-all actions are rendered below only for routing types that the chosen action
        ' list does not already contain.
        Dim runForAllActions = RoutingTypeController.GetActionsRunForAll()
        Dim redirectUrl As String = Nothing

        If completedWizard IsNot Nothing Then

            Dim displayTransition As StateTransition = Nothing
            ' The displayed transition is the current state's transition whose target is the
            ' chosen next state. In workflow mode its actions stand in for the wizard's own
            ' actions.
            If m.ShowWorkflow Then displayTransition = completedWizard.Workflow.CurrentState.Transitions.Find(Function(trans) trans.StateTransitionModel.StateId = completedWizard.Workflow.NextSelectedState.Id)

            ' Troubleshooting reports on the same action set that is rendered below: the
            ' transition's actions in workflow mode, and the wizard's actions otherwise.
            If completedWizard.TroubleshootingType <> Model.TroubleshootingType.NoTroubleshooting Then
                Dim sb As New StringBuilder()
                If m.ShowWorkflow Then
                    For Each action As Action In displayTransition.Actions
                        AppendActionResults(action, sb, completedWizard.Messages)
                    Next
                Else
                    For Each action As Action In CType(completedWizard, WizardFragment).Actions
                        AppendActionResults(action, sb, completedWizard.Messages)
                    Next
                End If


                m.ActionTroubleshootingText = sb.ToString()
                ' The Actions heading is added only when at least one action produced a result
                ' paragraph.
                If Not String.IsNullOrEmpty(m.ActionTroubleshootingText) Then
                    m.ActionTroubleshootingText = String.Concat("<strong>", Strings.Actions, "</strong>", m.ActionTroubleshootingText)
                End If
            End If

            If m.ShowWorkflow Then
                'We need to first determine whether we want to display finish text or not
                props.Context.CurrentTransition = displayTransition
                wizardActions = displayTransition.Actions

                m.WorkflowDoneVisible = True
                ' With RedirectToHome, the encoded submitted text becomes the message that
                ' DoRedirect carries home at the end, and the page shows no workflow message.
                If displayTransition.StateTransitionModel.RedirectToHome Then
                    m.WorkflowMessage = String.Empty
                    redirectUrl = Microsoft.Security.Application.Encoder.HtmlEncode(displayTransition.StateTransitionModel.ResponsesSubmittedText)
                Else
                    m.WorkflowMessage = Microsoft.Security.Application.Encoder.HtmlEncode(displayTransition.StateTransitionModel.ResponsesSubmittedText)
                End If

                ' WorkflowDoneVisible is cleared as soon as an action whose condition holds has a
                ' UI of its own. An exception from the condition or the lookup is swallowed, and
                ' that action leaves the flag as it is.
                For Each action In wizardActions
                    Try
                        If action.Conditions.CheckCondition(False) AndAlso
                            ExtensionService.ExtensionService.GetAction(action.ActionModel.Type.RoutingTypeId).SupportsUI() Then
                            m.WorkflowDoneVisible = False
                            Exit For
                        End If
                    Catch ex As Exception
                    End Try
                Next

                If m.WorkflowDoneVisible Then
                    ' Run-for-all routing types that are not already in the transition are checked
                    ' the same way, but only while the flag is still set.
                    For Each action In runForAllActions
                        Try
                            If wizardActions.Find(Function(search) search.ActionModel.Type.RoutingTypeId = action.RoutingTypeId) Is Nothing AndAlso
                            ExtensionService.ExtensionService.GetAction(action.RoutingTypeId).SupportsUI() Then
                                m.WorkflowDoneVisible = False
                                Exit For
                            End If

                        Catch ex As Exception
                        End Try
                    Next
                End If
            Else
                'get all actions
                wizardActions = CType(completedWizard, WizardFragment).Actions
            End If

            ' All action HTML is written into one buffer. Only actions that rendered without
            ' throwing are kept for the e-sign list; a failure adds an Info message that names the
            ' action.
            Dim actionForESign As New List(Of Action)
            Dim customUi As New System.Text.StringBuilder
            For Each action In wizardActions
                Try
                    props.Action = action
                    Using w As New StringWriter()
                        ExtensionService.ExtensionService.ActionWriteHtml(action.ActionModel.Type.RoutingTypeId, props, w)
                        customUi.Append(w.ToString)
                    End Using
                    actionForESign.Add(action)
                Catch ex As Exception
                    completedWizard.AddMessage(New Message(action.ActionModel.Name & " Failure: " & ex.Message, MessageLevel.Info))
                End Try
            Next

            ' A run-for-all routing type missing from the action list is rendered through a design
            ' action that has only its Type and Name set. The Name is taken from the routing
            ' type's description.
            For Each action In runForAllActions
                Try
                    If wizardActions.Find(Function(search) search.ActionModel.Type.RoutingTypeId = action.RoutingTypeId) Is Nothing Then
                        Dim newAction = New QAWizard.Design.Action() With {
                            .Type = action,
                            .Name = action.Description
                        }

                        props.Action = New Action(newAction, Nothing, Nothing)

                        Using w As New StringWriter()
                            ExtensionService.ExtensionService.ActionWriteHtml(action.RoutingTypeId, props, w)
                            customUi.Append(w.ToString)
                        End Using

                        actionForESign.Add(props.Action)
                    End If
                Catch ex As Exception
                    completedWizard.AddMessage(New Message(action.Description & " Failure: " & ex.Message, MessageLevel.Info))
                End Try
            Next
            m.CustomUIText = customUi.ToString()

            ' Session("ActionInfo") keeps the rendered actions for the postback branch below. An
            ' empty list removes the key, so a later postback renders no custom UI.
            If actionForESign.Count > 0 Then
                Session("ActionInfo") = actionForESign
            Else
                Session.Remove("ActionInfo")
            End If
        Else
            'Temporary postback - use Session actions from first post.
            Dim actionInfo As List(Of Action) = Session("ActionInfo")

            ' On a postback the stored actions are rendered again, with props carrying no wizard
            ' or project link. Failures are ignored here because there is no wizard to hold a
            ' message.
            If actionInfo IsNot Nothing Then
                Dim customUi As New StringBuilder
                For Each action As Action In actionInfo
                    Try
                        props.Action = action
                        Using w As New StringWriter()
                            ExtensionService.ExtensionService.ActionWriteHtml(action.ActionModel.Type.RoutingTypeId, props, w)
                            customUi.Append(w.ToString)
                        End Using
                    Catch ex As Exception
                    End Try
                Next

                m.CustomUIText = customUi.ToString
            End If
        End If

        If completedWizard IsNot Nothing Then

            ' Any Error message shows the error notice, and expired content shows its notice. A
            ' non-Info action failure shows the theme text; if that is empty, each such failure
            ' overwrites it with an encoded default, leaving the last action's name.
            If completedWizard.Messages.Count > 0 Then
                '   If a workflow is running and messages have occurred,
                '   inform the user.
                For Each msg As Model.Message In completedWizard.Messages
                    If msg.Severity = MessageLevel.Error Then
                        m.ErrorOccurredVisible = True
                    ElseIf TypeOf msg Is Model.ExpiredContentMessage Then
                        m.ExpiredContentVisible = True
                    ElseIf TypeOf msg Is Model.ActionFailedMessage AndAlso msg.Severity <> MessageLevel.Info Then

                        m.ActionFailedText = ApplicationSettings.ThemeActionFailed

                        If String.IsNullOrEmpty(m.ActionFailedText) Then m.ActionFailedText = Microsoft.Security.Application.Encoder.HtmlEncode(String.Format(Strings.ActionFailedMessage, CType(msg, ActionFailedMessage).ActionName))

                        m.ActionFailedVisible = True
                    End If
                Next


                Dim latitude, longitude As Decimal?

                '   Some actions in workflows will return DEFAULT_DOCUMENTS and this
                '   will cause a document to be created so update project log
                '   with the document information.
                If completedWizard.Actions.Count > 0 Then
                    ' The log is completed only when the wizard has actions, with coordinates read
                    ' from cookies. The fourth argument is True only while a workflow moves to a
                    ' state that is not the finish.
                    GetLatitudeAndLongitudeFromCookies(latitude, longitude)
                    ProjectLogController.Complete(completedWizard.ProjectLog, completedWizard.Messages, False, completedWizard.Workflow.WorkflowModel.HasWorkflow AndAlso Not completedWizard.Workflow.IsNextStateFinish(), latitude, longitude, completedWizard.Variables.RunId)
                End If

            End If

            'Check Login/Logout profiles.
            If UserSettings.IsTemporaryUser Then
                ' Temporary users are signed out only after the page model and action UI are
                ' built.
                LogOffUser()
            End If

            ' Removing the wizard session makes any later call with this logGuid take the postback
            ' branch above.
            General.RemoveWizardSession(Session, completedWizard.ProjectLog)

            ' redirectUrl is only set by a RedirectToHome transition. Otherwise DoRedirect returns
            ' Nothing and the finish view is shown.
            Dim redirectResult = DoRedirect(completedWizard, redirectUrl)

            If redirectResult IsNot Nothing Then
                Return redirectResult
            End If
        End If
        Return View(m)

    End Function

    ''' <summary>
    ''' Ends the login in this order: the database session for the cookie value, the OWIN sign-out,
    ''' the stored session properties, and then the ASP.NET session. Clearing the session also drops
    ''' ActionInfo.
    ''' </summary>
    Private Sub LogOffUser()
        'Remove a session entry from the database.
        Dim sessionCookie As HttpCookie = Request.Cookies(SessionProperties.CookieName)

        If (sessionCookie IsNot Nothing) Then
            UserSessionController.Logout(sessionCookie.Value)
        End If

        Request.GetOwinContext().Authentication.SignOut()

        SessionProperties.ClearState()

        Session.Clear()
    End Sub
#End Region

    ''' <summary>
    ''' Copies posted interaction records into a DataTable shaped for Analytics_InteractionLog and
    ''' bulk-inserts it in one call. Records with an empty ControlID are skipped. ControlID, event
    ''' type and page title are cut to 100 characters, and an empty event type or page title is
    ''' stored as DBNull.
    ''' </summary>
    <HttpPost>
    Public Sub DataCapture(dataNodes As AnalyticsInteractionLog())

        ' The event type column is built on its own so it can be marked nullable. The order of
        ' columns added below must match the value order in Rows.Add.
        Dim eventType As New DataColumn("EventType", GetType(String))
        eventType.AllowDBNull = True

        Dim table As New DataTable("Analytics_InteractionLog")
        table.Columns.Add(New DataColumn("Log_Guid", GetType(Guid)))
        table.Columns.Add(New DataColumn("ControlID", GetType(String)))
        table.Columns.Add(New DataColumn("FocusTimeUTC", GetType(Date)))
        table.Columns.Add(New DataColumn("BlurTimeUTC", GetType(Date)))
        table.Columns.Add(New DataColumn("PageTitle", GetType(String)))
        table.Columns.Add(eventType)

        For Each node In dataNodes
            Dim controlIdWithCategory As String = node.ControlID
            Dim controlIdWithCategoryLength As Integer = controlIdWithCategory.Length
            If controlIdWithCategoryLength > 0 Then
                If controlIdWithCategoryLength > 100 Then
                    controlIdWithCategory = controlIdWithCategory.Substring(0, 100)
                End If

                Dim eventTypeName As String = If(String.IsNullOrEmpty(node.EventType), Nothing, node.EventType)
                Dim type As Object = DBNull.Value
                If Not String.IsNullOrEmpty(eventTypeName) Then type = If(eventTypeName.Length > 100, eventTypeName.Substring(0, 100), eventTypeName)

                Dim pageTitle As String = If(String.IsNullOrEmpty(node.PageTitle), Nothing, node.PageTitle)
                Dim value As Object = DBNull.Value
                If Not String.IsNullOrEmpty(pageTitle) Then value = If(pageTitle.Length > 100, pageTitle.Substring(0, 100), pageTitle)

                ' ToUniversalTime leaves Utc-kind values unchanged but treats Local and
                ' Unspecified values as local time. A client-sent time without a kind is therefore
                ' shifted by the server's offset.
                table.Rows.Add(node.LogGuid, controlIdWithCategory, node.FocusTimeUtc.ToUniversalTime(), node.BlurTimeUtc.ToUniversalTime(), type, value)
            End If
        Next

        ' If every record is skipped or the array is empty, the bulk insert still runs with an
        ' empty table.
        ProjectLogController.InsertBulkAnalyticsInteractionLog(table)
    End Sub

    ''' <summary>
    ''' Returns a redirect to the home page only when there is a wizard and a non-empty message;
    ''' otherwise it returns Nothing and the caller goes on. And evaluates both operands.
    ''' </summary>
    Private Function DoRedirect(completedWizard As WizardSession, formattedMessage As String) As ActionResult

        If completedWizard IsNot Nothing And Not String.IsNullOrEmpty(formattedMessage) Then
            ' The sanitized message has each backslash-quote pair replaced by a single quote. It
            ' is stored in Session for the home page, which is reached with the wizard's log GUID.
            Dim msg As String = HtmlParsing.Sanitize(formattedMessage).Replace("\""", "'")

            Session("RedirectMessage") = msg
            Return Redirect("~/Home/GoToHome?logguid=" + completedWizard.ProjectLog.ToString())
        End If

        Return Nothing
    End Function

    Private Function UserMemberOfGroup(userGuid As Guid, groupGuid As Guid) As Boolean

        Return GroupController.UserMemberOfGroup(userGuid, groupGuid)

    End Function

    ''' <summary>
    ''' Queues the answer-file log update on the thread pool and returns at once. The inner Wait
    ''' blocks only a pool thread, and the caller never sees the update's outcome or exceptions.
    ''' </summary>
    Private Sub SaveAnswerFileLog(answerXml As XDocument, projectLog As Guid, pageGuid As Guid, taskListStateGuid As Guid, tenantKey As Byte(), latitude As Decimal?, longitude As Decimal?)
        Task.Run(Async Function()
                     Await Task.Run(
                        Sub()
                            Controller.ProjectLogController.UpdateAsync(projectLog, answerXml, pageGuid, taskListStateGuid, tenantKey, latitude, longitude).Wait()
                        End Sub)
                 End Function)
    End Sub

    ''' <summary>
    ''' Returns a script result that sends the user home, or Nothing so the action can continue.
    ''' When abortedCheck is set and the wizard has a workflow, it also loads the task-list state
    ''' and returns the abandoned-task message if HasTaskAborted reports it.
    ''' </summary>
    Private Function CheckWizardState(wiz As WizardSession, Optional abortedCheck As Boolean = False) As ActionResult

        If wiz Is Nothing Then
            Trace.TraceWarning("Wizard is missing, redirect to home")
            Return ApplicationSettings.HomePageResultScript(Url.Content("~/"))
        ElseIf abortedCheck Then
            If wiz.Workflow.WorkflowModel.HasWorkflow Then
                Dim taskListStateService = New Data.Service.TaskListStateService()
                Dim taskListState = taskListStateService.GetTaskListState(wiz.Workflow.TaskListStateGuid, UserSettings.TenantKey)
                If HasTaskAborted(taskListState) Then
                    Trace.TraceWarning("Task aborted, redirect to home")
                    Return ApplicationSettings.HomePageResultScript(Url.Content("~/"), Strings.TaskHasBeenAbandoned)
                End If
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' For a repeated action, CurrentRowIndex is stepped from 0 to RepeatResultCount minus 1 before
    ''' each AppendActionResult call. A count of 3 appends for rows 0, 1 and 2, and a count of 0
    ''' appends nothing.
    ''' </summary>
    Private Sub AppendActionResults(runAction As Action, actionResults As StringBuilder, wizardMessages As List(Of Message))
        If runAction.ActionModel.IsRepeated Then
            For runCount As Integer = 0 To runAction.RepeatResultCount - 1
                runAction.CurrentRowIndex = runCount

                AppendActionResult(runAction, actionResults, wizardMessages)
            Next
        Else
            AppendActionResult(runAction, actionResults, wizardMessages)
        End If
    End Sub
End Class

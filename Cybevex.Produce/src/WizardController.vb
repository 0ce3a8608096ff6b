' Serves the question-and-answer wizard of a project group. Index builds the landing view: it
' sends guests and temporary users to log in as the owner of a requested answer file, or rejects
' them with a 401. RenderPage loads the WizardSession kept in ASP.NET session state and calls
' CheckWizardState before it reads any page. It then settles the current page and repeat row and
' either generates the project or hands off to RenderCurrentPage. RenderCurrentPage runs the
' business unit's state extensions. It treats a page index equal to Pages.Count as the finish
' position, where it either shows a finish page with workflow send-to details or generates at
' once.
Imports System.Globalization
Imports System.Net
Imports System.Security.Claims
Imports System.Web
Imports System.Web.Helpers
Imports System.Web.Mvc
Imports ActionResult = System.Web.Mvc.ActionResult
Imports System.Web.Script.Serialization
Imports Talrarix.MvcControllers
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.ExtensionService
Imports Cybevex.Extension.State
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Cybevex.ViewModel.Core
Imports Microsoft.Owin.Security
Imports Microsoft.Security.Application
Imports Newtonsoft.Json

<Authorize>
<ValidateInput(False)>
Partial Public Class WizardController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Sentinel meaning "no current page yet" for CurrentPageIndex. RenderPage also accepts it as a
    ''' repeatIndex, where it selects the first row.
    ''' </summary>
    Const NORMAL_PAGE = -1
    Const REPEAT_PAGE_HEADING = -2

    ' GET: Wizard
    <DuplicateLoginCheck>
    Function Index(id As Guid) As ActionResult
        ' The view model is filled step by step and returned as a partial view at the end, unless
        ' a redirect or a 401 ends the request first.
        Dim vm As New ProjectViewModel
        Dim projectGroup = ProjectGroupController.GetProjectGroup(id, False, CultureInfo.CurrentUICulture.Name)

        ' A group that can't be found by the route id ends the request with the application's home
        ' page result, not an error page.
        If projectGroup Is Nothing Then
            Trace.TraceWarning("Form not found via Id, redirect to home")
            Return ApplicationSettings.HomePageActionResult()

        End If

        ViewBag.HomeMessage = ""
        ViewBag.HomeError = ""
        ' Only one redirect notice is shown per request, and an error wins over a plain message.
        ' Each key is removed once read, so the notice appears only once, and its text is
        ' sanitized before it reaches the view.
        If (Session("RedirectError") IsNot Nothing) Then
            Dim redirectError As String = Session("RedirectError")
            ViewBag.HomeError = HtmlParsing.Sanitize(redirectError)
            Session.Remove("RedirectError")
        ElseIf Session("RedirectMessage") IsNot Nothing Then
            Dim redirectMessage As String = Session("RedirectMessage")
            ViewBag.HomeMessage = HtmlParsing.Sanitize(redirectMessage)
            Session.Remove("RedirectMessage")
        End If

        vm.Name = projectGroup.Name
        ' The help text is HTML-encoded first and only then are CRLF pairs turned into breaks, so
        ' the only markup is the breaks. For example "a<b" CRLF "c" becomes "a&lt;b<br />c". A
        ' lone LF is not converted, and MvcHtmlString stops the view from encoding the text a
        ' second time.
        vm.HelpText = New MvcHtmlString(Server.HtmlEncode(projectGroup.HelpText).Replace(vbCrLf, "<br />"))
        vm.Skin = projectGroup.Skin
        vm.ProjectGroupGuid = id

        vm.IsPortal = ApplicationSettings.PortalMode
        vm.IsPortalSave = ApplicationSettings.PortalSaveMode
        vm.IsWizardMode = ApplicationSettings.WizardMode

        ' When the group's content guid names no project, ProjectType keeps its default value.
        Dim project = ProjectController.GetProject(projectGroup.ContentGuid)
        If project IsNot Nothing Then
            vm.ProjectType = project.ProjectTypeId
        End If

        ' Temporary users never get the home link. Guests can also lose it below when they have no
        ' home page dashboard.
        If UserSettings.IsTemporaryUser Then
            vm.ShowHome = False
        End If

        ' Guests and temporary users never get a sign-out link. The requested answer file or
        ' workflow task then decides whether they must log in again as someone else.
        If UserSettings.IsGuest Or UserSettings.IsTemporaryUser Then
            vm.ShowSignOut = False

            If UserSettings.IsGuest AndAlso ProjectGroupController.GetHomePageDashboard(UserSettings.UserGuid) Is Nothing Then
                vm.ShowHome = False
            End If

            Dim tUser As User = Nothing

            ' AnswerFileId takes precedence over AnswerFileGuid when both are present. A value
            ' that doesn't parse as an integer or guid raises an exception out of the action.
            If Request.QueryString("AnswerFileId") <> "" OrElse Request.QueryString("AnswerFileGuid") <> "" Then
                Dim af As AnswerFile

                If Request.QueryString("AnswerFileId") <> "" Then
                    af = Controller.AnswerFileController.GetAnswerFileNoXml(Integer.Parse(Request.QueryString("AnswerFileId")))
                Else
                    af = Controller.AnswerFileController.GetAnswerFileNoXml(New Guid(Request.QueryString("AnswerFileGuid")))
                End If

                If af IsNot Nothing Then
                    tUser = UserController.GetUser(af.UserGuid)
                    ' The owner of the answer file decides what happens. A different temporary
                    ' owner leads to TempLogin and any other different owner to LogOff, each with
                    ' this request's URL as the return target so the user comes back here. When
                    ' the owner is the current user, the request continues.
                    If tUser.IsTemporaryUser AndAlso UserSettings.UserGuid <> tUser.UserGuid Then
                        ' Login as different temp user
                        Return ApplicationSettings.RedirectScript(Url.Content("~/Account/TempLogin?ReturnURL=" + Server.UrlEncode(Request.RawUrl)), "")
                    ElseIf UserSettings.UserGuid <> tUser.UserGuid Then
                        ' Login as any other user
                        Return ApplicationSettings.RedirectScript(Url.Content("~/Account/LogOff?ReturnUrl=" + Server.UrlEncode(Request.RawUrl)), "")
                    End If
                Else
                    ' An answer file id or guid that matches nothing goes to the Finish page with
                    ' the hasError=nle code.
                    Return ApplicationSettings.RedirectScript(Url.Content("~/wizard/Finish?hasError=nle"), "")
                End If
            Else
                ' A WorkflowId is considered only for guests who gave no answer file parameters.
                ' If the task belongs to a temporary user, they are sent to TempLogin and returned
                ' here afterwards.
                If Request.QueryString("WorkflowId") <> "" AndAlso UserSettings.IsGuest Then
                    tUser = UserController.GetUser(Controller.WorkflowController.WorkflowUserByTaskListStateGuid(Guid.Parse(Request.QueryString("WorkflowId"))))
                    If tUser IsNot Nothing AndAlso tUser.IsTemporaryUser Then
                        ' Temp user should be assigned to a task 
                        Return ApplicationSettings.RedirectScript(Url.Content("~/Account/TempLogin?ReturnURL=" + Server.UrlEncode(Request.RawUrl)), "")
                    End If
                End If
            End If

            ' The guest access check is passed over only when the WorkflowId names a task of
            ' the current user. When the check fails, the OWIN sign-in and the session are both
            ' dropped before the 401 is returned.
            If Not CheckHasAccessGuest(id) AndAlso (String.IsNullOrEmpty(Request.QueryString("WorkflowId")) OrElse Controller.WorkflowController.WorkflowUserByTaskListStateGuid(Guid.Parse(Request.QueryString("WorkflowId"))) <> UserSettings.UserGuid) Then
                Request.GetOwinContext.Authentication.SignOut()
                Session.Abandon()
                Return New HttpUnauthorizedResult()
            End If
        Else
            ' For an ordinary signed-in user, a "NoLogout" claim of any value hides the sign-out
            ' link. The home link is shown either way.
            Dim currentUser = ClaimsPrincipal.Current

            If currentUser.HasClaim(Function(c) c.Type = "NoLogout") Then
                vm.ShowSignOut = False
                vm.ShowHome = True
            Else
                vm.ShowSignOut = True
                vm.ShowHome = True
            End If
        End If

        ' Guests always get an empty list. Other users, temporary users included, get their answer
        ' files for this group, with the run date converted to local time for display.
        If UserSettings.IsGuest Then
            vm.AnswerFiles = New List(Of AnswerFileViewModel)
        Else
            vm.AnswerFiles = (From af In Controller.AnswerFileController.GetAnswerFiles(UserSettings.UserGuid, id)
                             Select New AnswerFileViewModel With {
                                 .Id = af.AnswerFileId,
                                 .InProgress = af.InProgress,
                                 .RunDate = UserSettings.FormatLocalDate(af.RunDateUtc, "", False),
                                 .Description = af.Description}).ToList()
        End If

        ' This branch runs when no listed answer file has the AnswerFileId given in the
        ' query.
        If UserSettings.IsTemporaryUser AndAlso Request.QueryString("AnswerFileId") <> "" AndAlso Not vm.AnswerFiles.Any(Function(af) af.Id = Request.QueryString("AnswerFileId")) Then
            ' This statement checks that the AnswerFileId passed does not exist if that is case the temp user will be logged out and logged into the 
            ' business unit of the Answerfile if the temp user is assigned to it
            Dim bu As Guid = UserSettings.BusinessUnit
            ' The business unit is read before LogOffUser runs, so the redirects below use the
            ' business unit of the session that is being ended.
            LogOffUser()

            Dim af As AnswerFile = Controller.AnswerFileController.GetAnswerFileNoXml(Integer.Parse(Request.QueryString("AnswerFileId")))
            ' The numeric business unit identifier forms the "/b/{id}/" prefix of the redirect
            ' paths.
            Dim buId As Integer = BusinessUnitController.GetBusinessUnit(bu).IdentifyBusinessUnit

            If af IsNot Nothing Then
                Dim tUser As User = UserController.GetUser(af.UserGuid)
                If tUser.IsTemporaryUser Then
                    ' Re-requests this same page under the business unit prefix. For example
                    ' "~/wizard/Index/x" with query "AnswerFileId=7" and identifier 12 becomes
                    ' "~/b/12/wizard/Index/x?AnswerFileId=7".
                    Return ApplicationSettings.RedirectScript(Url.Content($"~/b/{buId}/{Request.AppRelativeCurrentExecutionFilePath.TrimStart("~"c, "/"c)}?{Request.QueryString}"), "")
                End If
            Else
                ' An answer file id that matches nothing goes to the business unit's Finish page
                ' with the hasError=nle code.
                Return ApplicationSettings.RedirectScript(Url.Content($"~/b/{buId}/wizard/Finish?hasError=nle"), "")
            End If
        End If

        Return PartialView(vm)
    End Function

    ''' <summary>
    ''' pageIndex and repeatIndex are optional navigation targets. gen asks for project generation
    ''' instead of a page, and logGuid selects the wizard session entry. latitude and longitude are
    ''' passed to generation unchanged as text.
    ''' </summary>
    Function RenderPage(pageIndex As Integer?, repeatIndex As Integer?, gen As Boolean?, logGuid As Guid, logRenderPage As Boolean, latitude As String, longitude As String, Optional scrollToTop As Boolean = True) As ActionResult
        Dim wizard As WizardSession = General.GetWizardSession(Session, logGuid.ToString())

        ' A non-Nothing result means the wizard can't continue. It is returned as is, before any
        ' page index is read or changed.
        Dim state = CheckWizardState(wizard, False)
        If state IsNot Nothing Then
            Return state
        End If

        ' A requested index is accepted only when it is the finish position or an existing visible
        ' page. Otherwise the current index stays. With 5 pages, 5 selects the finish position,
        ' and 3 is ignored if page 3 is hidden.
        If pageIndex.HasValue Then
            If pageIndex.Value = wizard.Pages.Count Then
                wizard.CurrentPageIndex = pageIndex.Value
            ElseIf pageIndex.Value < wizard.Pages.Count AndAlso wizard.Pages(pageIndex.Value).IsVisible Then
                wizard.CurrentPageIndex = pageIndex.Value
            End If
        Else
            ' With no page requested and no current page yet, NextPage(-1) finds the first page.
            ' If it also returns -1 because no page qualifies, the wizard goes straight to the
            ' finish position.
            If wizard.CurrentPageIndex = NORMAL_PAGE Then
                wizard.CurrentPageIndex = wizard.NextPage(NORMAL_PAGE)
                wizard.CurrentPageRepeatIndex = 0
                If wizard.CurrentPageIndex = NORMAL_PAGE Then
                    wizard.CurrentPageIndex = wizard.Pages.Count
                End If
            End If
        End If

        ' The Count check short-circuits, so Pages is never indexed at the finish position. A
        ' repeat index is kept only on repeated pages: -1 or a missing value selects row 0, and an
        ' index at or past Rows.Count leaves the previous row. Every other page gets row 0.
        If wizard.CurrentPageIndex < wizard.Pages.Count AndAlso wizard.Pages(wizard.CurrentPageIndex).PageModel.IsRepeated Then
            If repeatIndex.HasValue Then
                If repeatIndex.Value = NORMAL_PAGE Then
                    wizard.CurrentPageRepeatIndex = 0
                ElseIf repeatIndex.Value < wizard.Pages(wizard.CurrentPageIndex).Rows.Count Then
                    wizard.CurrentPageRepeatIndex = repeatIndex.Value
                End If
            Else
                wizard.CurrentPageRepeatIndex = 0
            End If
        Else
            wizard.CurrentPageRepeatIndex = 0
        End If

        ' When gen is set, generation uses the coordinates sent by the client. Otherwise the page
        ' is rendered as a navigation, so the step list is rebuilt with its validation flag set.
        If gen.HasValue AndAlso gen.Value Then
            Return GenerateProjectResult(wizard, latitude, longitude)
        Else
            Return RenderCurrentPage(wizard, True, scrollToTop:=scrollToTop, logRenderPage:=logRenderPage)
        End If
    End Function

    ''' <summary>
    ''' Reads the cookies "&lt;userGuid&gt;_latitude" and "&lt;userGuid&gt;_longitude". Both outputs
    ''' are reset first, so a missing cookie yields Nothing. Parsing uses the invariant culture, so
    ''' "51.5" reads as 51.5 under any UI culture, and a comma decimal raises an exception.
    ''' </summary>
    Private Sub GetLatitudeAndLongitudeFromCookies(ByRef latitude As Decimal?, ByRef longitude As Decimal?)
        latitude = Nothing
        longitude = Nothing
        If System.Web.HttpContext.Current.Request.Cookies(UserSettings.UserGuid.ToString() + "_latitude") IsNot Nothing Then
            Dim cookie As HttpCookie = System.Web.HttpContext.Current.Request.Cookies(UserSettings.UserGuid.ToString() + "_latitude")
            latitude = Decimal.Parse(cookie.Value, System.Globalization.CultureInfo.InvariantCulture)
        End If
        If System.Web.HttpContext.Current.Request.Cookies(UserSettings.UserGuid.ToString() + "_longitude") IsNot Nothing Then
            Dim cookie As HttpCookie = System.Web.HttpContext.Current.Request.Cookies(UserSettings.UserGuid.ToString() + "_longitude")
            longitude = Decimal.Parse(cookie.Value, System.Globalization.CultureInfo.InvariantCulture)
        End If
    End Sub

    ''' <summary>
    ''' Builds and returns the page view model. It also covers the finish position, where it may
    ''' generate the project instead. Every path that reaches the end of the finish or normal-page
    ''' handling clears wizard.LastValidationMessage.
    ''' </summary>
    Private Function RenderCurrentPage(wizard As WizardSession, isPageNav As Boolean, Optional showSavedMessage As Boolean = False, Optional scrollToTop As Boolean = True, Optional showTaskCompletedMessage As Boolean = False, Optional logRenderPage As Boolean = False, Optional showTempUserSaveMessage As Boolean = False, Optional hasReassigned As Boolean = False) As ActionResult
        Dim defaultText As String = Resources.Strings.Submit
        Dim currentPage = wizard.CurrentPageIndex
        Dim vm As New PageViewModel(wizard, currentPage, Resources.Strings.Finish)
        Dim hasSaveProvider = False

        ' states starts empty, so states.Count below is still usable when GetStates throws and
        ' the outer Catch handles the error.
        Dim states As New List(Of StateExtension)
        Try
            ' All state extensions write into one shared writer. If any one of them asks for
            ' standard save, hasSaveProvider is set. An extension that throws adds an error
            ' message carrying its name, and the remaining extensions still run.
            states = Cybevex.ExtensionService.ExtensionService.GetStates(wizard.BusinessUnitGuid)

            If states.Count > 0 Then
                Dim stateProps As New StateProperties(wizard, Nothing)

                Using htmlWriter As New System.IO.StringWriter
                    For Each state In states
                        Try
                            If state.UseStandardSave(stateProps) Then
                                hasSaveProvider = True
                            End If
                            state.WriteHtml(stateProps, htmlWriter)
                        Catch ex As Exception
                            wizard.AddMessage(New Message($"{state.ExtensionIdentity.Name} Failure: {ex.Message}", MessageLevel.Error))
                        End Try
                    Next

                    ' The collected HTML is JavaScript-encoded so the view can embed it as a
                    ' script string. "''" is the empty script string used when there is nothing to
                    ' show.
                    vm.StateProviderCustomUI = Encoder.JavaScriptEncode(htmlWriter.ToString())
                End Using
            Else
                vm.StateProviderCustomUI = "''"
            End If
        Catch ex As Exception
            wizard.AddMessage(New Message(ex.Message, MessageLevel.Error))
            vm.StateProviderCustomUI = "''"
        End Try

        vm.ShowSavedMessage = showSavedMessage
        vm.ShowTempUserSavedMessage = showTempUserSaveMessage
        vm.ShowTaskCompletedMessage = showTaskCompletedMessage
        vm.HasReassigned = hasReassigned
        ' The page scrolls to the top only when the model state is valid, so a page with
        ' validation errors keeps its scroll position.
        vm.ScrollToTop = scrollToTop And ModelState.IsValid

        ' An index equal to Pages.Count is the finish position, which is past the last real page.
        If currentPage = wizard.Pages.Count Then
            ' A finish page is built when the wizard design shows one, or when a workflow exists
            ' whose next state is not the finish state.
            If wizard.WizardModel.FinishPageVisible OrElse
                (wizard.Workflow.WorkflowModel.HasWorkflow AndAlso Not wizard.Workflow.IsNextStateFinish()) Then

                If wizard.Workflow.WorkflowModel.HasWorkflow Then
                    ' AndAlso binds tighter than OrElse here. The finish page is skipped in favour
                    ' of immediate generation when the relevant next state is in a different
                    ' parallel section from the current state. It is also skipped when that state
                    ' is not finish and the transition hides the finish page. The relevant state
                    ' is the selected state, else the single available state, else the first state
                    ' when all share one parallel section.
                    If (wizard.Workflow.NextSelectedState IsNot Nothing AndAlso
                        (wizard.Workflow.NextSelectedState.WorkflowStateModel.ParallelSectionGuid <> wizard.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid OrElse
                                Not wizard.Workflow.IsNextStateFinish() AndAlso Not vm.WorkflowViewModel.NextStateTransition.StateTransitionModel.FinishPageVisible)) OrElse
                        (wizard.Workflow.AvailableNextStates.Count = 1 AndAlso
                            (wizard.Workflow.AvailableNextStates(0).WorkflowStateModel.ParallelSectionGuid <> wizard.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid OrElse
                                Not wizard.Workflow.IsNextStateFinish() AndAlso Not vm.WorkflowViewModel.NextStateTransition.StateTransitionModel.FinishPageVisible)) OrElse
                        (wizard.Workflow.AllAvailableStatesSameParallel() AndAlso
                            (wizard.Workflow.AvailableNextStates(0).WorkflowStateModel.ParallelSectionGuid <> wizard.Workflow.CurrentState.WorkflowStateModel.ParallelSectionGuid OrElse
                                Not wizard.Workflow.IsNextStateFinish() AndAlso Not vm.WorkflowViewModel.NextStateTransition.StateTransitionModel.FinishPageVisible)) Then

                        Dim latitude As Decimal?
                        Dim longitude As Decimal?
                        ' A Nothing coordinate turns into an empty string through ToString, so
                        ' generation receives "" when the cookie is missing.
                        GetLatitudeAndLongitudeFromCookies(latitude, longitude)

                        Return GenerateProjectResult(wizard, latitude.ToString(), longitude.ToString())
                    End If
                End If

                ' Finish page setup: the step list is rebuilt with the navigation flag, provider
                ' save is hidden, and validation messages are cleared without raising the change
                ' event.
                vm.HasValidationChanged = True
                vm.PageListJson = JsonConvert.SerializeObject(LoadWizardSteps(wizard, True))
                vm.ShowProviderSave = False

                wizard.ClearValidationMessageNoEvent()

                If wizard.Workflow.WorkflowModel.HasWorkflow AndAlso Not wizard.Workflow.IsNextStateFinish() Then
                    Dim transition = vm.WorkflowViewModel.NextStateTransition
                    If transition IsNot Nothing Then
                        ' For a specified user the display text is "Last, First". It uses
                        ' whichever of the two is present when one is blank, and the username when
                        ' both are blank. For example, LastName "L" and FirstName "F" give "L, F",
                        ' and LastName "L" alone gives "L".
                        If transition.StateTransitionModel.SendToType = Design.StateTransitionSendToType.Specified Then
                            Select Case transition.StateTransitionModel.SendTo
                                Case Design.StateTransitionSendTo.User
                                    Dim user = UserController.GetUser(transition.StateTransitionModel.SendToUser, wizard.BusinessUnitGuid)

                                    If user IsNot Nothing Then
                                        Dim address = AddressController.GetUserAddress(user.UserId)

                                        If String.IsNullOrWhiteSpace(address.LastName) AndAlso String.IsNullOrWhiteSpace(address.FirstName) Then
                                            vm.WorkflowViewModel.SendToDisplayText = user.Username
                                        Else
                                            vm.WorkflowViewModel.SendToDisplayText = address.LastName
                                            If Not String.IsNullOrWhiteSpace(address.LastName) AndAlso Not String.IsNullOrWhiteSpace(address.FirstName) Then
                                                vm.WorkflowViewModel.SendToDisplayText &= ", "
                                            End If
                                            vm.WorkflowViewModel.SendToDisplayText &= address.FirstName
                                        End If
                                    Else
                                        ' An unknown user shows the not-found text, and the stored
                                        ' user guid is reset to Guid.Empty.
                                        vm.WorkflowViewModel.SendToDisplayText = Resources.Strings.UserNotFound
                                        ' Clear the invalid guid
                                        transition.StateTransitionModel.SendToUser = Guid.Empty
                                    End If
                                Case Design.StateTransitionSendTo.Group
                                    If transition.StateTransitionModel.SendTo = Design.StateTransitionSendTo.Group Then
                                        Dim currentGroup = Controller.GroupController.GetGroup(transition.StateTransitionModel.SendToGroup, wizard.BusinessUnitGuid)
                                        If currentGroup IsNot Nothing Then
                                            vm.WorkflowViewModel.SendToDisplayText = currentGroup.Name
                                        Else
                                            vm.WorkflowViewModel.SendToDisplayText = Resources.Strings.GroupNotFound
                                            ' Clear the invalid guid
                                            transition.StateTransitionModel.SendToGroup = Guid.Empty
                                        End If
                                    End If
                            End Select
                        ElseIf transition.StateTransitionModel.SendToType = Design.StateTransitionSendToType.Search Then
                            If transition.StateTransitionModel.SendTo = Design.StateTransitionSendTo.Group Then
                                ' Search mode offers every non-system group of the current
                                ' business unit, sorted by name, as the choices.
                                Dim groups = (New GroupService).GetGroups(UserSettings.BusinessUnit).Where(Function(g) Not g.IsSystemGroup).OrderBy(Function(g) g.Name)
                                vm.WorkflowViewModel.NextGroups = groups.Select(Function(g) New Model.SearchResults With {.Id = g.GroupGuid, .Name = g.Name}).ToList()
                            End If
                        ElseIf transition.StateTransitionModel.SendToType = Design.StateTransitionSendToType.QuestionReference Then
                            ' The referenced answer is turned into text, or "" when it is Nothing.
                            ' Group names are then matched exactly, while usernames are compared
                            ' ignoring case. With no match, the view model gets an entry with
                            ' Guid.Empty and the not-found text.
                            If transition.StateTransitionModel.QuestionGuid <> Guid.Empty Then
                                Dim reference = wizard.GetWorkflowQuestionReferenceValue(transition.StateTransitionModel.QuestionGuid, transition.StateTransitionModel.AnswerGuid, Nothing)
                                Dim value As String = String.Empty
                                If reference IsNot Nothing Then
                                    value = reference.ToString()
                                End If
                                If transition.StateTransitionModel.SendTo = Design.StateTransitionSendTo.Group Then
                                    Dim group = (New GroupService).GetGroups(UserSettings.BusinessUnit).Where(Function(gr) gr.Name = value).Select(Function(gr) gr).FirstOrDefault()
                                    If group IsNot Nothing Then
                                        vm.WorkflowViewModel.AssignedGroup = New Model.SearchResults With {
                                            .Id = group.GroupGuid,
                                            .Name = group.Name
                                        }
                                    Else
                                        vm.WorkflowViewModel.AssignedGroup = New Model.SearchResults With {
                                            .Id = Guid.Empty,
                                            .Name = Resources.Strings.GroupNotFound
                                        }
                                    End If
                                ElseIf transition.StateTransitionModel.SendTo = Design.StateTransitionSendTo.User Then
                                    Dim user = (New UserService).GetUsers(UserSettings.BusinessUnit).Where(Function(u) String.Compare(u.Username, value, StringComparison.OrdinalIgnoreCase) = 0).Select(Function(u) u).FirstOrDefault()
                                    If user IsNot Nothing Then
                                        vm.WorkflowViewModel.AssignedUser = New Model.SearchResults With {
                                            .Id = user.UserGuid,
                                            .Name = user.Username
                                        }
                                    Else
                                        vm.WorkflowViewModel.AssignedUser = New Model.SearchResults With {
                                            .Id = Guid.Empty,
                                            .Name = Resources.Strings.UserNotFound
                                        }
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Without a pending workflow step, the finish page offers saving only outside
                    ' both portal modes, for non-guest users, on writable wizards whose design
                    ' allows saving.
                    vm.AnswerFilePromptViewModel.ShowSave = (Not ApplicationSettings.PortalMode AndAlso
                                                            Not ApplicationSettings.PortalSaveMode AndAlso
                                                            Not UserSettings.IsGuest AndAlso
                                                            Not wizard.ReadOnly AndAlso
                                                            wizard.WizardModel.AllowSave)
                End If

                ' The focus entry is logged under the finish page's name from the view model.
                If logRenderPage AndAlso wizard.LogPageTransition Then
                    ProjectLogController.InsertInteractionPageFocus(wizard.ProjectLog, vm.PageName, DateTime.UtcNow)
                End If

                wizard.LastValidationMessage = ""
                Return PartialView("Page", vm)
            End If

            ' With no finish page to show, the project is generated at once from the cookie
            ' coordinates, and the validation message is cleared after generation.
            Dim cookieLatitude As Decimal?
            Dim cookieLongitude As Decimal?
            GetLatitudeAndLongitudeFromCookies(cookieLatitude, cookieLongitude)
            Dim result = GenerateProjectResult(wizard, cookieLatitude.ToString(), cookieLongitude.ToString())
            wizard.LastValidationMessage = ""
            Return result
        End If

        ' On a normal page, save is offered outside portal mode to non-guests. Guests get it too
        ' when temporary-user save is enabled and the business unit holds the matching license
        ' module. In both cases the wizard must be writable and allow saving.
        vm.ShowSave = Not ApplicationSettings.PortalMode AndAlso
                                (Not UserSettings.IsGuest OrElse (wizard.WizardModel.TemporaryUserSaveSettings.IsEnabled() AndAlso LicenseController.HasModule(wizard.BusinessUnitGuid, CybevexModule.TemporaryUserSave))) AndAlso
                                Not wizard.ReadOnly AndAlso
                                wizard.WizardModel.AllowSave

        ' When extensions exist but none uses standard save, and there is no workflow, the
        ' built-in save button is swapped for the provider's save.
        If vm.ShowSave AndAlso Not hasSaveProvider AndAlso states.Count <> 0 AndAlso Not wizard.Workflow.WorkflowModel.HasWorkflow Then
            ' Disable the current save button and use the state save instead
            vm.ShowSave = False
            vm.ShowProviderSave = True
        End If

        ' A navigation marks validation as changed and builds the step list with the flag True. A
        ' plain re-render passes False.
        If isPageNav Then
            vm.HasValidationChanged = True
            vm.PageListJson = JsonConvert.SerializeObject(LoadWizardSteps(wizard, True))
        Else
            vm.PageListJson = JsonConvert.SerializeObject(LoadWizardSteps(wizard, False))
        End If

        ' The focus entry is logged with the name of the page now current.
        If logRenderPage AndAlso wizard.LogPageTransition Then
            ProjectLogController.InsertInteractionPageFocus(wizard.ProjectLog, wizard.Pages(wizard.CurrentPageIndex).PageModel.Name, DateTime.UtcNow)
        End If

        wizard.LastValidationMessage = ""

        Return PartialView("Page", vm)
    End Function
End Class

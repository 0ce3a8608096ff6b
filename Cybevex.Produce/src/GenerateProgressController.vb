Imports System.Web
Imports System.Web.Mvc
Imports ActionResult = System.Web.Mvc.ActionResult
Imports System.Web.SessionState
Imports Talrarix.MvcControllers
Imports Cybevex.Controller
Imports Cybevex.QAWizard

<Authorize>
Public Class GenerateProgressController
    Inherits System.Web.Mvc.Controller

    Function Index(jobGuid As Guid, logGuid As Guid, workflow As String) As ActionResult
        ' No caching and no browser history entry, so each visit or back navigation asks the
        ' server for the current job state again.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetAllowResponseInBrowserHistory(False)

        ViewBag.JobGuid = jobGuid

        If JobController.IsComplete(jobGuid) Then
            ' Outside in-process session mode, the wizard is read back from a copy stored under
            ' the job Guid and put into the session under logGuid. The stored copy is then
            ' removed.
            If Session.Mode <> SessionStateMode.InProc Then
                Dim stream = ProjectController.GetStoredWizard(jobGuid)
                Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                SetWizardSession(Session, logGuid, CType(bf.Deserialize(stream), WizardSession))
                ProjectController.RemoveStoredWizard(jobGuid)
            End If

            ' A missing Preview parameter is Nothing, which VB compares equal to an empty string,
            ' so only a non-empty value chooses the preview finish page.
            If Request.QueryString("Preview") <> "" Then
                Return New RedirectResult("~/WizardSupport/PreviewFinish?JobGuid=" & HttpUtility.UrlEncode(jobGuid.ToString))
            Else
                ' Every query value is URL-encoded; False makes this a temporary redirect rather
                ' than a permanent one.
                Return New RedirectResult("~/Wizard/Finish?JobGuid=" & HttpUtility.UrlEncode(jobGuid.ToString()) _
                                          & "&portal=" & HttpUtility.UrlEncode(ApplicationSettings.PortalMode.ToString()) _
                                          & "&portalsave=" & HttpUtility.UrlEncode(ApplicationSettings.PortalSaveMode.ToString()) _
                                          & "&wizardmode=" & HttpUtility.UrlEncode(ApplicationSettings.WizardMode.ToString()) _
                                          & "&groupID=" & HttpUtility.UrlEncode(Request.QueryString("groupID")) _
                                          & "&workflow=" & HttpUtility.UrlEncode(Request.QueryString("Workflow")) _
                                          & "&logGuid=" & HttpUtility.UrlEncode(Request.QueryString("logGuid")), False)
            End If

        Else
            Dim wiz = GetWizardSession(Session, logGuid.ToString)
            ' Without a wizard in the session for this logGuid there is nothing to describe, so
            ' the user goes to the home page.
            If wiz Is Nothing Then
                Return ApplicationSettings.HomePageActionResult
            End If

            ' With a workflow, the text shown is the submitting text of the current state's
            ' transition to the next selected state. Otherwise it is the wizard's generating text
            ' with its references evaluated.
            If Not String.IsNullOrEmpty(workflow) Then
                Dim transition = wiz.Workflow.CurrentState.Transitions.Find(Function(t) t.StateId = wiz.Workflow.NextSelectedState.Id)
                ViewBag.CurrentlyCreating = transition.StateTransitionModel.SubmittingText
            Else
                ViewBag.CurrentlyCreating = AnswerExpressionBuilder.EvaluateValidReferences(wiz.WizardModel.GeneratingText, wiz, Nothing, False)
            End If
            Return View()
        End If
    End Function

    <HttpGet>
    Public Function CheckStatus(jobGuid As Guid) As ActionResult
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        Response.Cache.SetAllowResponseInBrowserHistory(False)

        ' Answers "1" when the job is complete and "0" otherwise, as uncached plain text that a
        ' page script can check.
        If JobController.IsComplete(jobGuid) Then
            Return New ContentResult With {.Content = "1", .ContentType = "text/plain"}
        Else
            Return New ContentResult With {.Content = "0", .ContentType = "text/plain"}
        End If

    End Function
End Class

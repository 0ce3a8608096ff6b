' Finds the requested form by folder and name for the current user, prepares a wizard session for
' it from the query string and posted fields, and redirects the browser to the wizard page. If the
' user's own lookup fails and they are not a guest, a guest lookup is tried when the business
' unit's license allows anonymous users. Unless the request already carries a LogGuid, a project
' log row is inserted, or a fresh id is made if preparation returned no session. The session is
' stored under that id before the redirect.
Imports System.Web.Mvc
Imports Cybevex.Controller
Imports Cybevex.Extension
Imports Cybevex.Model
Imports Talrarix.MvcControllers
Imports System.Threading.Tasks
Imports System.Web

<Authorize>
<ValidateInput(False)>
Public Class FormController
    Inherits System.Web.Mvc.Controller

    Public Async Function Index(folder As String, form As String, Optional flag As String = "") As Task(Of ActionResult)
        ' Any flag value, including this one, leaves the rest of the method unchanged.
        Select Case flag.ToLower
            Case "bypassskincache"
                'Do nothing. Handled in the wsfed controller when setting up the request stream
        End Select

        Dim wizardGuid As Guid
        Dim prj = ProjectGroupController.GetProjectGroupByFolderAndName(UserSettings.UserGuid, folder, form)

        If prj Is Nothing AndAlso Not UserSettings.IsGuest AndAlso LicenseController.GetLicense(UserSettings.BusinessUnit).AllowsAnonymousUsers Then
            prj = ProjectGroupController.GetProjectGroupByFolderAndNameGuest(UserSettings.BusinessUnit, folder, form)
        End If

        ' A guest who cannot reach the form is signed out and their session dropped, so they get a
        ' 401 instead of the 404 a signed-in user gets.
        If prj Is Nothing Then
            If UserSettings.IsGuest Then
                Request.GetOwinContext().Authentication.SignOut()
                Session.Abandon()
                Return New HttpUnauthorizedResult()
            Else
                Return New HttpNotFoundResult()
            End If
        End If

        Dim wizardSession = WizardPreparer.PrepareWizard(prj.ProjectGroupGuid, Request.QueryString, Request.Form)
        Dim logGuid = ""
        ' A valid LogGuid in the query reuses that log id. No row is inserted and logGuid stays
        ' empty, because the id already travels in the redirected query.
        If (Request.QueryString("LogGuid") <> "" AndAlso Guid.TryParse(Request.QueryString("LogGuid"), wizardGuid)) Then
            If wizardSession IsNot Nothing Then
                wizardSession.ProjectLog = wizardGuid
            End If
        Else
            If wizardSession IsNot Nothing Then
                wizardGuid = wizardSession.ProjectLog
                ' The task state stays Guid.Empty unless the wizard's workflow model has a
                ' workflow.
                Dim taskState = Guid.Empty
                If wizardSession.Workflow.WorkflowModel.HasWorkflow Then
                    taskState = wizardSession.Workflow.TaskListStateGuid
                End If

                Dim loginTime As DateTime? = Nothing
                Dim longLat = AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(loginTime)
                Await ProjectLogController.InsertAsync(New ProjectLog With {
                .LogGuid = wizardGuid,
                .StartTimeUtc = DateTime.UtcNow,
                .ProjectGroupGuid = wizardSession.ProjectGroupGuid,
                .UserGuid = UserSettings.UserGuid,
                .ActionListStateId = taskState,
                .RunID = wizardSession.Variables.RunId,
                .LoginTimeUtc = loginTime,
                .Latitude = longLat.Item1,
                .Longitude = longLat.Item2
                }, True)
            Else
                ' No log row is written without a session, but the new id still keys the session
                ' store and the redirect.
                wizardGuid = Guid.NewGuid
            End If

            logGuid = "&logGuid=" & HttpUtility.UrlEncode(wizardGuid.ToString())
        End If

        SetWizardSession(Session, wizardGuid, wizardSession)
        ' Request.Url.Query keeps its leading "?". For example, "?a=1" with a prepared session and
        ' log id g gives "~/wizard/{id}/?a=1&prepared=true&logGuid=g", and an empty query gives
        ' "~/wizard/{id}/?prepared=true&logGuid=g".
        Return Redirect("~/wizard/" & HttpUtility.UrlPathEncode(prj.ProjectGroupGuid.ToString()) & "/" & If(String.IsNullOrEmpty(Request.Url.Query), "?", Request.Url.Query & "&") & "prepared=" & HttpUtility.UrlEncode(If(wizardSession Is Nothing, "false", "true")) & logGuid)
    End Function

End Class

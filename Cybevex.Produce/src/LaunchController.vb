Imports System.Web
Imports System.Web.Mvc
Imports ActionResult = System.Web.Mvc.ActionResult
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Talrarix.MvcControllers

''' <summary>
''' Request validation is turned off for every action here, so query and form values containing
''' markup reach WizardPreparer unchanged.
''' </summary>
<ValidateInput(False)>
<Authorize()>
Public Class LaunchController
    Inherits System.Web.Mvc.Controller

    Function Index(id As String) As ActionResult
        ' The raw query string is checked rather than the bound id, so a missing or empty id
        ' throws ArgumentException.
        If String.IsNullOrEmpty(Request.QueryString("id")) Then
            Throw New ArgumentException("ID is a required url parameter")
        End If

        Return View()
    End Function

    Async Function Launching(id As Guid) As Task(Of ActionResult)
        ' A request that already names a workflow skips preparation, guest checks and logging, and
        ' is sent on with its query unchanged.
        If Not String.IsNullOrEmpty(Request.QueryString("workflowid")) Then
            Return Redirect("~/wizard/" & HttpUtility.UrlPathEncode(id.ToString()) & "/" & Request.Url.Query)
        End If

        ' A guest without access to this project group is signed out and sent to login, returning
        ' here afterwards.
        If UserSettings.IsGuest AndAlso Not Controller.ProjectGroupController.HasAccess(id, UserSettings.UserGuid) Then
            Request.GetOwinContext().Authentication.SignOut()
            Session.Abandon()
            Return ApplicationSettings.RedirectScript(Url.Content("~/Account/Login?ReturnURL=" & Server.UrlEncode(Request.RawUrl)), "")
        End If

        Dim wizardSession = WizardPreparer.PrepareWizard(id, Request.QueryString, Request.Form)

        Dim logGuidParam = ""
        Dim logGuid As Guid
        ' With a valid LogGuid in the query no log row is written and logGuidParam stays empty,
        ' since the forwarded query already carries it; without one, a prepared session gets its
        ' log inserted and a missing session gets a fresh guid.
        If Request.QueryString("LogGuid") <> "" AndAlso Guid.TryParse(Request.QueryString("LogGuid"), logGuid) Then
            If wizardSession IsNot Nothing Then
                wizardSession.ProjectLog = logGuid
            End If
        ElseIf wizardSession IsNot Nothing Then
            logGuid = wizardSession.ProjectLog
            Dim stateID As Guid = Guid.Empty
            ' stateID stays Guid.Empty when the workflow model has no workflow.
            If wizardSession.Workflow.WorkflowModel.HasWorkflow Then
                stateID = wizardSession.Workflow.TaskListStateGuid
            End If

            Dim loginTimeUtc As Date? = Nothing
            Dim location = AnalyticsDeviceLogDataHelper.GetAnalyticsDeviceLogData(loginTimeUtc)

            Await Controller.ProjectLogController.InsertAsync(New ProjectLog() With {
                .LogGuid = logGuid,
                .StartTimeUtc = Date.UtcNow,
                .ProjectGroupGuid = wizardSession.ProjectGroupGuid,
                .UserGuid = UserSettings.UserGuid,
                .ActionListStateId = stateID,
                .RunID = wizardSession.Variables.RunId,
                .LoginTimeUtc = loginTimeUtc,
                .Latitude = location.Item1,
                .Longitude = location.Item2
                }, True)
            logGuidParam = "&logGuid=" & HttpUtility.UrlEncode(logGuid.ToString())
        Else
            logGuid = Guid.NewGuid()
            logGuidParam = "&logGuid=" & HttpUtility.UrlEncode(logGuid.ToString())
        End If
        ' The session is stored under logGuid even when preparation returned Nothing.
        SetWizardSession(Session, logGuid, wizardSession)

        ' For example, query "?a=1" with a prepared session and no LogGuid becomes
        ' "~/wizard/{id}/?a=1&prepared=true&logGuid={guid}".
        Return Redirect("~/wizard/" & HttpUtility.UrlPathEncode(id.ToString()) & "/" & Request.Url.Query & "&prepared=" & HttpUtility.UrlEncode(If(wizardSession Is Nothing, "false", "true")) & logGuidParam)
    End Function
End Class

Imports System.Web.Mvc
Imports Talrarix.MvcControllers
Imports Cybevex.Controller

Partial Public Class HomeController
    ''' <summary>
    ''' The home page (the default route and the "Index" redirects land here): the user's forms with the
    ''' recently used ones, the workflow tasks assigned to the user and to the user's groups, and the last form the user left unfinished.
    ''' </summary>
    <HttpGet()>
    <DuplicateLoginCheck()>
    Function Index(Optional searchTerm As String = Nothing) As ActionResult
        Dim userGuid = UserSettings.UserGuid
        Dim vm As New HomeViewModel With {
            .SearchTerm = searchTerm,
            .Projects = ProjectGroupController.GetProjectGroupsFolderList(userGuid, searchTerm),
            .RecentProjects = ProjectGroupController.GetRecent(userGuid, searchTerm),
            .TaskListResults = GetWorkflowList(Nothing, userGuid).ToList(),
            .TaskListResultsForGroup = GetWorkflowListForGroup(Nothing, userGuid).ToList(),
            .ShowContinueAlert = Not UserSettings.IsGuest AndAlso ProjectLogController.GetLastUnfinished(userGuid) <> Guid.Empty,
            .ShowAnswerFiles = Not UserSettings.IsGuest,
            .ShowDocuments = Not UserSettings.IsGuest
        }
        Return View(vm)
    End Function
End Class

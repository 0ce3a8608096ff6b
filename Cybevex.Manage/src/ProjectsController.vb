Imports System.Net.Http
Imports System.Security.Principal
Imports System.Web
Imports Cybevex.Common.Web
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class ProjectsController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Fetches the caller's projects with fixed arguments (ProjectType.None and empty strings) and
    ''' can narrow them to projects the caller may edit.
    ''' </summary>
    Public Function [Get](editableOnly As Boolean) As ProjectCollection
        Dim projects = Controller.ProjectController.GetProjects(UserGuid(HttpContext.Current.User), ProjectType.None, "", True, "")

        'Only return editable projects
        If editableOnly Then
            Dim editableProjects As New ProjectCollection()
            ' Folders are those the user is assigned to within their business unit.
            Dim folders = ContentFolderController.GetContentFoldersByUser(BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User)), UserGuid(HttpContext.Current.User))

            'Only add project if the user is assigned to the folder for that project
            For Each project In projects
                ' Projects without a folder are always kept; the others are kept only if their
                ' folder is in the user's list. Guid.Empty is just a fallback, since HasValue was
                ' already checked.
                If Not project.FolderGuid.HasValue OrElse Not folders.FirstOrDefault(Function(x) x.FolderGuid = If(project.FolderGuid, Guid.Empty)) Is Nothing Then
                    editableProjects.Add(project)
                End If
            Next

            Return editableProjects
        End If

        Return projects
    End Function
End Class

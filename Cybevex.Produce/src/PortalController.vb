Imports Cybevex.Controller
Imports Talrarix.MvcControllers
Imports System.Web.Mvc

''' <summary>
''' Renders the portal index view with the current user's project list, dropping each project whose
''' name equals that of the entry just before it.
''' </summary>
<Authorize>
Public Class PortalController
    Inherits System.Web.Mvc.Controller

    Public Function Index() As ActionResult
        Dim projects = DataBinding.BindProjectList(UserSettings.UserGuid, "", "Name")

        For i = projects.Count - 1 To 1 Step -1
            If projects(i).Name = projects(i - 1).Name Then
                projects.RemoveAt(i)
            End If
        Next

        Return View(projects)
    End Function
End Class

Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports Cybevex.Common.Web
Imports Cybevex.Controller

''' <summary>
''' Handles locking and unlocking a project for the current user.
''' </summary>
<DesignPermissions>
Public Class ProjectLockController
    Inherits System.Web.Http.ApiController

    Public Function [Get](id As Guid) As String
        ' Returns whatever string TryLockProject gives for the caller; this action adds no logic
        ' of its own.
        Dim projectVersionComment As String = ProjectController.TryLockProject(id, UserGuid(HttpContext.Current.User))
        Return projectVersionComment
    End Function

    ''' <summary>
    ''' Unlocks first, then deletes each listed template edit. A null body list skips the deletes,
    ''' and the unlock still happens.
    ''' </summary>
    Public Function [Post](id As Guid, projectVersionComment As String, forceUnlock As Boolean, <Web.Http.FromBody()> templateEditGuids As List(Of Guid)) As HttpResponseMessage
        UnlockProject(id, projectVersionComment, forceUnlock)

        If templateEditGuids IsNot Nothing Then
            For Each template In templateEditGuids
                TemplateEditController.Delete(template)
            Next
        End If

        Return New HttpResponseMessage(HttpStatusCode.OK)
    End Function

    ''' <summary>
    ''' Same unlock as Post but without template edit cleanup.
    ''' </summary>
    Public Function [Delete](id As Guid, projectVersionComment As String, forceUnlock As Boolean) As HttpResponseMessage
        UnlockProject(id, projectVersionComment, forceUnlock)
        Return New HttpResponseMessage(HttpStatusCode.OK)
    End Function

    Private Sub UnlockProject(id As Guid, projectVersionComment As String, forceUnlock As Boolean)
        ' The caller's user guid and forceUnlock are passed to the unlock.
        ProjectController.UnlockProject(id, projectVersionComment, UserGuid(HttpContext.Current.User), forceUnlock)
    End Sub
End Class

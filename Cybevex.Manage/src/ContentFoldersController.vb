' Lists content folders of the caller's business unit. The editableOnly flag chooses between two
' controller queries, and both receive the business unit and the user id.
Imports System.Web
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class ContentFoldersController
    Inherits ApiController

    Public Function [Get](ByVal editableOnly As Boolean) As ContentFolderCollection
        Dim businessUnitId As Guid = BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid)

        If editableOnly Then
            Return ContentFolderController.GetContentFoldersByUser(businessUnitId, HttpContext.Current.User.UserGuid)
        End If

        Return ContentFolderController.GetContentFolders(businessUnitId, HttpContext.Current.User.UserGuid)
    End Function
End Class

' Returns, for an action type id, the list of available documents from the shared controller,
' behind the design-permission check.
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class ActionAvailableDocumentsController
    Inherits ApiController

    Public Function [Get](ByVal actionTypeId As Guid) As List(Of ActionAvailableDocument)
        Return ActionAvailableDocumentController.GetActionDocuments(actionTypeId)
    End Function
End Class

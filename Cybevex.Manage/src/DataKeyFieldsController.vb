' Web API GET endpoint that returns the key fields stored for the given data object, unchanged.
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class DataKeyFieldsController
    Inherits ApiController

    Public Function [Get](dataObjectGuid As Guid) As List(Of KeyField)
        Return KeyFieldController.GetKeyFields(dataObjectGuid)
    End Function

End Class

' Web API GET endpoint that returns the data objects belonging to one data service, passed through
' as they are.
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class DataObjectsController
    Inherits ApiController

    Public Function [Get](dataServiceGuid As Guid) As DataObjectCollection
        Return DataObjectController.GetDataObjects(dataServiceGuid)
    End Function

End Class

Imports Cybevex.Common.Web
Imports Cybevex.Model

<DesignPermissions>
Public Class RoutingElementTypesController
    Inherits System.Web.Http.ApiController

    Public Function [Get](routingTypeId As Guid) As RoutingElementTypeCollection
        ' Returns the element types for the given routing type as the lower layer gives them, with
        ' no business unit filtering here.
        Return Cybevex.Controller.RoutingElementTypeController.GetRoutingElementTypes(routingTypeId)
    End Function
End Class

' Returns the input types available for the given custom question id, taken straight from the
' custom question controller.
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class CustomQuestionInputTypesController
    Inherits ApiController

    Public Function [Get](ByVal customQuestionId As Guid) As RoutingElementTypeCollection
        Return CustomQuestionController.GetCustomQuestionInputTypeList(customQuestionId)
    End Function
End Class

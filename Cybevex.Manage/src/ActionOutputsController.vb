' Returns the outputs listed for the given action type, passing the id straight to the shared
' controller; design permission is required.
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class ActionOutputsController
    Inherits ApiController

    Public Function [Get](ByVal actionTypeId As Guid) As List(Of ActionOutput)
        Return ActionOutputController.GetActionOutputs(actionTypeId)
    End Function
End Class

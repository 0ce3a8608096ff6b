' Returns the output types defined for the given custom question id, passed straight through to
' the custom question controller.
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class CustomQuestionOutputTypesController
    Inherits ApiController

    Public Function [Get](ByVal customQuestionId As Guid) As List(Of CustomQuestionOutput)
        Return CustomQuestionController.GetCustomQuestionOutputTypeList(customQuestionId)
    End Function
End Class

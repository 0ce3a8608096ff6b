' Returns the categories of the calling user's business unit, resolving that unit from the user id
' on every request.
Imports System.Web
Imports System.Web.Http
Imports Cybevex.Controller
Imports Cybevex.Model

<DesignPermissions>
Public Class CategoriesController
    Inherits ApiController

    Public Function [Get]() As CategoryCollection
        Return CategoryController.GetCategories(BusinessUnitController.GetBusinessUnitForUser(HttpContext.Current.User.UserGuid))
    End Function
End Class

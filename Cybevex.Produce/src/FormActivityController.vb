Imports Talrarix.MvcControllers
Imports Cybevex.Controller

Imports System.Web.Mvc
Imports System.Web
Imports Talrarix.Model.Apis

''' <summary>
''' Empty MVC controller that only requires an authenticated user.
''' </summary>
<Authorize()>
Public Class FormActivityController
    Inherits System.Web.Mvc.Controller

End Class

Imports System.Web
Imports Talrarix.Model.Apis
Imports Cybevex.Common.Web

<DesignPermissions>
Public Class SettingsController
    Inherits System.Web.Http.ApiController

    Public Function [Get]() As Settings
        Dim businessUnit = Cybevex.Controller.BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User))
        Return New Settings() With {
            .EnableCommentsPurge = Cybevex.Controller.GlobalOptionsController.GetEnableCommentsPurge(businessUnit, False)
        }
    End Function
End Class

Imports System.Web
Imports Talrarix.Model.Apis
Imports Cybevex.Common.Web

<DesignPermissions>
Public Class SettingsController
    Inherits System.Web.Http.ApiController

    Public Function [Get]() As Talrarix.Model.Apis.Settings
        Dim businessUnit = Cybevex.Controller.BusinessUnitController.GetBusinessUnitForUser(UserGuid(HttpContext.Current.User))
        ' Returns one setting, the comments purge flag, for the caller's business unit, passing
        ' False as the second argument.
        Return New Talrarix.Model.Apis.Settings() With {
            .EnableCommentsPurge = Cybevex.Controller.GlobalOptionsController.GetEnableCommentsPurge(businessUnit, False)
        }
    End Function
End Class

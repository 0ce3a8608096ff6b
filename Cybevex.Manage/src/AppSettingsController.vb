' Returns a JSON object with the keys helpUrl and enableOfficeEdit. The settings class is named in
' full because, inside this class, its bare name would mean this API controller.
Imports System.Web.Http
Imports Cybevex.Controller
Imports Newtonsoft.Json.Linq

<DesignPermissions>
Public Class AppSettingsController
    Inherits ApiController

    <HttpGet>
    Public Function [Get]() As JObject
        Return New JObject() From {
            {"helpUrl", Cybevex.Controller.AppSettingsController.HelpURL()},
            {"enableOfficeEdit", Cybevex.Controller.AppSettingsController.EnableDesignOfficeEdit()}
        }
    End Function
End Class

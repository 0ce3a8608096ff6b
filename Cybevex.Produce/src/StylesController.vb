Imports System.Web.Mvc
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Cybevex.Produce.Extensions
Imports Talrarix.MvcControllers

Imports System.Web

''' <summary>
''' Serves stylesheets rendered from views to authenticated users. Index returns a plain-text
''' marker, and any unrecognized action is rendered as a CSS view of that name with no content. Skin
''' and ProjectSkin both render the "Skin" view. They feed it the custom CSS of the business unit's
''' tenant skin or of the given project group's skin, or an empty string when that skin has none.
''' byPassCache is passed straight to the skin lookup. ProjectSkin's id must parse as a GUID,
''' otherwise New Guid throws.
''' </summary>
<Authorize()>
Public Class StylesController
    Inherits System.Web.Mvc.Controller

    Function Index() As ActionResult
        Return Content("Styles folder")
    End Function

    Protected Overrides Sub HandleUnknownAction(actionName As String)
        MvcExtensions.CssFromView(Me, actionName, Nothing).ExecuteResult(ControllerContext)
    End Sub

    Function Skin(Optional byPassCache As Boolean = False) As ActionResult
        Dim content = GetMasterCss(byPassCache)
        Return MvcExtensions.CssFromView(Me, "Skin", content)
    End Function

    Function ProjectSkin(Optional ByVal id As String = "00000000-0000-0000-0000-000000000000", Optional byPassCache As Boolean = False) As ActionResult
        Dim content As String = GetProjectCss(New Guid(id), byPassCache)
        Return MvcExtensions.CssFromView(Me, "Skin", content)
    End Function

    Private Shared Function GetMasterCss(byPassCache As Boolean) As String
        Dim skin = SkinController.GetTenantSkin(UserSettings.BusinessUnit, byPassCache)
        If skin.HasCss Then
            Return skin.Css
        End If

        Return String.Empty
    End Function

    Private Shared Function GetProjectCss(ByVal id As Guid, byPasssCache As Boolean) As String
        Dim skin = SkinController.GetProjectGroupSkin(id, byPasssCache)
        If skin.HasCss Then
            Return skin.Css
        End If

        Return String.Empty
    End Function
End Class

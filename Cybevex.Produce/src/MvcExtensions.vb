Imports System.Web.Mvc

Namespace Extensions
    Public Module MvcExtensions
        ''' <summary>
        ''' Renders the controller's view of that name as a style sheet (text/css) with the model; a view
        ''' that does not exist gives 404.
        ''' </summary>
        Public Function CssFromView(controller As System.Web.Mvc.Controller, viewName As String, model As Object) As ActionResult
            Dim found = ViewEngines.Engines.FindPartialView(controller.ControllerContext, viewName)
            If found.View Is Nothing Then Return New HttpNotFoundResult()

            controller.ViewData.Model = model
            Return New CssViewResult With {.ViewName = viewName, .View = found.View, .ViewData = controller.ViewData, .TempData = controller.TempData}
        End Function

        Private Class CssViewResult
            Inherits PartialViewResult

            Public Overrides Sub ExecuteResult(context As ControllerContext)
                context.HttpContext.Response.ContentType = "text/css"
                MyBase.ExecuteResult(context)
            End Sub
        End Class
    End Module
End Namespace

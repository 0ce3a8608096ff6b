Imports System.Web.Mvc

''' <summary>
''' Controller for the home page
''' </summary>
Public Class HomeController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Redirects to the default page
    ''' </summary>
    <HttpGet()>
    Public Function Index() As ActionResult
        ' The home route has no view; it sends the browser to the Web Forms main page.
        Return New RedirectResult("~/Default.aspx")
    End Function
End Class

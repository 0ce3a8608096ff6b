' Registers one global MVC filter that handles errors thrown by actions.
Imports System.Web.Mvc

Public Class FilterConfig
    Public Shared Sub RegisterGlobalFilters(ByVal filters As GlobalFilterCollection)
        filters.Add(New HandleErrorAttribute)
    End Sub
End Class

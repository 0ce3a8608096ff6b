Imports System.Web.UI.WebControls

''' <summary>
''' The grid the list pages use: a GridView that shows its rows a page at a time. A page change
''' that the page's code does not handle itself just moves to the chosen page.
''' </summary>
Public Class PagedGridView
    Inherits GridView

    Public Sub New()
        AllowPaging = True
        AddHandler PageIndexChanging, Sub(sender As Object, e As GridViewPageEventArgs)
                                          If Not e.Cancel Then PageIndex = e.NewPageIndex
                                      End Sub
    End Sub
End Class

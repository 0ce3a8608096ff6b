''' <summary>
''' Sets the default page context in the master page on each load.
''' </summary>
Public Class _Default
    Inherits BasePage

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        DirectCast(Master, ManageMaster).SetPageContext(PageContexts.DefaultPage, "")
    End Sub
End Class

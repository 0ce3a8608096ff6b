' During page Init, refreshes cached culture data, then runs the three loaders in order.
Partial Public Class Settings
    Inherits BasePage

#Region "Init"
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        ' Clearing runs first so the loaders that follow read fresh culture information, not
        ' cached values.
        System.Threading.Thread.CurrentThread.CurrentUICulture.ClearCachedData()
        LoadCultures()
        LoadLanguage()
        LoadTimezones()
    End Sub
#End Region

End Class

' Shows the current business unit's folders in a repeater on first load. PrepareName
' JavaScript-encodes each folder name for use inside client script in the markup.
Imports Cybevex.Controller
Imports Cybevex.Model
Imports Microsoft.Security.Application

Public Class SelectFolder
    Inherits BasePage

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        If Not Page.IsPostBack Then
            rpFolders.DataSource = Cybevex.Controller.FolderController.GetFolders(Talrarix.MvcControllers.UserSettings.BusinessUnit)
            rpFolders.DataBind()
        End If
    End Sub

    Public Function PrepareName(folder As Cybevex.Model.Folder) As String
        Return Encoder.JavaScriptEncode(folder.Name)
    End Function
End Class

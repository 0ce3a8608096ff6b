' Two private Settings helpers run a fixed sequence of storage controllers, one encrypting and one
' decrypting, so that answer files, assets, project logs, tasks, project definitions and default
' data change together. Only the project log step is awaited, and it receives the caller's
' optional latitude and longitude. SubPage sets a stylesheet link's visibility from the UI
' culture's text direction.
Imports System.Threading.Tasks
Imports System.Web.UI
Imports Cybevex.Common
Imports Cybevex.Controller
Imports Cybevex.Data.Service
Imports Cybevex.License
Imports Cybevex.Model
Imports Cybevex.Upgrade.Packaging

Partial Public Class Settings
    Inherits BasePage

    ''' <summary>
    ''' Steps run in the listed order; an exception from any step ends the method and leaves every
    ''' later store unprocessed.
    ''' </summary>
    Private Async Function EncryptDatabaseAsync(latitude As Decimal?, longitude As Decimal?) As Task
        ' Encrypt
        AnswerFileController.EncryptAnswerFiles()
        AssetStorageController.EncryptAssets()
        Await ProjectLogController.EncryptProjectLogAsync(latitude, longitude)
        ' Get Tasks
        Dim stateController As New TaskListStateService
        stateController.EncryptTasks()
        ProjectController.EncryptProjectDefinitions()
        DataServiceController.EncryptDefaultData()
    End Function

    ''' <summary>
    ''' Follows the same order as encryption, passing True to four of the six calls.
    ''' </summary>
    Private Async Function DecryptDatabaseAsync(latitude As Decimal?, longitude As Decimal?) As Task
        ' Decrypt
        AnswerFileController.DecryptAnswerFiles(True)
        AssetStorageController.DecryptAssets()
        Await ProjectLogController.DecryptProjectLogAsync(latitude, longitude, True)
        ' Get Tasks
        Dim stateController As New TaskListStateService
        stateController.DecryptTasks(True)
        ProjectController.DecryptProjectDefinitions(True)
        DataServiceController.DecryptDefaultData()

    End Function

End Class

Public Class SubPage
    Inherits MasterPage

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Recomputed on every load, so a right-to-left culture such as Arabic shows the link and a
        ' left-to-right culture hides it.
        lnkStylesRtl.Visible = Threading.Thread.CurrentThread.CurrentUICulture.TextInfo.IsRightToLeft
    End Sub
End Class

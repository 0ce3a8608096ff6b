' Property bag that a finish page reads. It carries visibility flags for its sections, project and
' document details, download and restart options, workflow and failure texts, and
' interaction-logging settings. It holds no logic; callers set the flags to choose which outcome
' the page shows.
Imports Cybevex.Model

Public Class FinishViewModel
    ''' <summary>
    ''' Header, logout and go-home start visible, and the caller must clear them to hide them. Flags
    ''' without an initializer start False.
    ''' </summary>
    Public Property HeaderVisible As Boolean = True
    Public Property LogoutVisible As Boolean = True
    Public Property GoHomeVisible As Boolean = True
    Public Property ShowWorkflow As Boolean
    Public Property ErrorOccurredVisible As Boolean
    Public Property ExpiredContentVisible As Boolean
    Public Property ActionFailedVisible As Boolean
    Public Property DocFinishVisible As Boolean
    Public Property WorkflowFinishVisible As Boolean
    Public Property WorkflowDoneVisible As Boolean
    Public Property ProjectName As String
    Public Property DefaultTitle As String
    Public Property PostGenerateText As String
    Public Property AllowRestart As Boolean
    Public Property FileSummaryHeading As String
    Public Property JobGuid As Guid
    Public Property CreatedDocuments As DocumentCollection
    Public Property DownloadCount As Integer
    Public Property ActionFailedText As String
    Public Property WorkflowMessage As String
    Public Property GoogleAnalyticsCode As String
    Public Property ProjectData As String
    Public Property PageTitle As String
    Public Property CustomUIText As String
    ''' <summary>
    ''' Downloads are allowed unless the caller turns them off.
    ''' </summary>
    Public Property AllowDocumentDownload As Boolean = True
    Public Property ActionTroubleshootingText As String
    Public Property ErrorMessageVisible As Boolean
    Public Property LogInteractions As Boolean = False
    Public Property LogGuid As Guid

End Class

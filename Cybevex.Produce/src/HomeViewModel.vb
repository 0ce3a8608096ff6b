' Carries the home page's data: task lists for the user and their groups, project lists,
' visibility flags and the search term.
Imports Cybevex.Data.Service

Public Class HomeViewModel
    Public Property SearchTerm As String
    Public Property ShowContinueAlert As Boolean
    Public Property TaskListResults As List(Of TaskListResult)
    Public Property TaskListResultsForGroup As List(Of TaskListResult)
    Public Property Projects As List(Of Model.ProjectListItem)
    Public Property RecentProjects As List(Of Model.ProjectListItem)
    Public Property ShowAnswerFiles As Boolean
    Public Property ShowDocuments As Boolean
    Public Property ShowContacts As Boolean
    Public Property ShowActive As Boolean
    Public Property ShowDueDateColumn As Boolean
    Public Property ShowDueDateColumnForGroup As Boolean
    Public Property GoogleAnalyticsCode As String
    Public ReadOnly Property ShowRecent As Boolean
        Get
            ' With 11 projects and one recent project this is True. With 10 projects it is False
            ' regardless of recents.
            Return RecentProjects.Count > 0 AndAlso Projects.Count > 10
        End Get
    End Property
End Class

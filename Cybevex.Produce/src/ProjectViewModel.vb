' These are plain property bags that carry a project's display settings and its answer files to a
' view. They hold no logic, and ShowHome is the only flag that starts as True; the other flags
' default to False.
Imports Cybevex.Model
Imports System.Web.Mvc

Public Class ProjectViewModel
    Public Property Name As String
    Public Property HelpText As MvcHtmlString
    Public Property AnswerFiles As List(Of AnswerFileViewModel)
    Public Property IsWizardMode As Boolean
    Public Property IsPortal As Boolean
    Public Property IsPortalSave As Boolean
    Public Property ShowSignOut As Boolean
    Public Property ShowHome As Boolean = True

    Public Property Skin As Skin
    Public Property ProjectGroupGuid As Guid
    Public Property ProjectType As ProjectType

End Class

Public Class AnswerFileViewModel
    Public Property Id As Integer
    ''' <summary>
    ''' RunDate is held as text, so the code that fills it decides the date format.
    ''' </summary>
    Public Property RunDate As String
    Public Property InProgress As Boolean
    Public Property Description As String
End Class

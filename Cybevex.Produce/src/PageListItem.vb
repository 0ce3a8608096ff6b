' Property bag for one page entry, holding its name, string index, repeat index and several state
' flags.
Imports Cybevex.QAWizard

Public Class PageListItem
  Public Property Name() As String
  Public Property Index() As String
  Public Property IsValid() As Boolean
  Public Property IsCurrentPage() As Boolean
  Public Property RepeatIndex() As Integer
  Public Property IsVisited() As Boolean
  Public Property IsSortable() As Boolean
End Class

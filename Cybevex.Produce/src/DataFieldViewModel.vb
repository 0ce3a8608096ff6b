' Data field question view model that gives its base class values read from the current HTTP
' request's query string: whether the view is a popup, the selected index and the user's filters.
' ErrorMessage turns "[NEW_LINE]" markers in m_DataError into "<br>".
Imports Cybevex.ViewModel.Core
Imports System.Linq
Imports System.Web.Mvc
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports System.Web

Public Class DataFieldViewModel
    Inherits DataFieldQuestionViewModel

    Public Sub New(ByVal questionModel As DatasourceQuestion)
        MyBase.New(questionModel)
    End Sub

    Public Overrides Function IsInPopupWindow() As Boolean
        ' Any non-empty "Data" value counts as a popup; a missing parameter compares equal to ""
        ' in VB, so it gives False.
        Return HttpContext.Current.Request.QueryString("Data") <> ""
    End Function

    Protected Overrides Function GetSelectedIndex() As String
        Return HttpContext.Current.Request.QueryString("SelectedIndex")
    End Function

    Protected Overrides Function GetEnteredUserFilters() As List(Of UserFilter)
        Dim userFilter As New List(Of UserFilter)
        ' KeyFieldValues holds "id*value" entries separated by "|". For "3*abc|5*x*y" this gives
        ' filter 3 = "abc" and filter 5 = "x*y", because only the first "*" splits. Entries
        ' without "*" are skipped, and a missing parameter yields one such empty entry.
        Dim keyFieldValues() As String = If(HttpContext.Current.Request.QueryString("KeyFieldValues"), "").Split("|"c)
        For Each keyField In keyFieldValues
            If keyField.Contains("*") Then
                Dim filterItem As New UserFilter
                filterItem.Id = Convert.ToInt32(keyField.Substring(0, keyField.IndexOf("*"c)))
                filterItem.Value = keyField.Substring(keyField.IndexOf("*"c) + 1)
                userFilter.Add(filterItem)
            End If
        Next
        Return userFilter
    End Function

    Public ReadOnly Property ErrorMessage() As String
        Get
            If Not String.IsNullOrEmpty(m_DataError) Then
                Return m_DataError.Replace("[NEW_LINE]", "<br>")
            Else
                Return ""
            End If
        End Get
    End Property
End Class

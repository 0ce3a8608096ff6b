Imports Cybevex.ViewModel.Core
Imports Cybevex.QAWizard
Imports System.Web

''' <summary>
''' Supplies the base search view model with key field values and a selected index, both read from
''' the current request's query string.
''' </summary>
Public Class DataSearchViewModel
    Inherits DataSearchQuestionViewModel


    Public Sub New(ByVal questionModel As DatasourceQuestion)
        MyBase.New(questionModel)
    End Sub

    Public Overrides Function GetKeyFieldValues() As List(Of KeyFieldValue)
        Dim keyFields As New List(Of KeyFieldValue)
        ' AllKeys can hold Nothing for a bare query value without a name, which is why the key is
        ' null-checked first.
        For Each queryKey In HttpContext.Current.Request.QueryString.AllKeys
            ' A key such as "KeyField_12" yields Id "12" and that parameter's value.
            If queryKey IsNot Nothing AndAlso queryKey.StartsWith("KeyField") Then
                Dim kfv As New KeyFieldValue
                kfv.Id = queryKey.Replace("KeyField_", "")
                ' A repeated parameter comes back comma-joined, so "KeyField_3=a&KeyField_3=b"
                ' gives the value "a,b".
                kfv.Value = HttpContext.Current.Request.QueryString(queryKey)
                keyFields.Add(kfv)
            End If
        Next

        ' The list is empty when no key field parameters are present.
        Return keyFields
    End Function

    ''' <summary>
    ''' Gives Nothing when SelectedIndex is absent.
    ''' </summary>
    Public Overrides Function GetCurrentSelectedIndex() As String
        Return HttpContext.Current.Request.QueryString.Item("SelectedIndex")
    End Function


    Public Property SelectionField As String

    Public ReadOnly Property ErrorMessage() As String
        Get
            If Not String.IsNullOrEmpty(m_DataError) Then
                ' Here lines are joined with " - " rather than <br>, so the text stays plain.
                Return m_DataError.Replace("[NEW_LINE]", " - ")
            Else
                ' An empty string, not Nothing, when there is no error.
                Return ""
            End If
        End Get
    End Property
End Class

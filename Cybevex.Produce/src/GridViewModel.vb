Imports System.Web
Imports Cybevex.QAWizard
Imports Cybevex.ViewModel.Core
Public Class GridViewModel
    Inherits DataGridQuestionViewModel

    Public Property SelectionField As String

    Public Sub New(questionModel As DatasourceQuestion)
        MyBase.New(questionModel)
    End Sub

    Public Overrides Function GetCurrentSelectedIndex() As String
        ' The index is read from the current request's "SelectedIndex" query string value, so it
        ' is Nothing when that parameter is absent.
        Return HttpContext.Current.Request.QueryString("SelectedIndex")
    End Function

    Public ReadOnly Property ErrorMessage As String
        Get
            If Not String.IsNullOrEmpty(m_DataError) Then
                ' Each [NEW_LINE] marker becomes an HTML line break; for example "A[NEW_LINE]B"
                ' gives "A<br>B". An empty or Nothing error gives "".
                Return m_DataError.Replace("[NEW_LINE]", "<br>")
            End If
            Return ""
        End Get
    End Property
End Class

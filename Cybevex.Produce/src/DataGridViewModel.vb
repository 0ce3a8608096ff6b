Imports Cybevex.QAWizard
Imports Cybevex.ViewModel.Core
Imports System.Web
Public Class DataGridViewModel
    Inherits DataFieldQuestionViewModel

    Public Property IsMultipleSelect As Boolean

    Public Sub New(questionModel As DatasourceQuestion)
        MyBase.New(questionModel)
        ' IsMultipleSelect is True only when the datasource question's selection type is Multiple;
        ' any other selection type leaves it False.
        IsMultipleSelect = (questionModel.DatasourceQuestionModel.SelectionType = Model.SelectionType.Multiple)
    End Sub

    Protected Overrides Function GetSelectedIndex() As String
        ' The index is read from the current request's "SelectedIndex" query string value, so it
        ' is Nothing when the request has no such parameter.
        Return HttpContext.Current.Request.QueryString("SelectedIndex")
    End Function

    Public ReadOnly Property ErrorMessage As String
        Get
            If Not String.IsNullOrEmpty(m_DataError) Then
                ' Each [NEW_LINE] marker becomes " - " so the message fits on one line; for
                ' example "A[NEW_LINE]B" gives "A - B".
                Return m_DataError.Replace("[NEW_LINE]", " - ")
            End If
            Return ""
        End Get
    End Property
End Class

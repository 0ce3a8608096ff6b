' Popup data question view model that only adds ErrorMessage, which is m_DataError with each
' "[NEW_LINE]" replaced by "<br>" for HTML display.
Imports System.Web.Mvc
Imports Cybevex.ViewModel.Core

Public Class DataPopupViewModel
    Inherits DataPopupQuestionViewModel

    Public Sub New(ByVal questionModel As QAWizard.DatasourceQuestion)
        MyBase.New(questionModel)
    End Sub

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

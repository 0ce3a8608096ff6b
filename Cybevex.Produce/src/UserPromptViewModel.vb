' Wraps a user prompt question so that a filled password answer is displayed masked.
Imports Cybevex.Model
Imports Cybevex.QAWizard
Imports Cybevex.ViewModel.Core

Public Class UserPromptViewModel
    Inherits UserPromptQuestionViewModel

    Public Sub New(questionModel As UserPromptQuestion)
        MyBase.New(questionModel)
    End Sub

    Public Overloads Property Value As String
        Get
            ' Only a non-empty password answer is masked. Setting Value still passes the real text
            ' to the base.
            If Question.UserPromptQuestionModel.ValidationType = ValidationType.Password AndAlso MyBase.Question.Value IsNot Nothing AndAlso Not MyBase.Question.Value.ToString() = "" Then
                Return "######"
            Else
                Return MyBase.Value
            End If
        End Get
        Set(value As String)
            MyBase.Value = value
        End Set
    End Property
End Class

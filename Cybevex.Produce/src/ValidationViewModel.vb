' Validation question view model that only passes its question to the base constructor.
Imports Cybevex.QAWizard
Imports System.Web.Mvc
Imports Cybevex.ViewModel.Core

Public Class ValidationViewModel
    Inherits ValidationQuestionViewModel
    Public Sub New(ByVal questionModel As ValidationQuestion)
        MyBase.New(questionModel)
    End Sub

End Class

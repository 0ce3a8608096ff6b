' Holds the answer files shown on the answer file editing view.
Imports Cybevex.ViewModel.Core

Public Class AnswerFileEditViewModel

    Public Property AnswerFiles As List(Of Model.AnswerFile)

End Class

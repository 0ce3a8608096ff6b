' Prepares a date prompt. ValueString holds the text to display, and YearRange gives a min:max
' year span.
Imports Cybevex.QAWizard
Imports Cybevex.ViewModel.Core

Public Class UserPromptDateViewModel
    Inherits UserPromptDateQuestionViewModel

    Public Property ValueString As String

    Public Sub New(questionModel As UserPromptQuestion)
        MyBase.New(questionModel)

        ' A parsed date is shown in short date form under the current culture. Otherwise the
        ' question's raw value is converted to text, or an empty string is used if it is Nothing.
        If Value IsNot Nothing Then
            ValueString = Value.Value.ToShortDateString
        Else
            If questionModel.Value Is Nothing Then
                ValueString = ""
            Else
                ValueString = questionModel.Value.ToString()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each missing bound falls back to "c-100" or "c+100". For example, a MinDate in 1990 with no
    ''' MaxDate gives 1990:c+100.
    ''' </summary>
    Public ReadOnly Property YearRange As String
        Get
            Dim range As String = ""

            If MinDate.HasValue Then
                range = MinDate.Value.Year.ToString()
            Else
                range = "c-100"
            End If

            range &= ":"

            If MaxDate.HasValue Then
                range &= MaxDate.Value.Year
            Else
                range &= "c+100"
            End If

            Return range
        End Get
    End Property
End Class
